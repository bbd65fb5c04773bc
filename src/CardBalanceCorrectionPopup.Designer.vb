<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CardBalanceCorrectionPopup
    Inherits TALMEBEX.Infrastructure.Layout.BaseClass_Simple_Popup

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.lblCardNumber = New System.Windows.Forms.Label
        Me.lblCardNumberValue = New System.Windows.Forms.Label
        Me.lblEconomicUnitValue = New System.Windows.Forms.Label
        Me.lblEconomicUnit = New System.Windows.Forms.Label
        Me.lblCurrentPeriodValue = New System.Windows.Forms.Label
        Me.lblCurrentPeriod = New System.Windows.Forms.Label
        Me.lblEUNumberValue = New System.Windows.Forms.Label
        Me.lblEUNumber = New System.Windows.Forms.Label
        Me.lblCurrentCardBenefits = New System.Windows.Forms.Label
        Me.grdCardBenefits = New TALMEBEX.Infrastructure.Control.WICDataGridView
        Me.btnAddRow = New System.Windows.Forms.Button
        Me.colCategoryNrName = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.colSubCtgNrName = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.colUnits = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.btnRemoveRow = New System.Windows.Forms.Button
        Me.btnOverwrite = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.extPopupBase = New TALMEBEX.Infrastructure.Control.WICExtender(Me.components)
        Me.txtComments = New System.Windows.Forms.TextBox
        Me.lblComment = New System.Windows.Forms.Label
        Me.lblReason = New System.Windows.Forms.Label
        Me.bsFoods = New System.Windows.Forms.BindingSource(Me.components)
        Me.hlpHelp = New System.Windows.Forms.HelpProvider
        Me.cboReason = New TALMEBEX.Infrastructure.Control.WICComboBox
        CType(Me.grdCardBenefits, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsFoods, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblModifiedUser
        '
        Me.lblModifiedUser.Location = New System.Drawing.Point(10, 374)
        Me.extPopupBase.SetNeverResize(Me.lblModifiedUser, False)
        Me.extPopupBase.SetRequired(Me.lblModifiedUser, False)
        Me.lblModifiedUser.UseMnemonic = False
        '
        'lblModifiedDate
        '
        Me.lblModifiedDate.Location = New System.Drawing.Point(495, 374)
        Me.extPopupBase.SetNeverResize(Me.lblModifiedDate, False)
        Me.extPopupBase.SetRequired(Me.lblModifiedDate, False)
        Me.lblModifiedDate.UseMnemonic = False
        '
        'lblCardNumber
        '
        Me.lblCardNumber.AutoSize = True
        Me.lblCardNumber.Location = New System.Drawing.Point(90, -1)
        Me.lblCardNumber.Name = "lblCardNumber"
        Me.extPopupBase.SetNeverResize(Me.lblCardNumber, False)
        Me.extPopupBase.SetRequired(Me.lblCardNumber, False)
        Me.lblCardNumber.Size = New System.Drawing.Size(31, 13)
        Me.lblCardNumber.TabIndex = 0
        Me.lblCardNumber.Text = "PAN:"
        Me.lblCardNumber.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCardNumber.UseMnemonic = False
        '
        'lblCardNumberValue
        '
        Me.lblCardNumberValue.Location = New System.Drawing.Point(126, -1)
        Me.lblCardNumberValue.Name = "lblCardNumberValue"
        Me.extPopupBase.SetNeverResize(Me.lblCardNumberValue, False)
        Me.extPopupBase.SetRequired(Me.lblCardNumberValue, False)
        Me.lblCardNumberValue.Size = New System.Drawing.Size(121, 13)
        Me.lblCardNumberValue.TabIndex = 1
        Me.lblCardNumberValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCardNumberValue.UseMnemonic = False
        '
        'lblEconomicUnitValue
        '
        Me.lblEconomicUnitValue.Location = New System.Drawing.Point(126, 17)
        Me.lblEconomicUnitValue.Name = "lblEconomicUnitValue"
        Me.extPopupBase.SetNeverResize(Me.lblEconomicUnitValue, False)
        Me.extPopupBase.SetRequired(Me.lblEconomicUnitValue, False)
        Me.lblEconomicUnitValue.Size = New System.Drawing.Size(261, 13)
        Me.lblEconomicUnitValue.TabIndex = 3
        Me.lblEconomicUnitValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEconomicUnitValue.UseMnemonic = False
        '
        'lblEconomicUnit
        '
        Me.lblEconomicUnit.AutoSize = True
        Me.lblEconomicUnit.Location = New System.Drawing.Point(44, 17)
        Me.lblEconomicUnit.Name = "lblEconomicUnit"
        Me.extPopupBase.SetNeverResize(Me.lblEconomicUnit, False)
        Me.extPopupBase.SetRequired(Me.lblEconomicUnit, False)
        Me.lblEconomicUnit.Size = New System.Drawing.Size(77, 13)
        Me.lblEconomicUnit.TabIndex = 2
        Me.lblEconomicUnit.Text = "Economic Unit:"
        Me.lblEconomicUnit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblEconomicUnit.UseMnemonic = False
        '
        'lblCurrentPeriodValue
        '
        Me.lblCurrentPeriodValue.Location = New System.Drawing.Point(126, 35)
        Me.lblCurrentPeriodValue.Name = "lblCurrentPeriodValue"
        Me.extPopupBase.SetNeverResize(Me.lblCurrentPeriodValue, False)
        Me.extPopupBase.SetRequired(Me.lblCurrentPeriodValue, False)
        Me.lblCurrentPeriodValue.Size = New System.Drawing.Size(121, 13)
        Me.lblCurrentPeriodValue.TabIndex = 7
        Me.lblCurrentPeriodValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCurrentPeriodValue.UseMnemonic = False
        '
        'lblCurrentPeriod
        '
        Me.lblCurrentPeriod.AutoSize = True
        Me.lblCurrentPeriod.Location = New System.Drawing.Point(11, 35)
        Me.lblCurrentPeriod.Name = "lblCurrentPeriod"
        Me.extPopupBase.SetNeverResize(Me.lblCurrentPeriod, False)
        Me.extPopupBase.SetRequired(Me.lblCurrentPeriod, False)
        Me.lblCurrentPeriod.Size = New System.Drawing.Size(110, 13)
        Me.lblCurrentPeriod.TabIndex = 6
        Me.lblCurrentPeriod.Text = "Current Period FDTU:"
        Me.lblCurrentPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCurrentPeriod.UseMnemonic = False
        '
        'lblEUNumberValue
        '
        Me.hlpHelp.SetHelpKeyword(Me.lblEUNumberValue, "")
        Me.lblEUNumberValue.Location = New System.Drawing.Point(463, 18)
        Me.lblEUNumberValue.Name = "lblEUNumberValue"
        Me.extPopupBase.SetNeverResize(Me.lblEUNumberValue, False)
        Me.extPopupBase.SetRequired(Me.lblEUNumberValue, False)
        Me.hlpHelp.SetShowHelp(Me.lblEUNumberValue, False)
        Me.lblEUNumberValue.Size = New System.Drawing.Size(136, 13)
        Me.lblEUNumberValue.TabIndex = 5
        Me.lblEUNumberValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEUNumberValue.UseMnemonic = False
        '
        'lblEUNumber
        '
        Me.lblEUNumber.AutoSize = True
        Me.lblEUNumber.Location = New System.Drawing.Point(393, 18)
        Me.lblEUNumber.Name = "lblEUNumber"
        Me.extPopupBase.SetNeverResize(Me.lblEUNumber, False)
        Me.extPopupBase.SetRequired(Me.lblEUNumber, False)
        Me.lblEUNumber.Size = New System.Drawing.Size(64, 13)
        Me.lblEUNumber.TabIndex = 4
        Me.lblEUNumber.Text = "EU Number:"
        Me.lblEUNumber.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblEUNumber.UseMnemonic = False
        '
        'lblCurrentCardBenefits
        '
        Me.lblCurrentCardBenefits.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.lblCurrentCardBenefits.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCurrentCardBenefits.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentCardBenefits.Location = New System.Drawing.Point(98, 59)
        Me.lblCurrentCardBenefits.Name = "lblCurrentCardBenefits"
        Me.extPopupBase.SetNeverResize(Me.lblCurrentCardBenefits, False)
        Me.extPopupBase.SetRequired(Me.lblCurrentCardBenefits, False)
        Me.lblCurrentCardBenefits.Size = New System.Drawing.Size(480, 20)
        Me.lblCurrentCardBenefits.TabIndex = 10
        Me.lblCurrentCardBenefits.Text = "Current Period Card Benefits"
        Me.lblCurrentCardBenefits.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCurrentCardBenefits.UseMnemonic = False
        '
        'grdCardBenefits
        '
        Me.grdCardBenefits.AddRowButton = Me.btnAddRow
        Me.grdCardBenefits.AllowUserToAddRows = False
        Me.grdCardBenefits.AllowUserToDeleteRows = False
        Me.grdCardBenefits.AllowUserToResizeRows = False
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Lavender
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.CadetBlue
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        Me.grdCardBenefits.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle7
        Me.grdCardBenefits.BackgroundColor = System.Drawing.Color.WhiteSmoke
        Me.grdCardBenefits.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdCardBenefits.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdCardBenefits.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdCardBenefits.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCategoryNrName, Me.colSubCtgNrName, Me.colUnits})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.CadetBlue
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdCardBenefits.DefaultCellStyle = DataGridViewCellStyle2
        Me.grdCardBenefits.EnableHeadersVisualStyles = False
        Me.grdCardBenefits.Location = New System.Drawing.Point(98, 79)
        Me.grdCardBenefits.MultiSelect = False
        Me.grdCardBenefits.Name = "grdCardBenefits"
        Me.grdCardBenefits.RemoveRowButton = Me.btnRemoveRow
        Me.grdCardBenefits.RowEditing = -1
        Me.grdCardBenefits.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdCardBenefits.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdCardBenefits.RowHeadersWidth = 21
        Me.grdCardBenefits.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.CadetBlue
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        Me.grdCardBenefits.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdCardBenefits.RowValid = True
        Me.grdCardBenefits.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grdCardBenefits.Size = New System.Drawing.Size(480, 176)
        Me.grdCardBenefits.TabIndex = 11
        '
        'btnAddRow
        '
        Me.btnAddRow.Location = New System.Drawing.Point(12, 91)
        Me.btnAddRow.Name = "btnAddRow"
        Me.btnAddRow.Size = New System.Drawing.Size(80, 23)
        Me.btnAddRow.TabIndex = 8
        Me.btnAddRow.Text = "&Add Row"
        Me.btnAddRow.UseVisualStyleBackColor = True
        '
        'colCategoryNrName
        '
        Me.colCategoryNrName.DataPropertyName = "Ctg_ID"
        Me.colCategoryNrName.Frozen = True
        Me.colCategoryNrName.HeaderText = "Category Number and Name"
        Me.colCategoryNrName.MinimumWidth = 50
        Me.colCategoryNrName.Name = "colCategoryNrName"
        Me.colCategoryNrName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colCategoryNrName.Width = 190
        '
        'colSubCtgNrName
        '
        Me.colSubCtgNrName.DataPropertyName = "Prod_ID"
        Me.colSubCtgNrName.HeaderText = "Subcategory Number and Name"
        Me.colSubCtgNrName.MinimumWidth = 50
        Me.colSubCtgNrName.Name = "colSubCtgNrName"
        Me.colSubCtgNrName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colSubCtgNrName.Width = 190
        '
        'colUnits
        '
        Me.colUnits.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colUnits.DataPropertyName = "FormattedQuantity"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colUnits.DefaultCellStyle = DataGridViewCellStyle6
        Me.colUnits.HeaderText = "Units"
        Me.colUnits.MaxInputLength = 6
        Me.colUnits.MinimumWidth = 25
        Me.colUnits.Name = "colUnits"
        Me.colUnits.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'btnRemoveRow
        '
        Me.btnRemoveRow.Location = New System.Drawing.Point(12, 120)
        Me.btnRemoveRow.Name = "btnRemoveRow"
        Me.btnRemoveRow.Size = New System.Drawing.Size(80, 23)
        Me.btnRemoveRow.TabIndex = 9
        Me.btnRemoveRow.Text = "&Remove Row"
        Me.btnRemoveRow.UseVisualStyleBackColor = True
        '
        'btnOverwrite
        '
        Me.btnOverwrite.Location = New System.Drawing.Point(201, 348)
        Me.btnOverwrite.Name = "btnOverwrite"
        Me.btnOverwrite.Size = New System.Drawing.Size(75, 23)
        Me.btnOverwrite.TabIndex = 12
        Me.btnOverwrite.Text = "&Overwrite"
        Me.btnOverwrite.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(367, 348)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 13
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtComments
        '
        Me.extPopupBase.SetCanBeNegative(Me.txtComments, False)
        Me.extPopupBase.SetIntegerLength(Me.txtComments, CType(0, Byte))
        Me.txtComments.Location = New System.Drawing.Point(191, 302)
        Me.txtComments.MaxLength = 50
        Me.txtComments.Name = "txtComments"
        Me.txtComments.Size = New System.Drawing.Size(252, 20)
        Me.txtComments.TabIndex = 413
        Me.extPopupBase.SetValueType(Me.txtComments, TALMEBEX.Infrastructure.Control.AcceptedType.Character)
        '
        'lblComment
        '
        Me.lblComment.Location = New System.Drawing.Point(84, 302)
        Me.lblComment.Name = "lblComment"
        Me.extPopupBase.SetNeverResize(Me.lblComment, False)
        Me.extPopupBase.SetRequired(Me.lblComment, False)
        Me.lblComment.Size = New System.Drawing.Size(102, 20)
        Me.lblComment.TabIndex = 415
        Me.lblComment.Text = "Comment"
        Me.lblComment.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblComment.UseMnemonic = False
        '
        'lblReason
        '
        Me.lblReason.ForeColor = System.Drawing.Color.Red
        Me.lblReason.Location = New System.Drawing.Point(84, 268)
        Me.lblReason.Name = "lblReason"
        Me.extPopupBase.SetNeverResize(Me.lblReason, False)
        Me.extPopupBase.SetRequired(Me.lblReason, True)
        Me.lblReason.Size = New System.Drawing.Size(101, 20)
        Me.lblReason.TabIndex = 414
        Me.lblReason.Text = "*Reason"
        Me.lblReason.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblReason.UseMnemonic = False
        '
        'hlpHelp
        '
        Me.hlpHelp.HelpNamespace = "TALMEBEX_Help.chm"
        '
        'cboReason
        '
        Me.cboReason.AllowNull = False
        Me.cboReason.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboReason.FormattingEnabled = True
        Me.cboReason.Location = New System.Drawing.Point(191, 267)
        Me.cboReason.MyActiveList = Nothing
        Me.cboReason.MyList = Nothing
        Me.cboReason.Name = "cboReason"
        Me.cboReason.ReadOnly = False
        Me.cboReason.Size = New System.Drawing.Size(252, 21)
        Me.cboReason.TabIndex = 412
        Me.cboReason.Type = TALMEBEX.Infrastructure.Control.AcceptedType.Character
        '
        'CardBalanceCorrectionPopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(604, 419)
        Me.Controls.Add(Me.txtComments)
        Me.Controls.Add(Me.lblComment)
        Me.Controls.Add(Me.cboReason)
        Me.Controls.Add(Me.lblReason)
        Me.Controls.Add(Me.btnRemoveRow)
        Me.Controls.Add(Me.btnAddRow)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOverwrite)
        Me.Controls.Add(Me.grdCardBenefits)
        Me.Controls.Add(Me.lblCurrentCardBenefits)
        Me.Controls.Add(Me.lblEUNumberValue)
        Me.Controls.Add(Me.lblEUNumber)
        Me.Controls.Add(Me.lblCurrentPeriodValue)
        Me.Controls.Add(Me.lblCurrentPeriod)
        Me.Controls.Add(Me.lblEconomicUnitValue)
        Me.Controls.Add(Me.lblEconomicUnit)
        Me.Controls.Add(Me.lblCardNumberValue)
        Me.Controls.Add(Me.lblCardNumber)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.hlpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Overview.htm")
        Me.hlpHelp.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "CardBalanceCorrectionPopup"
        Me.hlpHelp.SetShowHelp(Me, True)
        Me.Text = "Card Balance Correction"
        Me.Controls.SetChildIndex(Me.lblCardNumber, 0)
        Me.Controls.SetChildIndex(Me.lblCardNumberValue, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedDate, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedUser, 0)
        Me.Controls.SetChildIndex(Me.lblEconomicUnit, 0)
        Me.Controls.SetChildIndex(Me.lblEconomicUnitValue, 0)
        Me.Controls.SetChildIndex(Me.lblCurrentPeriod, 0)
        Me.Controls.SetChildIndex(Me.lblCurrentPeriodValue, 0)
        Me.Controls.SetChildIndex(Me.lblEUNumber, 0)
        Me.Controls.SetChildIndex(Me.lblEUNumberValue, 0)
        Me.Controls.SetChildIndex(Me.lblCurrentCardBenefits, 0)
        Me.Controls.SetChildIndex(Me.grdCardBenefits, 0)
        Me.Controls.SetChildIndex(Me.btnOverwrite, 0)
        Me.Controls.SetChildIndex(Me.btnCancel, 0)
        Me.Controls.SetChildIndex(Me.btnAddRow, 0)
        Me.Controls.SetChildIndex(Me.btnRemoveRow, 0)
        Me.Controls.SetChildIndex(Me.lblReason, 0)
        Me.Controls.SetChildIndex(Me.cboReason, 0)
        Me.Controls.SetChildIndex(Me.lblComment, 0)
        Me.Controls.SetChildIndex(Me.txtComments, 0)
        CType(Me.grdCardBenefits, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsFoods, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCardNumber As System.Windows.Forms.Label
    Friend WithEvents lblCardNumberValue As System.Windows.Forms.Label
    Friend WithEvents lblEconomicUnitValue As System.Windows.Forms.Label
    Friend WithEvents lblEconomicUnit As System.Windows.Forms.Label
    Friend WithEvents lblCurrentPeriodValue As System.Windows.Forms.Label
    Friend WithEvents lblCurrentPeriod As System.Windows.Forms.Label
    Friend WithEvents lblEUNumberValue As System.Windows.Forms.Label
    Friend WithEvents lblEUNumber As System.Windows.Forms.Label
    Friend WithEvents lblCurrentCardBenefits As System.Windows.Forms.Label
    Friend WithEvents grdCardBenefits As TALMEBEX.Infrastructure.Control.WICDataGridView
    Friend WithEvents btnOverwrite As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnAddRow As System.Windows.Forms.Button
    Friend WithEvents btnRemoveRow As System.Windows.Forms.Button
    Friend WithEvents extPopupBase As TALMEBEX.Infrastructure.Control.WICExtender
    Friend WithEvents bsFoods As System.Windows.Forms.BindingSource
    Friend WithEvents hlpHelp As System.Windows.Forms.HelpProvider
    Friend WithEvents colCategoryNrName As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colSubCtgNrName As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colUnits As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtComments As System.Windows.Forms.TextBox
    Friend WithEvents lblComment As System.Windows.Forms.Label
    Friend WithEvents cboReason As TALMEBEX.Infrastructure.Control.WICComboBox
    Friend WithEvents lblReason As System.Windows.Forms.Label
End Class
