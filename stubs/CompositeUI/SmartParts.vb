' Stand-in for the Composite UI Application Block: smart parts and workspaces.
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI.SmartParts

Namespace Microsoft.Practices.CompositeUI.SmartParts

    ''' <summary>How a workspace shows a smart part.</summary>
    Public Interface ISmartPartInfo
        Property Title() As String
    End Interface

    ''' <summary>A place that shows smart parts.</summary>
    Public Interface IWorkspace
        Sub Show(ByVal smartPart As Object, ByVal smartPartInfo As ISmartPartInfo)
    End Interface

End Namespace

Namespace Microsoft.Practices.CompositeUI.WinForms

    ''' <summary>How a window workspace shows a smart part: title and modality.</summary>
    Public Class WindowSmartPartInfo
        Implements ISmartPartInfo

        Public Property Title() As String Implements ISmartPartInfo.Title
        Public Property Modal() As Boolean
    End Class

    ''' <summary>
    ''' Shows each smart part in a window of its own; a modal window returns when the smart part
    ''' closes.
    ''' </summary>
    Public Class WindowWorkspace
        Implements IWorkspace

        Public Sub Show(ByVal smartPart As Object, ByVal smartPartInfo As ISmartPartInfo) Implements IWorkspace.Show
            Dim part As Control = DirectCast(smartPart, Control)
            Dim info As WindowSmartPartInfo = TryCast(smartPartInfo, WindowSmartPartInfo)
            Dim window As New Form()
            window.Text = If(smartPartInfo Is Nothing, part.Text, smartPartInfo.Title)
            window.StartPosition = FormStartPosition.CenterScreen
            Dim partForm As Form = TryCast(part, Form)
            If partForm IsNot Nothing Then
                partForm.TopLevel = False
                partForm.FormBorderStyle = FormBorderStyle.None
                AddHandler partForm.FormClosed, Sub(s, e) window.Close()
            End If
            AddHandler part.Disposed, Sub(s, e) If Not window.IsDisposed Then window.Close()
            window.ClientSize = part.Size
            part.Dock = DockStyle.Fill
            window.Controls.Add(part)
            part.Visible = True
            ' Mono's ShowDialog disables every other open form, the hosted one included.
            AddHandler window.Shown, Sub(s, e) part.Enabled = True
            If info IsNot Nothing AndAlso info.Modal Then
                window.ShowDialog()
                window.Controls.Remove(part)
                window.Dispose()
            Else
                window.Show()
            End If
        End Sub
    End Class

End Namespace
