Imports System.ComponentModel
Imports TALMEBEX.Infrastructure.Interface.WICExtensions.WICExtensions
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities

Public Class CardBalanceCorrectionPopup
    Inherits Infrastructure.Layout.BaseClass_Simple_Popup
    Implements ICardBalanceCorrectionPopup

#Region "Properties"

    Private _presenter As CardBalanceCorrectionPopupPresenter = Nothing
    <Microsoft.Practices.ObjectBuilder.CreateNew()> _
    Public WriteOnly Property Presenter() As CardBalanceCorrectionPopupPresenter
        Set(ByVal value As CardBalanceCorrectionPopupPresenter)
            _presenter = value
            ' Wires the view back into the presenter. The properties below read the presenter and
            ' so need it set first.
            _presenter.View = Me
        End Set
    End Property

    Public Property CardNumber() As String
        Get
            Return _presenter.CardNumber
        End Get
        Set(ByVal param As String)
            _presenter.CardNumber = param
        End Set
    End Property
    Public Property DemographicsOnCard() As EDISDataDefinitions.Demographics
        Get
            Return _presenter.DemographicsOnCard
        End Get
        Set(ByVal value As EDISDataDefinitions.Demographics)
            _presenter.DemographicsOnCard = value
        End Set
    End Property
    Public Property BenefitsOnCard() As EDISDataDefinitions.BenefitsData
        Get
            Return _presenter.BenefitsOnCard
        End Get
        Set(ByVal value As EDISDataDefinitions.BenefitsData)
            _presenter.BenefitsOnCard = value
        End Set
    End Property

    Friend Property FoodAdjustments() As ClientList(Of cEBTAdjustmentFood)
        Get
            Return _presenter.FoodAdjustments
        End Get
        Set(ByVal value As ClientList(Of cEBTAdjustmentFood))
            _presenter.FoodAdjustments = value
        End Set
    End Property
    Friend Property Overwrite() As Boolean
        Get
            Return _presenter.Overwrite
        End Get
        Set(ByVal param As Boolean)
            _presenter.Overwrite = param
        End Set
    End Property
    Friend Property IncomeFamily() As cIncomeFamily
        Get
            Return _presenter.IncomeFamily
        End Get
        Set(ByVal value As cIncomeFamily)
            _presenter.IncomeFamily = value
        End Set
    End Property
    Friend ReadOnly Property Reason() As String
        Get
            ' Returns the AssignedCd of the chosen reason, which BindData sets as the value
            ' member.
            Return cboReason.SelectedValue

        End Get
    End Property
    Friend ReadOnly Property Comment() As String
        Get
            Return _comment
        End Get

    End Property

    Private _holdCtg As Guid
    Private _comment As String

#End Region


#Region " Constructors "


    Public Sub New()
        Me.InitializeComponent()
        ' The popup is not top level, so it is hosted inside another form; OnLoad relies on
        ' ParentForm for that.
        MyBase.TopLevel = False
    End Sub


#End Region


#Region " Overrides "


    ''' <summary>
    ''' Handles the Load event.
    ''' </summary>
    ''' <param name="e">Contains the event data</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Me._presenter.OnViewReady()

        MyBase.OnLoad(e)

        ' The close box is hidden, so the popup can only be closed through Overwrite or Cancel,
        ' and both set Overwrite.
        MyBase.ParentForm.ControlBox = False

        grdCardBenefits.Focus()

        'if online, show EBA label
        If _presenter.IsOnline Then
            Me.lblCurrentCardBenefits.Text = "Current Period EBA Benefits"
        End If

    End Sub




#End Region

    Public Sub BindData() Implements ICardBalanceCorrectionPopup.BindData
        ' ID is the value member, so the cells bound to Ctg_ID and Prod_ID hold the Guid IDs, not
        ' the display text.
        Me.colCategoryNrName.ValueMember = "ID"
        Me.colCategoryNrName.DisplayMember = "CategoryDisplayNumberAndName"
        Me.colCategoryNrName.DataSource = _presenter.FoodCategories

        Me.colSubCtgNrName.ValueMember = "ID"
        Me.colSubCtgNrName.DisplayMember = "SubCategoryDisplayNumberAndName"
        Me.colSubCtgNrName.DataSource = _presenter.AllProducts

        Me.cboReason.DisplayMember = "LongDc"
        Me.cboReason.ValueMember = "AssignedCd"
        Me.cboReason.DataSource = _presenter.ReasonCodeList

        Me.bsFoods.DataSource = _presenter.BenefitsForDisplay
        Me.grdCardBenefits.DataSource = bsFoods

        'name
        If Not String.IsNullOrEmpty(_presenter.DemographicsOnCard.HeadOfHouseholdMiddleInitial) AndAlso _
           _presenter.DemographicsOnCard.HeadOfHouseholdMiddleInitial.Trim.Length > 0 Then
            Me.lblEconomicUnitValue.Text = _presenter.DemographicsOnCard.HeadOfHouseholdFirstName + " " + _
                                           _presenter.DemographicsOnCard.HeadOfHouseholdMiddleInitial + " " + _
                                           _presenter.DemographicsOnCard.HeadOfHouseholdLastName
        Else
            Me.lblEconomicUnitValue.Text = _presenter.DemographicsOnCard.HeadOfHouseholdFirstName + " " + _
                                           _presenter.DemographicsOnCard.HeadOfHouseholdLastName
        End If

        'card
        Me.lblCardNumberValue.Text = _presenter.CardNumber

        'eu#
        Me.lblEUNumberValue.Text = _presenter.DemographicsOnCard.FamilyID.ToString


        'Current date
        If _presenter.BenefitsOnCard IsNot Nothing Then
            Me.lblCurrentPeriodValue.Text = CDate(_presenter.BenefitsOnCard.StartDate).ToString("MM/dd/yyy")
        End If

        ' disable remove row if no rows
        If Me.bsFoods.Count > 0 Then
            Me.btnRemoveRow.Enabled = True
        Else
            Me.btnRemoveRow.Enabled = False
        End If

        ' handle validation for Overwrite button

        btnOverwrite.Enabled = _presenter.Validate(Me.cboReason.SelectedValue, Me.txtComments.Text)


    End Sub


#Region "Handle Events"

    Private Enum GridColumn
        Category = 0
        Subcategory = 1
        Units = 2
    End Enum


    'If category changed - delete subcategory value so subcategory blank
    Private Sub grdCardBenefits_CellEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdCardBenefits.CellEnter
        If grdCardBenefits.CurrentCell.ColumnIndex = GridColumn.Category Then
            If grdCardBenefits.CurrentCell.Value IsNot Nothing Then
                ' Remembers the category on entry so CellEndEdit can tell whether the user really
                ' changed it.
                _holdCtg = CType(grdCardBenefits.CurrentCell.Value, Guid)
            Else
                _holdCtg = Guid.Empty
            End If
        End If
    End Sub

    Private Sub grdCardBenefits_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdCardBenefits.CellEndEdit
        Dim EBTFood As cEBTAdjustmentFood = grdCardBenefits.Rows(grdCardBenefits.CurrentRow.Index).DataBoundItem
        If grdCardBenefits.CurrentCell.ColumnIndex = GridColumn.Category Then
            If DirectCast(grdCardBenefits.CurrentCell.Value, Guid) <> _holdCtg Then
                'if did not select same guid, clear subcategory
                grdCardBenefits.Item(GridColumn.Subcategory, grdCardBenefits.CurrentRow.Index).Value = Nothing
            End If
        End If

        ' call record specific validation on this food data
        If _presenter.Validate(EBTFood) Then 'and then redisplay on main screen
            _presenter.Validate(Me.cboReason.SelectedValue, Me.txtComments.Text)
        End If

    End Sub

    Private Sub grdCardBenefits_EditingControlShowing(ByVal sender As Object, _
                                                         ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) _
                                                         Handles grdCardBenefits.EditingControlShowing
        ' if the selected column says 'Subcategory' then bind the dropdown box to the
        ' appropriate datasource
        If TypeOf grdCardBenefits.EditingControl Is ComboBox Then
            If grdCardBenefits.CurrentCell.ColumnIndex = GridColumn.Subcategory Then

                Dim editingCombo As ComboBox = DirectCast(grdCardBenefits.EditingControl, ComboBox)

                'Cache the current selection in case it is valid and we want to keep it.
                Dim holdSelection As cProductReadOnly = editingCombo.SelectedItem
                ' A new list is built each time the editor opens, so the dropdown only offers
                ' subcategories of the row's category. The column itself stays bound to
                ' AllProducts, so saved values in other rows still display.
                Dim filteredProductList As BindingList(Of cProductReadOnly) = New BindingList(Of cProductReadOnly)

                ' Resets the selection before rebinding. The cached selection above was taken
                ' first so it is not lost.
                editingCombo.SelectedIndex = 0

                'Refresh combo box in case binding changes it's selection.
                DirectCast(editingCombo.BindingContext(editingCombo.DataSource), CurrencyManager).Refresh()
                editingCombo.DisplayMember = "SubCategoryDisplayNumberAndName"
                editingCombo.ValueMember = "ID"

                'Get value of category in the cleared row
                Dim currentRowIndex As Integer = grdCardBenefits.CurrentCell.RowIndex
                Dim currentCtgID As Guid = CType(grdCardBenefits.Item(GridColumn.Category, currentRowIndex).Value, Guid)

                'update combo box with subcategories filtered by category
                FilterProductValues(currentCtgID)
                Dim plist As ClientList(Of cProductReadOnly) = Me._presenter.FilteredProductList
                If plist IsNot Nothing Then
                    filteredProductList.ResetBindings()
                    'Load filteredProductList with products filtered by currentCtgID
                    filteredProductList.Clear()
                    For Each p As cProductReadOnly In plist
                        filteredProductList.Add(p)
                    Next
                    filteredProductList.RaiseListChangedEvents = True
                    'Bind filtered list to combobox
                    editingCombo.DataSource = filteredProductList
                End If

                'See if holdSelection is a member of the new filtered list.  If so, leave selection as holdSelection
                'Else set selection to blank at top of list (a new row has no selection yet).
                If holdSelection IsNot Nothing AndAlso holdSelection.FC_ID = currentCtgID Then
                    editingCombo.SelectedItem = holdSelection
                Else
                    editingCombo.SelectedIndex = 0
                End If

            ElseIf grdCardBenefits.CurrentCell.ColumnIndex = GridColumn.Units Then
                'Do nothing.  Units columnis not combo box.
            End If
        ElseIf grdCardBenefits.CurrentCell.ColumnIndex = GridColumn.Units Then
            'if it's the Unit column, then set the validation to check for AcceptedType.Number and a length of 3
            Me.extPopupBase.SetValueType(DirectCast(grdCardBenefits.EditingControl, TextBox), Infrastructure.Control.AcceptedType.Number)
            Me.extPopupBase.SetIntegerLength(DirectCast(grdCardBenefits.EditingControl, TextBox), 3)
        End If

    End Sub


    ''' <summary>
    ''' If the subcategory list only has the default (blank) value, potentially due 
    ''' to an error condition, then trap the error here and don't put it on the screen,
    ''' so the user cannot try and make a selection from this list.
    ''' Actual processing for this error condition occurs in ADDROW->Insert handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub grdCardBenefits_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles grdCardBenefits.DataError
        Dim editingCombo As ComboBox = TryCast(grdCardBenefits.EditingControl, ComboBox)
        ' Suppresses the grid's default error dialog and keeps the cell in edit. A combo box
        ' editor is then rebound to the filtered list with the blank entry selected.
        e.ThrowException = False
        e.Cancel = True
        If editingCombo Is Nothing Then Return
        Dim holdSelection As cProductReadOnly = editingCombo.SelectedItem
        editingCombo.DisplayMember = "SubCategoryDisplayNumberAndName"
        editingCombo.ValueMember = "ID"
        editingCombo.DataSource = _presenter.FilteredProductList
        editingCombo.SelectedIndex = 0 'blank line on the top of thelist

    End Sub
    ''' <summary>
    ''' Filters the product list to get just the products associated with currentCtgid,
    ''' places the products in the FilteredProductList,  and inserts a blank, 'Please select' 
    ''' record at the top of the list.
    ''' </summary>
    ''' <param name="currentCtgID"></param>
    ''' <remarks></remarks>
    Private Sub FilterProductValues(ByVal currentCtgID As Guid)
        'Load filteredProductList with values in AllProducts filtered by ctgID
        Dim ht As Hashtable = New Hashtable
        ht.Add("FC_ID", currentCtgID)
        ' Fills FilteredProductList with the products whose FC_ID equals the category. A category
        ' with no products leaves only the blank record.
        _presenter.AllProducts.FindIntheList(ht, _presenter.FilteredProductList)

        'Insert a blank (' Please select..') record on the top of the filteredProductList 
        Dim nullRecord As New cProductReadOnly 'this is the blank record at the top of the combo box
        nullRecord.ID = Guid.Empty
        nullRecord.Name = String.Empty
        ' Index 0 of the filtered list is always this blank record. The editor code and the
        ' DataError handler select index 0 to mean "nothing chosen".
        _presenter.FilteredProductList.Insert(0, nullRecord)

    End Sub


    ''' <summary>
    ''' Handle the event when a user adds a new row:
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAddRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRow.Click

        ' adds a new row
        Me.bsFoods.AddNew()
        'and then refresh it since we add it to the end of the current list
        Me.bsFoods.CurrencyManager.Refresh()
        ' Moves focus to the category cell of the new row, since its subcategory can only be
        ' picked after a category is chosen.
        grdCardBenefits.CurrentCell = grdCardBenefits.Item(GridColumn.Category, grdCardBenefits.CurrentRow.Index)
        ' once we add a row, we want to be able to remove it.  So turn the remove button to 
        ' enabled
        Me.btnRemoveRow.Enabled = True

        'put edit mode on grid to trigger validation
        grdCardBenefits.BeginEdit(True)

        Dim EBTFood As cEBTAdjustmentFood = grdCardBenefits.Rows(grdCardBenefits.CurrentRow.Index).DataBoundItem

        ' call record specific validation on this food data
        _presenter.Validate(EBTFood)

    End Sub

    Private Sub OnAddingNew(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles bsFoods.AddingNew
        ' New rows are created by the presenter rather than by the grid, so each row starts with
        ' whatever the presenter sets.
        e.NewObject = _presenter.CreateFood()
    End Sub

    ''' <summary>
    ''' Handles the Click event of the removeRow widget
    ''' removes a row from the grid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnRemoveRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveRow.Click
        bsFoods.Remove(grdCardBenefits.CurrentRow.DataBoundItem())


        ' Keeps Remove Row disabled once the list is empty, so the CurrentRow lookup above is
        ' never reached with no rows.
        If bsFoods.Count <= 0 Then btnRemoveRow.Enabled = False

        CallValidate()

    End Sub


    Private Sub btnOverwrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOverwrite.Click
        Dim myresult As Boolean

        ' validate
        myresult = _presenter.Validate(Me.Reason, Me.txtComments.Text)

        ' call record specific validation on this food data.
        If myresult Then
            myresult = CallValidate()
        End If


        If myresult = True Then 'Valid screen

            'Valid screen condition
            'Compare current values with values originally displayed to see if anything has changed
            Dim fooddataChanged As Boolean = False
            'Get values currently in the grid.
            Dim newFoods As ClientList(Of cEBTAdjustmentFood) = New ClientList(Of cEBTAdjustmentFood)
            newFoods.AddRange(_presenter.BenefitsForDisplay)
            Dim originalFoods As ClientList(Of cEBTAdjustmentFood) = _presenter.BenefitsForDisplayOrig

            ' A row added or removed always counts as a change, whatever the other rows hold.
            If newFoods.Count <> _presenter.BenefitsForDisplayOrig.Count Then
                fooddataChanged = True
            Else
                For x As Integer = 0 To newFoods.Count - 1
                    ' Rows are compared by position, so reordered rows count as a change. A row
                    ' whose quantity is empty on either side also counts as changed, because both
                    ' quantities must have a value to match.
                    If newFoods(x).Ctg_ID = originalFoods(x).Ctg_ID AndAlso _
                    newFoods(x).Prod_ID = originalFoods(x).Prod_ID AndAlso _
                    newFoods(x).Quantity.HasValue AndAlso originalFoods(x).Quantity.HasValue AndAlso _
                    newFoods(x).Quantity.Value = originalFoods(x).Quantity.Value Then
                        'dont do anything
                    Else
                        fooddataChanged = True
                        ' Setting the loop variable past the last index ends the For loop after
                        ' the first difference is found.
                        x = newFoods.Count
                    End If
                Next
            End If

            ' Overwriting with nothing changed is refused: error 9057 is shown and the popup stays
            ' open.
            If fooddataChanged = False Then

                myresult = False
                Dim errorArgs As New List(Of String)
                errorArgs.Add("change in a food")
                errorArgs.Add("overwrite action")
                ' report error if not enough data 
                _presenter.DisplayRequiredError(9057, errorArgs)

            End If
        End If



        'If valid screen
        If myresult = True Then
            'set the foodadjustments list so that the Benefit will be created accurately
            _presenter.RebuildCardBenefits()

            ' Comment is captured only on a successful overwrite. Until then it stays Nothing.
            Me._comment = Me.txtComments.Text

            ' The flag is set before Close so the caller can read it once the popup has gone.
            Me.Overwrite = True
            Me.Close()
        End If

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel always reports no overwrite, even if rows were edited.
        Me.Overwrite = False
        Me.Close()
    End Sub


    Private Sub cboReason_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboReason.SelectionChangeCommitted

        ' A comment is marked as required only when the reason code is "OTHR".
        extPopupBase.SetRequired(Me.lblComment, Me.cboReason.SelectedValue.ToString.IsEqual("OTHR"))

        If _presenter.Validate(Me.Reason, Me.txtComments.Text) Then
            CallValidate()
        End If

    End Sub

#End Region

    Private Sub txtComments_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComments.Leave
        If _presenter.Validate(Me.Reason, Me.txtComments.Text) Then
            CallValidate()
        End If
    End Sub


#Region "Handle Error Messages"
    Private Sub SetStatusBarError(ByVal errorMessage As ErrorMessageController.Interface.BusinessEntities.cErrorMessage) Implements ICardBalanceCorrectionPopup.SetStatusBarError
        ' handle validation for Overwrite button

        If errorMessage Is Nothing Then  'there are no errors, clear status bar and allow macro to be used
            Me.lblBaseStatus.Text = String.Empty
            btnOverwrite.Enabled = True
        Else 'disable overwrite button if there are errors (errors that prevent save)
            Me.lblBaseStatus.Text = errorMessage.PublicErrorDc
            If errorMessage.MessageBoxType.HasValue Then
                ' A message type of 16 or less disables Overwrite. A higher type still shows its
                ' text but leaves Overwrite enabled.
                If errorMessage.MessageBoxType.Value <= 16 Then
                    btnOverwrite.Enabled = False
                Else
                    btnOverwrite.Enabled = True
                End If
            Else
                btnOverwrite.Enabled = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' Stops at the first invalid row, so the status bar shows that row's error and later rows are
    ''' not checked.
    ''' </summary>
    Private Function CallValidate() As Boolean
        Dim myresult As Boolean = True
        For Each food As cEBTAdjustmentFood In _presenter.BenefitsForDisplay
            myresult = _presenter.Validate(food)
            If myresult = False Then Exit For
        Next

        ' With no rows the loop never runs, so the result stays True and the status bar is
        ' cleared, which enables Overwrite.
        If _presenter.BenefitsForDisplay.Count = 0 Then
            Me.SetStatusBarError(Nothing)
        End If
        Return myresult
    End Function


#End Region



 
End Class
