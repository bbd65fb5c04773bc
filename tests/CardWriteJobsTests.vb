Imports System.IO
Imports System.Xml.Linq
Imports EBTCardReader.Tests.PopupDriver
Imports Host
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Shell
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.EBTCardReader
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports Xunit

''' <summary>
''' The smart-card jobs that write the card: CardBalanceCorrection (with its popup),
''' CardChangePIN, CardForgottenPIN, CardUnlock and WriteBenefitsToCard.
''' </summary>
Public Class CardWriteJobsTests

    ''' <summary>
    ''' The card number that the sample card.xml holds. It appears in the saved-record texts, is
    ''' used to load the card after a correction, and is the card the reader must hold for
    ''' WriteBenefitsToCard to accept family 100001.
    ''' </summary>
    Private Const PAN As String = "6009000000000001"

#Region "PIN jobs"

    ''' <summary>
    ''' Each row gives the topic, the card file the reader starts with, the PIN expected on the card
    ''' afterwards, and the type code of the audit record. The unlock row expects the card's PIN
    ''' 1234 kept; the other two expect 5678.
    ''' </summary>
    <Theory>
    <InlineData("CardChangePIN", "card.xml", "5678", "CPIN")>
    <InlineData("CardForgottenPIN", "card-locked.xml", "5678", "FPIN")>
    <InlineData("CardUnlock", "card-locked.xml", "1234", "UNLK")>
    Public Sub PinJobUpdatesTheCardAndSavesItsAuditTransaction(ByVal topic As String, ByVal cardFile As String, ByVal pin As String, ByVal transType As String)
        Using run As New JobRun()
            ' Jobs only read card.xml, so a locked start is made by copying the locked file over
            ' it. Overwriting is harmless because each JobRun works on its own copy of the data
            ' folder.
            If cardFile <> "card.xml" Then File.Copy(run.DataFile(cardFile), run.DataFile("card.xml"), True)

            ' The single message box is answered OK. Its last text starting with 10105 marks the
            ' success message.
            Assert.StartsWith("10105 ", run.Fire(topic, EventArgs.Empty, DialogResult.OK).Last())

            Dim card As XElement = XElement.Load(run.DataFile("card.xml"))
            Assert.Equal(pin, card.@PIN)
            ' All three rows expect the card unlocked afterwards. For the two rows that start
            ' locked, this is the job's own change.
            Assert.Equal("false", card.@PINLocked)
            ' Contains on a list of strings compares whole lines, so the record must be exactly
            ' PAN, type code and today's date in yyyy-MM-dd form.
            Assert.Contains("Saved EBT card " & PAN & ": " & transType & " transaction of " & Date.Today.ToString("yyyy-MM-dd"), run.SavedRecords())
        End Using
    End Sub

    <Fact>
    Public Sub CardChangePINWithAWrongPinCountsTheTryAndChangesNothing()
        Using run As New JobRun()
            ' Keying 9999 against a card whose PIN is 1234 sends the job down its wrong-PIN path,
            ' which ends in message 10106.
            Dim reader As XElement = XElement.Load(run.DataFile("reader.xml"))
            reader.@KeyedPIN = "9999"
            reader.Save(run.DataFile("reader.xml"))

            Assert.StartsWith("10106 ", run.Fire("CardChangePIN", EventArgs.Empty, DialogResult.OK).Last())

            Dim card As XElement = XElement.Load(run.DataFile("card.xml"))
            Assert.Equal("1234", card.@PIN)
            ' A refused PIN still changes the card: its try count goes from none to 1, while the
            ' PIN stays 1234 and no record is saved.
            Assert.Equal("1", card.@PINTries)
            Assert.Empty(run.SavedRecords())
        End Using
    End Sub

    ''' <summary>
    ''' The card-writing jobs, balance correction included, all stop with the same 10104 message
    ''' when the reader holds no card.
    ''' </summary>
    <Theory>
    <InlineData("CardChangePIN")>
    <InlineData("CardForgottenPIN")>
    <InlineData("CardUnlock")>
    <InlineData("CardBalanceCorrection")>
    Public Sub NoCardInTheReaderShowsTheReadMessage(ByVal topic As String)
        Using run As New JobRun()
            ' With card.xml gone the reader is empty.
            File.Delete(run.DataFile("card.xml"))

            Assert.StartsWith("10104 ", run.Fire(topic, EventArgs.Empty, DialogResult.OK).Last())
            Assert.Empty(run.SavedRecords())
        End Using
    End Sub

#End Region

#Region "Card balance correction"

    <Fact>
    Public Sub CardBalanceCorrectionWritesTheEditedPeriodAndSavesTheAdjustment()
        Using run As New JobRun()
            Dim texts As List(Of String)
            ' The driver exists only while this one job fires. The lambda fills the grid whose
            ' columns are category (0), subcategory (1) and units (2).
            Using New PopupDriver(Work(Of CardBalanceCorrectionPopup)(
                Sub(popup)
                    Dim grid As DataGridView = Find(Of DataGridView)(popup, "grdCardBenefits")
                    ' Milk (02 015) from 2 to 3, then a new row of 2 whole grains (16 000).
                    EditCell(grid, 0, 2, Sub(editor) editor.Text = "3")
                    ClickButton(popup, "btnAddRow")
                    ' btnAddRow appends its row at the end, so the new row is the last one.
                    Dim newRow As Integer = grid.Rows.Count - 1
                    EditCell(grid, newRow, 0, Sub(editor) PickItem(editor, "16 - Whole grains"))
                    EditCell(grid, newRow, 1, Sub(editor) PickItem(editor, "000 - Whole grain bread, rice or pasta"))
                    EditCell(grid, newRow, 2, Sub(editor) editor.Text = "2")
                    ClickButton(popup, "btnOverwrite")
                End Sub))
                texts = run.Fire("CardBalanceCorrection", EventArgs.Empty, DialogResult.OK)
            End Using

            Assert.StartsWith("10105 ", texts.Last())
            ' Single fails unless the written card holds exactly one period starting 2026-12-01.
            Dim december As XElement = XElement.Load(run.DataFile("card.xml")).<Benefits>.<Period>.Single(Function(p) p.@StartDate = "2026-12-01")
            ' Units are written in hundredths: milk entered as 3 becomes 300, and grains entered
            ' as 2 becomes 200. The added food comes after the foods already on the card.
            Assert.Equal({"02015=300", "03001=100", "05002=100", "06002=3600", "19001=1100", "16000=200"}, december.<Food>.Select(Function(f) f.@ItemCode & "=" & f.@Units))

            Dim data As IClinicServicesDataModuleService = run.Host.RootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True)
            ' The card must be loaded by number first; the next line reads the loaded card from
            ' EBTCardDataSetEntity as the first card in its list.
            data.GetEBTCardByCardNumber(CDec(PAN))
            Dim adjustment As cEBTAdjustmentTransaction = data.EBTCardDataSetEntity.cEBTCardList(0).cEBTAdjustmentTransactionList.Single()
            Assert.Equal("DAMG", adjustment.ManAdjReasonCd)
            Dim products = run.Host.RootWorkItem.Services.Get(Of IFoodRuleService)(True).GetProducts(False, True)
            ' Worked example: milk went from 2 to 3, so its adjustment food holds 1. The new
            ' grains row holds 2. The four unchanged foods get no adjustment food.
            Dim milk = products.Single(Function(p) p.CategoryNr = 2 AndAlso p.SubCategoryNr = 15)
            Dim grains = products.Single(Function(p) p.CategoryNr = 16 AndAlso p.SubCategoryNr = 0)
            ' One food per changed container: its product, its container and the change in units.
            Assert.Equal({milk.ID.ToString() & " " & milk.cProdContainerReadOnlyList(0).ID.ToString() & " 1",
                          grains.ID.ToString() & " " & grains.cProdContainerReadOnlyList(0).ID.ToString() & " 2"},
                         adjustment.cEBTAdjustmentFoodList.Select(Function(f) f.Prod_ID.ToString() & " " & f.PCon_ID.ToString() & " " & f.Quantity.Value.ToString("0.##")))

            ' Every food of the period removed: the period is written with no units (the module's placeholder food 1).
            Using New PopupDriver(Work(Of CardBalanceCorrectionPopup)(
                Sub(popup)
                    ' The loop runs until btnRemoveRow turns disabled, which happens once the grid
                    ' is empty. It never counts rows itself.
                    Do While Find(Of Button)(popup, "btnRemoveRow").Enabled
                        ClickButton(popup, "btnRemoveRow")
                    Loop
                    ClickButton(popup, "btnOverwrite")
                End Sub))
                ' This second correction starts from the card the first one wrote, with six foods
                ' in December.
                texts = run.Fire("CardBalanceCorrection", EventArgs.Empty, DialogResult.OK)
            End Using
            Assert.StartsWith("10105 ", texts.Last())
            december = XElement.Load(run.DataFile("card.xml")).<Benefits>.<Period>.Single(Function(p) p.@StartDate = "2026-12-01")
            Assert.Equal({"00001=0"}, december.<Food>.Select(Function(f) f.@ItemCode & "=" & f.@Units))
        End Using
    End Sub

    <Fact>
    Public Sub CardBalanceCorrectionRefusesAnUnchangedOverwriteAndCancelWritesNothing()
        Using run As New JobRun()
            ' The whole file text is kept so that any write at all, even an identical one, would
            ' show up as a change.
            Dim cardBefore As String = File.ReadAllText(run.DataFile("card.xml"))
            ' Status is set inside the lambda. Starting it at Nothing makes the assertion fail if
            ' the popup was never driven.
            Dim status As String = Nothing
            Using New PopupDriver(Work(Of CardBalanceCorrectionPopup)(
                Sub(popup)
                    ' Overwrite with no edit is refused with a status text, and the popup stays
                    ' open. Cancel then closes it without writing.
                    ClickButton(popup, "btnOverwrite")
                    status = Find(Of Label)(popup, "lblBaseStatus").Text
                    ClickButton(popup, "btnCancel")
                End Sub))
                run.Fire("CardBalanceCorrection", EventArgs.Empty, DialogResult.OK)
            End Using

            Assert.Equal("A change in a food is required for the overwrite action.", status)
            Assert.Equal(cardBefore, File.ReadAllText(run.DataFile("card.xml")))
            Assert.Empty(run.SavedRecords())
        End Using
    End Sub

    <Fact>
    Public Sub CardBalanceCorrectionOfThisMonthWritesThePeriodsInDateOrder()
        Using run As New JobRun()
            ' The card holds November and January; this month, December, is added by the correction.
            Dim oldCard As XElement = XElement.Load(run.DataFile("card.xml"))
            ' Moving the first period to November leaves the card with no December period. The
            ' grid therefore starts empty, and the added row is row 0.
            oldCard.<Benefits>.<Period>.First().@StartDate = "2026-11-01"
            oldCard.<Benefits>.<Period>.First().@EndDate = "2026-11-30"
            oldCard.Save(run.DataFile("card.xml"))
            Using New PopupDriver(Work(Of CardBalanceCorrectionPopup)(
                Sub(popup)
                    Dim grid As DataGridView = Find(Of DataGridView)(popup, "grdCardBenefits")
                    ClickButton(popup, "btnAddRow")
                    EditCell(grid, 0, 0, Sub(editor) PickItem(editor, "16 - Whole grains"))
                    EditCell(grid, 0, 1, Sub(editor) PickItem(editor, "000 - Whole grain bread, rice or pasta"))
                    EditCell(grid, 0, 2, Sub(editor) editor.Text = "2")
                    ClickButton(popup, "btnOverwrite")
                End Sub))
                Assert.StartsWith("10105 ", run.Fire("CardBalanceCorrection", EventArgs.Empty, DialogResult.OK).Last())
            End Using

            Dim starts As IEnumerable(Of Date) = XElement.Load(run.DataFile("card.xml")).<Benefits>.<Period>.Select(Function(p) CDate(p.@StartDate))
            ' December goes between November and January instead of being appended after January.
            Assert.Equal({#11/1/2026#, #12/1/2026#, #1/1/2027#}, starts)
        End Using
    End Sub

    <Fact>
    Public Sub CardBalanceCorrectionKeepsAUnitsEntryThatIsNoNumberInEdit()
        Using run As New JobRun()
            Dim inEdit As Boolean
            Using New PopupDriver(Work(Of CardBalanceCorrectionPopup)(
                Sub(popup)
                    Dim grid As DataGridView = Find(Of DataGridView)(popup, "grdCardBenefits")
                    ' A lone "." cannot be read as a number, so EndEdit in EditCell cannot commit
                    ' it and the cell stays in edit mode.
                    EditCell(grid, 0, 2, Sub(editor) editor.Text = ".")
                    inEdit = grid.IsCurrentCellInEditMode
                    ' Cancel ends the job without writing, which is why no record is saved.
                    ClickButton(popup, "btnCancel")
                End Sub))
                run.Fire("CardBalanceCorrection", EventArgs.Empty, DialogResult.OK)
            End Using

            Assert.True(inEdit)
            Assert.Empty(run.SavedRecords())
        End Using
    End Sub

    <Fact>
    Public Sub CardBalanceCorrectionWithUnsentBenefitsShowsOnlyThePendingBenefitsMessage()
        Using run As New JobRun()
            ' ThreadOption.Publisher runs the validator on the publishing thread during the job,
            ' so its answer is in the event arguments before the job reads them.
            run.Host.RootWorkItem.EventTopics("OnValidateBenefits").AddSubscription(New BenefitsValidator(), GetType(BenefitsValidator).GetMethod("OnValidateBenefits"), ThreadOption.Publisher)

            Dim texts As List(Of String) = run.Fire("CardBalanceCorrection", EventArgs.Empty, DialogResult.OK)

            ' Exactly two boxes are shown. The job stops after the pending-benefits message and
            ' shows nothing after it.
            Assert.Equal(2, texts.Count)
            Assert.StartsWith("The family has pending benefits", texts(1))
            Assert.Empty(run.SavedRecords())
        End Using
    End Sub

#End Region

#Region "Write benefits to card"

    <Fact>
    Public Sub WriteBenefitsToCardWritesTheHouseholdAndItsBenefits()
        Using run As New JobRun()
            ' The arguments are built as the command line would build them: family, card number
            ' and benefits file.
            run.Fire("WriteBenefitsToCard", New TopicArguments(run.Host.RootWorkItem).Build("WriteBenefitsToCard", {"100001", PAN, "benefits.xml"}), DialogResult.OK)

            ' The job publishes one success event, and its data is True.
            Assert.True(DirectCast(run.Published("CardReaderTransactionSuccess").Single(), EventArgs(Of Boolean)).Data)
            Dim card As XElement = XElement.Load(run.DataFile("card.xml"))
            Assert.Equal({"1000011", "1000012", "1000013"}, card.<Demographics>.<Participant>.Select(Function(p) p.@ParticipantID))
            ' Single means only the February period from the benefits file is on the card
            ' afterwards.
            Dim february As XElement = card.<Benefits>.<Period>.Single()
            Assert.Equal("2027-02-01", february.@StartDate)
            Assert.Equal(5, february.<Food>.Count())
        End Using
    End Sub

    <Fact>
    Public Sub WriteBenefitsToCardRefusesAnotherCard()
        Using run As New JobRun()
            Dim cardBefore As String = File.ReadAllText(run.DataFile("card.xml"))

            ' 6009000000000004 is a stock card, not the family's active card.
            Dim texts As List(Of String) = run.Fire("WriteBenefitsToCard", New TopicArguments(run.Host.RootWorkItem).Build("WriteBenefitsToCard", {"100001", "6009000000000004", "benefits.xml"}), DialogResult.OK)

            Assert.Equal("Card in the card reader does not match the active card number of the economic unit", texts.Last())
            Assert.False(DirectCast(run.Published("CardReaderTransactionSuccess").Single(), EventArgs(Of Boolean)).Data)
            ' The refusal comes before any write; the failure event is still published.
            Assert.Equal(cardBefore, File.ReadAllText(run.DataFile("card.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub WriteBenefitsToCardShowsAnUnexpectedErrorAndReportsFailure()
        Using run As New JobRun()
            ' The cast exposes the benefits list as Third, so the test can spoil it before firing.
            Dim e = DirectCast(run.Arguments("WriteBenefitsToCard", "100001", PAN, "benefits.xml"), EventArgs(Of String, List(Of Boolean), List(Of EDISDataDefinitions.BenefitsData), cIncomeFamily, cFamilyClinic))
            ' One food without its units: the card reader refuses the benefits.
            e.Third(0).AvailableUnits.RemoveAt(4)

            Dim texts As List(Of String) = run.Fire("WriteBenefitsToCard", e, DialogResult.OK)

            ' Removing index 4 leaves 4 unit entries for the 5 item codes of the February period.
            ' The mismatch reaches the user as message 10120 and is published as failure.
            Assert.StartsWith("10120 An unexpected error occurred: The benefits from 2027-02-01 hold 5 item codes but 4 units", texts.Last())
            Assert.False(DirectCast(run.Published("CardReaderTransactionSuccess").Single(), EventArgs(Of Boolean)).Data)
        End Using
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>Edits a grid cell as a user does: enters it, sets its editor, leaves it.</summary>
    Private Shared Sub EditCell(ByVal grid As DataGridView, ByVal row As Integer, ByVal column As Integer, ByVal edit As Action(Of Control))
        ' BeginEdit acts on the current cell, so the cell is made current first.
        grid.CurrentCell = grid.Rows(row).Cells(column)
        ' BeginEdit(True) selects the cell's content, so setting the editor's text replaces it.
        ' The editing control is the combo box or text box of that column.
        grid.BeginEdit(True)
        edit(grid.EditingControl)
        ' EndEdit commits the value as leaving the cell would. It returns False and keeps the cell
        ' in edit mode when the value cannot be committed.
        grid.EndEdit()
    End Sub

    Private Shared Sub PickItem(ByVal editor As Control, ByVal text As String)
        Dim list As ComboBox = DirectCast(editor, ComboBox)
        ' FindStringExact gives -1 for an unknown text, which leaves the combo box with no
        ' selection instead of throwing.
        list.SelectedIndex = list.FindStringExact(text)
    End Sub

    ''' <summary>The family module's check of the benefits: it finds them not validated.</summary>
    Public Class BenefitsValidator
        Public Sub OnValidateBenefits(ByVal sender As Object, ByVal e As EventArgs(Of cBenefitFamilyDatasetEntity, Decimal, String))
            ' The job reads Third back after publishing. The value NotValidated makes it show the
            ' pending-benefits message and stop.
            e.Third = "NotValidated"
        End Sub
    End Class

#End Region

End Class
