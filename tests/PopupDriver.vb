Imports System.Reflection
Imports TALMEBEX.EBTCardReader

''' <summary>
''' Works the module's popups, which the "ModalWindows" workspace shows modally: a Windows Forms
''' timer (it ticks inside the popup's message loop) finds the next open popup of the next step's
''' type, once its window is shown (the workspace enables it then), and does that step on it.
''' </summary>
Public Class PopupDriver
    Implements IDisposable

    Private Const WM_CHAR As Integer = &H102
    Private ReadOnly _steps As Queue(Of Tuple(Of Type, Action(Of Control)))
    Private ReadOnly _done As New List(Of Control)
    Private WithEvents _timer As New Timer With {.Interval = 100}

    ''' <summary>Starts the timer; each step is made by <see cref="Work"/> or the steps built on it.</summary>
    Public Sub New(ByVal ParamArray steps As Tuple(Of Type, Action(Of Control))())
        _steps = New Queue(Of Tuple(Of Type, Action(Of Control)))(steps)
        _timer.Start()
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        If _steps.Count = 0 Then Return
        Dim popup As Control = Application.OpenForms.Cast(Of Form)().SelectMany(Function(f) f.Controls.Cast(Of Control)()).
            FirstOrDefault(Function(c) c.GetType() Is _steps.Peek().Item1 AndAlso c.Visible AndAlso c.Enabled AndAlso Not _done.Contains(c))
        If popup Is Nothing Then Return
        _done.Add(popup)
        _steps.Dequeue().Item2.Invoke(popup)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

#Region " Steps "

    ''' <summary>A step: the work to do on the next popup of type T.</summary>
    Public Shared Function Work(Of T As Control)(ByVal action As Action(Of Control)) As Tuple(Of Type, Action(Of Control))
        Return Tuple.Create(GetType(T), action)
    End Function

    ''' <summary>A step that clicks a button of the next popup of type T.</summary>
    Public Shared Function Click(Of T As Control)(ByVal buttonName As String) As Tuple(Of Type, Action(Of Control))
        Return Work(Of T)(Sub(popup) ClickButton(popup, buttonName))
    End Function

    ''' <summary>
    ''' A step that types the keys into the Select PAN popup's box (digits as keyed, or a card's
    ''' tracks as a mag-stripe reader sends them), then clicks Search when it is enabled, else Close.
    ''' </summary>
    Public Shared Function EnterPAN(ByVal keys As String) As Tuple(Of Type, Action(Of Control))
        Return Work(Of SelectPANPopup)(
            Sub(popup)
                TypeKeys(Find(Of Control)(popup, "PANTextBox"), keys)
                ClickButton(popup, If(Find(Of Button)(popup, "btnSearch").Enabled, "btnSearch", "btnClose"))
            End Sub)
    End Function

    ''' <summary>A step that swipes a card's track 2 through the Select PAN popup and clicks Search.</summary>
    Public Shared Function Swipe(ByVal pan As String) As Tuple(Of Type, Action(Of Control))
        Return EnterPAN(";" & pan & "=2912101?")
    End Function

#End Region

#Region " Controls "

    Public Shared Function Find(Of T As Control)(ByVal popup As Control, ByVal name As String) As T
        Return DirectCast(popup.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Sends each key to the control as a WM_CHAR message, as the keyboard does.</summary>
    Public Shared Sub TypeKeys(ByVal box As Control, ByVal keys As String)
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
        For Each key As Char In keys
            wndProc.Invoke(box, {Message.Create(box.Handle, WM_CHAR, New IntPtr(AscW(key)), IntPtr.Zero)})
        Next
    End Sub

    Public Shared Sub ClickButton(ByVal popup As Control, ByVal name As String)
        Find(Of Button)(popup, name).PerformClick()
    End Sub

#End Region

End Class
