' Hosts a popup that is not a top-level window, where the user types or swipes a 16-character PAN
' and then confirms or cancels it. The injected presenter is linked back to this view, and its
' OnViewReady runs on load before the base form's load logic. Typing and magnetic-stripe parsing
' both store the PAN and enable Search. Search closes and keeps the value, while Close clears it,
' so callers read PAN after the popup closes.
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.ObjectBuilder
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Layout


Public Class SelectPANPopup
    Inherits BaseClass_Simple_Popup
    Implements ISelectPANPopup

    ''' <summary>
    ''' Assigned only through the injected Presenter property; OnLoad dereferences it, so it must be
    ''' set before the form loads.
    ''' </summary>
    Private _presenter As SelectPANPopupPresenter = Nothing
    ''' <summary>
    ''' Holds the last accepted PAN and is emptied on cancel, so an empty PAN after closing means
    ''' nothing was selected.
    ''' </summary>
    Private _PANtext As String = String.Empty
    ''' <summary>
    ''' OnLoad reads this after making the text box editable again, so it must be set before the
    ''' popup is shown.
    ''' </summary>
    Private _readOnlyPAN As Boolean = False

    Public Property readOnlyPAN As Boolean
        Get
            Return _readOnlyPAN
        End Get
        Set(ByVal value As Boolean)
            _readOnlyPAN = value
        End Set
    End Property

    Public ReadOnly Property PAN As String
        Get
            Return _PANtext
        End Get
    End Property

    ''' <summary>
    ''' The object builder creates the presenter, and the setter links it back to this view so
    ''' presenter calls reach SetStatusBarError.
    ''' </summary>
    <CreateNew()> _
    Public WriteOnly Property Presenter() As SelectPANPopupPresenter
        Set(ByVal value As SelectPANPopupPresenter)
            _presenter = value
            _presenter.View = Me
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' Because this is not top-level, it must be hosted inside a parent form; OnLoad relies on
        ' ParentForm being set.
        Me.TopLevel = False
    End Sub

    <EventPublication("LockMouse", PublicationScope.Global)> _
    Public Event OnLockMouse As EventHandler(Of EventArgs)
    <EventPublication("UnlockMouse", PublicationScope.Global)> _
    Public Event OnUnLockMouse As EventHandler(Of EventArgs)

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        _presenter.OnViewReady()
        MyBase.OnLoad(e)
        ' Reset to editable on every load, then locked only when readOnlyPAN is set.
        PANTextBox.ReadOnly = False
        ' Hides the host form's title-bar buttons so the popup is left only through Search or
        ' Close.
        Me.ParentForm.ControlBox = False
        If _readOnlyPAN Then
            PANTextBox.ReadOnly = True
        End If

        ' Search stays disabled until a full-length PAN arrives from typing or a swipe.
        btnSearch.Enabled = False
        ' Focus fails if the box cannot take focus yet, and Select still makes it the active
        ' control.
        If Not PANTextBox.Focus() Then PANTextBox.Select()
    End Sub

    Private Sub SetStatusBarError(ByVal errorMessage As cErrorMessage) Implements ISelectPANPopup.SetStatusBarError
        ' Passing Nothing clears the status label.
        If (errorMessage Is Nothing) Then
            lblBaseStatus.Text = String.Empty
        Else
            lblBaseStatus.Text = errorMessage.PublicErrorDc
        End If
    End Sub

    Private Sub HandleHotKeys(ByVal e As KeyEventArgs)
        ' Alt+A clicks Search and Alt+R clicks Close; PerformClick has no effect on a disabled
        ' button, so Alt+A is ignored until a full PAN is present.
        If (e.Alt) Then
            If (e.KeyCode = Keys.A) Then
                btnSearch.PerformClick()
            End If

            If (e.KeyCode = Keys.R) Then
                btnClose.PerformClick()
            End If
        End If
    End Sub

    Private Sub LockMouse()
        RaiseEvent OnLockMouse(Me, New EventArgs)
    End Sub

    Private Sub UnLockMouse()
        RaiseEvent OnUnLockMouse(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Writes the parsed PAN into the text box. Only a result of exactly 16 characters is stored
    ''' and enables Search; for example, a 15-character parse is shown but not accepted.
    ''' </summary>
    Private Sub MagStripeHandler(ByVal sender As Object, ByVal e As Infrastructure.Control.OnlineEBTPANEntry.PANEventArgs) Handles PANTextBox.ParseMagStripeString
        sender.Text = e.PAN
        If (e.PAN.Length = 16) Then
            _PANtext = e.PAN
            btnSearch.Enabled = True
        End If
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' Closes without touching _PANtext, so the caller reads the accepted PAN.
        MyBase.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Cleared before closing so that PAN reads empty after a cancel.
        _PANtext = String.Empty
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Key events go to the focused control, so the form and each of its controls forward to the
    ''' same hot-key handler.
    ''' </summary>
    Private Sub SelectPANPopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        HandleHotKeys(e)
    End Sub

    Private Sub btnClose_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles btnClose.KeyDown
        HandleHotKeys(e)
    End Sub

    Private Sub PANTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles PANTextBox.KeyDown
        HandleHotKeys(e)
    End Sub

    Private Sub btnSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles btnSearch.KeyDown
        HandleHotKeys(e)
    End Sub

    Private Sub PANTextBox_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles PANTextBox.TextChanged
        ' More than 15 characters enables Search, so typing the 16th character stores the text;
        ' going back to 15 or fewer disables Search again.
        If PANTextBox.Text.Length > 15 Then
            btnSearch.Enabled = True
            _PANtext = PANTextBox.Text
        Else
            btnSearch.Enabled = False
        End If
    End Sub

End Class
