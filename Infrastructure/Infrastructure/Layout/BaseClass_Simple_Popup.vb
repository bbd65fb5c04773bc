Imports System.Drawing
Imports System.Windows.Forms

Namespace Infrastructure.Layout

    ''' <summary>
    ''' The base of the simple popups: a form with a status bar along its bottom, where the popup
    ''' shows its message, and two labels for who last changed the record shown and when, which
    ''' each popup places itself. The form previews its controls' keys, so a popup's KeyDown
    ''' handler sees its hot keys whichever control has the focus.
    ''' </summary>
    Public Class BaseClass_Simple_Popup
        Inherits System.Windows.Forms.Form

        Protected Friend WithEvents lblBaseStatus As Label
        Protected Friend WithEvents lblModifiedDate As Label
        Protected Friend WithEvents lblModifiedUser As Label

        Public Sub New()
            Me.InitializeComponent()
        End Sub

        Private Sub InitializeComponent()
            Me.lblBaseStatus = New System.Windows.Forms.Label
            Me.lblModifiedUser = New System.Windows.Forms.Label
            Me.lblModifiedDate = New System.Windows.Forms.Label
            Me.SuspendLayout()
            '
            'lblBaseStatus
            '
            Me.lblBaseStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Me.lblBaseStatus.Dock = System.Windows.Forms.DockStyle.Bottom
            Me.lblBaseStatus.Name = "lblBaseStatus"
            Me.lblBaseStatus.Size = New System.Drawing.Size(300, 22)
            Me.lblBaseStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblBaseStatus.UseMnemonic = False
            '
            'lblModifiedUser
            '
            Me.lblModifiedUser.AutoSize = True
            Me.lblModifiedUser.Location = New System.Drawing.Point(10, 155)
            Me.lblModifiedUser.Name = "lblModifiedUser"
            '
            'lblModifiedDate
            '
            Me.lblModifiedDate.AutoSize = True
            Me.lblModifiedDate.Location = New System.Drawing.Point(190, 155)
            Me.lblModifiedDate.Name = "lblModifiedDate"
            '
            'BaseClass_Simple_Popup
            '
            Me.ClientSize = New System.Drawing.Size(300, 200)
            Me.Controls.Add(Me.lblModifiedDate)
            Me.Controls.Add(Me.lblModifiedUser)
            Me.Controls.Add(Me.lblBaseStatus)
            Me.KeyPreview = True
            Me.Name = "BaseClass_Simple_Popup"
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub

    End Class

End Namespace
