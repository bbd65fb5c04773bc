Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Infrastructure.Control

    ''' <summary>
    ''' Gives the controls of a form the product's field settings. A required field's label is
    ''' marked with a red "*"; a text box set to take a number only accepts the keys that keep its
    ''' text a number of the allowed length and sign.
    ''' </summary>
    Public Class WICExtender
        Inherits Component

        Private Const RequiredMark As String = "*"

        Private ReadOnly _settings As New Dictionary(Of System.Windows.Forms.Control, ControlSettings)

        ''' <summary>
        ''' The settings given to one control.
        ''' </summary>
        Private Class ControlSettings
            Public Required As Boolean
            Public NeverResize As Boolean
            Public ValueType As AcceptedType
            Public IntegerLength As Byte
            Public CanBeNegative As Boolean
        End Class

        ''' <summary>
        ''' Creates the extender and adds it to the form's components, which dispose of it with
        ''' the form.
        ''' </summary>
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

#Region " Settings "

        ''' <summary>
        ''' Marks the control (a field's label) as required, with a leading "*" in red, or takes the
        ''' mark away.
        ''' </summary>
        Public Sub SetRequired(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            Dim settings As ControlSettings = GetSettings(control)
            If settings.Required = value Then Return

            settings.Required = value
            If value Then
                If Not control.Text.StartsWith(RequiredMark) Then control.Text = RequiredMark & control.Text
                control.ForeColor = Color.Red
            Else
                If control.Text.StartsWith(RequiredMark) Then control.Text = control.Text.Substring(RequiredMark.Length)
                control.ResetForeColor()
            End If
        End Sub

        ''' <summary>
        ''' Records whether the control keeps its size when its form is resized.
        ''' </summary>
        Public Sub SetNeverResize(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            GetSettings(control).NeverResize = value
        End Sub

        ''' <summary>
        ''' Sets what the control accepts from the keyboard.
        ''' </summary>
        Public Sub SetValueType(ByVal control As System.Windows.Forms.Control, ByVal value As AcceptedType)
            GetSettings(control).ValueType = value
        End Sub

        ''' <summary>
        ''' Sets how many digits a number may have before its decimal separator; 0 means any.
        ''' </summary>
        Public Sub SetIntegerLength(ByVal control As System.Windows.Forms.Control, ByVal value As Byte)
            GetSettings(control).IntegerLength = value
        End Sub

        ''' <summary>
        ''' Sets whether a number may start with a minus sign.
        ''' </summary>
        Public Sub SetCanBeNegative(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            GetSettings(control).CanBeNegative = value
        End Sub

        ''' <summary>
        ''' Returns the control's settings, first creating them and watching its keys.
        ''' </summary>
        Private Function GetSettings(ByVal control As System.Windows.Forms.Control) As ControlSettings
            Dim settings As ControlSettings = Nothing
            If Not _settings.TryGetValue(control, settings) Then
                settings = New ControlSettings
                _settings.Add(control, settings)
                AddHandler control.KeyPress, AddressOf Control_KeyPress
            End If
            Return settings
        End Function

#End Region

#Region " Key filter "

        ''' <summary>
        ''' Refuses a key typed into a number text box when the text it would give is not a number
        ''' the settings allow. Control keys (e.g. Backspace) always pass.
        ''' </summary>
        Private Sub Control_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
            Dim box As TextBoxBase = TryCast(sender, TextBoxBase)
            Dim settings As ControlSettings = _settings(DirectCast(sender, System.Windows.Forms.Control))
            If box Is Nothing OrElse settings.ValueType <> AcceptedType.Number OrElse Char.IsControl(e.KeyChar) Then Return

            Dim newText As String = box.Text.Remove(box.SelectionStart, box.SelectionLength).Insert(box.SelectionStart, e.KeyChar)
            e.Handled = Not IsNumberText(newText, settings)
        End Sub

        ''' <summary>
        ''' Whether the text is a number, or the start of one, that the settings allow.
        ''' </summary>
        Private Shared Function IsNumberText(ByVal text As String, ByVal settings As ControlSettings) As Boolean
            Dim sign As String = If(settings.CanBeNegative, "-?", String.Empty)
            Dim integerDigits As String = If(settings.IntegerLength > 0, "{0," & settings.IntegerLength & "}", "*")
            Dim separator As String = Regex.Escape(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
            Return Regex.IsMatch(text, "^" & sign & "[0-9]" & integerDigits & "(" & separator & "[0-9]*)?$")
        End Function

#End Region

    End Class

End Namespace
