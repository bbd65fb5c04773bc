Partial Class SelectPANPopup

    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PANTextBox As Infrastructure.Control.OnlineEBTPANEntry

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.PANTextBox = New Infrastructure.Control.OnlineEBTPANEntry
        Me.SuspendLayout()
        '
        'lblModifiedUser
        '
        Me.lblModifiedUser.Location = New System.Drawing.Point(-213, 199)
        Me.lblModifiedUser.UseMnemonic = False
        '
        'lblModifiedDate
        '
        Me.lblModifiedDate.Location = New System.Drawing.Point(272, 199)
        Me.lblModifiedDate.UseMnemonic = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(97, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(204, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Enter a PAN or swipe a card through the "
        Me.Label1.UseMnemonic = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(88, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(223, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "magnetic stripe reader and then click Search."
        Me.Label2.UseMnemonic = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Red
        Me.Label3.Location = New System.Drawing.Point(73, 108)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(33, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "*PAN"
        Me.Label3.UseMnemonic = False
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(253, 103)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(75, 23)
        Me.btnSearch.TabIndex = 11
        Me.btnSearch.Text = "Search"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(163, 155)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 12
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'PANTextBox
        '
        Me.PANTextBox.CutCopyMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        Me.PANTextBox.EditingControlDataGridView = Nothing
        Me.PANTextBox.EditingControlFormattedValue = ""
        Me.PANTextBox.EditingControlRowIndex = 0
        Me.PANTextBox.EditingControlValueChanged = False
        Me.PANTextBox.Location = New System.Drawing.Point(125, 101)
        Me.PANTextBox.Mask = "99999999-99999999"
        Me.PANTextBox.Name = "PANTextBox"
        Me.PANTextBox.Size = New System.Drawing.Size(113, 20)
        Me.PANTextBox.TabIndex = 13
        Me.PANTextBox.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        '
        'SelectPANPopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(381, 244)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PANTextBox)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnSearch)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "SelectPANPopup"
        Me.Text = "Select PAN"
        Me.Controls.SetChildIndex(Me.btnSearch, 0)
        Me.Controls.SetChildIndex(Me.Label3, 0)
        Me.Controls.SetChildIndex(Me.btnClose, 0)
        Me.Controls.SetChildIndex(Me.PANTextBox, 0)
        Me.Controls.SetChildIndex(Me.Label1, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedDate, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedUser, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
