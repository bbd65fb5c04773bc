Imports System.Reflection

''' <summary>
''' Answers the module's message boxes, which are modal: a Windows Forms timer on the test's thread
''' (it ticks inside the message box's own message loop) finds the open message box, records its
''' text and presses the button of the next answer given, or its first button when none is left.
''' </summary>
Public Class MessageBoxAnswerer
    Implements IDisposable

    Private ReadOnly _answers As Queue(Of DialogResult)
    Private ReadOnly _answered As New List(Of Form)
    Private WithEvents _timer As New Timer With {.Interval = 100}

    Public Sub New(ByVal ParamArray answers As DialogResult())
        _answers = New Queue(Of DialogResult)(answers)
        _timer.Start()
    End Sub

    ''' <summary>The text of each message box answered, in order.</summary>
    Public ReadOnly Property Texts() As New List(Of String)

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso Not _answered.Contains(f)).ToList()
            _answered.Add(box)
            Texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
            Dim buttons As List(Of Button) = box.Controls.OfType(Of Button)().ToList()
            Dim answer As Button = Nothing
            If _answers.Count > 0 Then
                Dim result As DialogResult = _answers.Dequeue()
                ' Mono's message box buttons carry no result of their own: find the button by its text.
                answer = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = result.ToString())
            End If
            If answer Is Nothing Then answer = buttons.First()
            answer.PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

End Class
