Imports System.Windows.Forms
Imports System.Text

Namespace Infrastructure.Control

    ''' <summary>
    ''' A masked box for the PAN of an online EBT card. A PAN can be keyed into the mask, or a card
    ''' swiped through a magnetic stripe reader that types its tracks like a keyboard: the box
    ''' keeps a track's keys out of the mask, parses the PAN out of the complete track and raises
    ''' <see cref="ParseMagStripeString"/>. The box can also serve as a DataGridView editing control.
    ''' </summary>
    Public Class OnlineEBTPANEntry
        Inherits System.Windows.Forms.MaskedTextBox
        Implements IDataGridViewEditingControl

        ''' <summary>
        ''' The PAN read from a swiped card.
        ''' </summary>
        Public Class PANEventArgs
            Inherits System.EventArgs

            Private _pan As String

            Public Sub New(ByVal pan As String)
                _pan = pan
            End Sub

            Public ReadOnly Property PAN As String
                Get
                    Return _pan
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The text in the form <see cref="MaskedTextBox.TextMaskFormat"/> sets, also while the box
        ''' raises TextChanged for a key typed (where Mono's box gives the displayed text, with the
        ''' mask's prompts and literals).
        ''' </summary>
        Public Overrides Property Text As String
            Get
                Dim provider As System.ComponentModel.MaskedTextProvider = Me.MaskedTextProvider
                If provider Is Nothing Then Return MyBase.Text
                Return provider.ToString((Me.TextMaskFormat And MaskFormat.IncludePrompt) <> 0, (Me.TextMaskFormat And MaskFormat.IncludeLiterals) <> 0)
            End Get
            Set(ByVal value As String)
                MyBase.Text = value
            End Set
        End Property

#Region " Magnetic stripe "

        ' Track 1 reads "%B<PAN>^<NAME>^<YYMM>...?", track 2 ";<PAN>=<YYMM>...?".
        Private Const Track1Start As Char = "%"c
        Private Const Track2Start As Char = ";"c
        Private Const TrackEnd As Char = "?"c

        Private _track As StringBuilder
        Private _swipePAN As String

        ''' <summary>
        ''' Raised with the PAN when a swiped track is complete.
        ''' </summary>
        Public Event ParseMagStripeString As EventHandler(Of PANEventArgs)

        ''' <summary>
        ''' A start sentinel begins a track; its keys are collected until the end sentinel, then
        ''' the PAN is parsed out of it. A reader sends both tracks of one swipe, so a PAN equal
        ''' to the one just raised is not raised again. A control key (e.g. the reader's closing
        ''' Enter) drops an unfinished track. Other keys go to the mask.
        ''' </summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            If _track Is Nothing Then
                If e.KeyChar = Track1Start OrElse e.KeyChar = Track2Start Then
                    _track = New StringBuilder(e.KeyChar.ToString())
                    e.Handled = True
                Else
                    _swipePAN = Nothing
                    MyBase.OnKeyPress(e)
                End If
                Return
            End If

            e.Handled = True
            If Char.IsControl(e.KeyChar) Then
                _track = Nothing
                _swipePAN = Nothing
                Return
            End If

            _track.Append(e.KeyChar)
            If e.KeyChar = TrackEnd Then
                Dim pan As String = ParsePAN(_track.ToString())
                _track = Nothing
                If pan IsNot Nothing AndAlso pan <> _swipePAN Then
                    _swipePAN = pan
                    RaiseEvent ParseMagStripeString(Me, New PANEventArgs(pan))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the PAN of a complete track 1 or track 2, or Nothing when the track holds none
        ''' (a reader's error track such as "%E?").
        ''' </summary>
        Private Shared Function ParsePAN(ByVal track As String) As String
            Dim panStart As Integer
            Dim separator As Char
            If track(0) = Track1Start Then
                panStart = 2
                separator = "^"c
            Else
                panStart = 1
                separator = "="c
            End If

            Dim panLength As Integer = track.IndexOf(separator) - panStart
            If panLength <= 0 Then Return Nothing
            Return track.Substring(panStart, panLength).Replace(" ", String.Empty)
        End Function

        ''' <summary>
        ''' A track left unfinished when the box loses focus is dropped.
        ''' </summary>
        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            _track = Nothing
            _swipePAN = Nothing
            MyBase.OnLeave(e)
        End Sub

#End Region

#Region " DataGridView editing control "

        Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

        Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

        Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged

        ''' <summary>
        ''' The cell's value as the box shows it: the box's text.
        ''' </summary>
        Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                Return Me.Text
            End Get
            Set(ByVal value As Object)
                Me.Text = CStr(value)
            End Set
        End Property

        Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return MyBase.Cursor
            End Get
        End Property

        Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                Return False
            End Get
        End Property

        Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
            Return Me.EditingControlFormattedValue
        End Function

        Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
            Me.Font = dataGridViewCellStyle.Font
            Me.ForeColor = dataGridViewCellStyle.ForeColor
            Me.BackColor = dataGridViewCellStyle.BackColor
        End Sub

        ''' <summary>
        ''' The box keeps the keys that move within its text; the grid gets the others it wants.
        ''' </summary>
        Public Function EditingControlWantsInputKey(ByVal keyData As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
            Select Case keyData And Keys.KeyCode
                Case Keys.Left, Keys.Right, Keys.Home, Keys.End, Keys.Delete
                    Return True
                Case Else
                    Return Not dataGridViewWantsInputKey
            End Select
        End Function

        Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
            If selectAll Then Me.SelectAll()
        End Sub

        ''' <summary>
        ''' Tells the grid, when the box edits one of its cells, that the cell has changed.
        ''' </summary>
        Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
            MyBase.OnTextChanged(e)
            If Me.EditingControlDataGridView IsNot Nothing Then
                Me.EditingControlValueChanged = True
                Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
            End If
        End Sub

#End Region

    End Class

End Namespace
