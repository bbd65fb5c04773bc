Imports System.IO
Imports System.Xml.Linq
Imports Host
Imports Shell
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports Xunit

''' <summary>
''' The card setup jobs: card setup, hot card, card replacement and reinstatement, fired as the family
''' screen fires them on the sample families (100001 with the active card ...0001 holding two
''' benefit periods, 100002 with the hot card ...0002, 100003 with no card) and the card stock
''' (...0003 and ...0004 of local agency 1, ...0005 of local agency 2).
''' </summary>
Public Class CardSetupJobsTests

    Private Const Success As String = "10105 The card transaction completed successfully."

#Region "Jobs"

    <Fact>
    Public Sub CardSetupWritesTheNewCardAndSavesItsSetup()
        Using run As New JobRun()
            InsertCard(run, "6009000000000003")
            ' Family 100001 as before its first card: three participants, one middle name empty.
            Dim e = DirectCast(run.Arguments("CardSetup", "100001"), EventArgs(Of cIncomeFamily, cFamilyClinic))
            e.First.ActiveCardNr = Nothing
            e.First.CardNr = Nothing
            Data(run).BenefitFamily.cFamilyMemberList.Single(Function(m) m.FirstName = "Diego").cParticipantList(0).MiddleName = String.Empty

            Assert.Equal(Success, run.Fire("CardSetup", e, DialogResult.OK).Last())
            Dim card As XElement = XElement.Load(run.DataFile("card.xml"))
            Assert.Equal("5678", card.@PIN)
            Assert.Equal({"Ana", "Diego", "Sofia"}, card.<Demographics>.<Participant>.Select(Function(p) p.@FirstName))
            Assert.Equal(6009000000000003D, e.First.ActiveCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card 6009000000000003: SETP transaction"))
        End Using
    End Sub

    <Fact>
    Public Sub HotCardMakesTheActiveCardHot()
        Using run As New JobRun()
            Dim e = DirectCast(run.Arguments("HotCard", "100001", "3"), EventArgs(Of Boolean, Integer, DateTimeOffset, cIncomeFamily))

            Assert.Empty(run.Fire("HotCard", e))
            Assert.Null(e.Fourth.ActiveCardNr)
            Assert.Equal(6009000000000001D, e.Fourth.HotCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card 6009000000000001: HOTC transaction") AndAlso line.EndsWith("reason 3"))
        End Using
    End Sub

    ''' <summary>During a replacement the new card number is the active one already: the hot card number is made hot.</summary>
    <Fact>
    Public Sub HotCardOfAReplacementSetupMakesTheHotCardNumberHot()
        Using run As New JobRun()
            Dim e = DirectCast(run.Arguments("HotCard", "100001", "3"), EventArgs(Of Boolean, Integer, DateTimeOffset, cIncomeFamily))
            e.First = True
            e.Fourth.HotCardNr = e.Fourth.ActiveCardNr
            e.Fourth.ActiveCardNr = 6009000000000003D

            Assert.Empty(run.Fire("HotCard", e))
            Assert.Equal(6009000000000001D, e.Fourth.HotCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card 6009000000000001: HOTC transaction"))
        End Using
    End Sub

    <Fact>
    Public Sub CardReplaceSetupMovesTheOldCardsBenefitsToTheNewCard()
        Using run As New JobRun()
            Dim e = DirectCast(run.Arguments("CardReplaceSetup", "100001", "3"), EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer))
            ' The old card's first period has its milk used up.
            Dim oldCard As XElement = XElement.Load(run.DataFile("card.xml"))
            oldCard.<Benefits>.<Period>.First().<Food>.First().@Units = "0"
            oldCard.Save(run.DataFile("card.xml"))
            Dim texts As List(Of String) = Fire(run, "CardReplaceSetup", e, "6009000000000003", DialogResult.OK, DialogResult.Yes)

            Assert.Equal(Success, texts.Last())
            Dim card As XElement = XElement.Load(run.DataFile("card.xml"))
            Assert.Equal("6009000000000003", card.@PAN)
            Assert.Equal({5, 5}, card.<Benefits>.<Period>.Select(Function(p) p.<Food>.Count()))
            Assert.Equal(6009000000000003D, e.First.ActiveCardNr)
            Assert.Equal(6009000000000001D, e.First.HotCardNr)
            Dim lines As List(Of String) = run.SavedRecords()
            Assert.Contains(lines, Function(line) line.StartsWith("Saved EBT card 6009000000000001: HOTC transaction"))
            Assert.Contains(lines, Function(line) line.StartsWith("Saved EBT card 6009000000000003: REPL transaction"))
            ' The two periods moved, one food record each: no period is added for this month.
            Assert.Contains(lines, Function(line) line.StartsWith("Saved EBT card 6009000000000003: TRAN issuance") AndAlso line.EndsWith(", 10 foods"))
            ' The receipt lists only the foods with units left: not the used-up milk.
            Assert.DoesNotContain(OnlineBalanceJobsTests.Receipt(run), Function(line) line.Contains("LACT FREE MILK -"))
        End Using
    End Sub

    <Fact>
    Public Sub CardReplaceSetupOfAFamilyWithAdjustmentsButNoIssuance()
        Using run As New JobRun()
            Dim e = DirectCast(run.Arguments("CardReplaceSetup", "100001", "3"), EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer))
            Dim oldCard As cEBTCard = e.First.CurrentActiveCard
            oldCard.cEBTIssuanceList.Clear()
            Dim adjustment As New cEBTAdjustmentTransaction With {.ID = Guid.NewGuid(), .EBTC_ID = oldCard.ID, .UniqueNr = 7, .ManAdjReasonCd = "DAMG", .TransTypeCd = "MAN", .TransactionDt = DateTimeOffset.Now, .TransactionDtAsSaved = DateTimeOffset.Now}
            adjustment.cEBTAdjustmentFoodList.Add(New cEBTAdjustmentFood With {.Quantity = 2D, .PCon_ID = New Guid("cc002015-0000-0000-0000-000000000000"), .IssueDt = DateTimeOffset.Now, .FirstUseDt = DateTimeOffset.Now, .LastUseDt = DateTimeOffset.Now})
            oldCard.cEBTAdjustmentTransactionList.Add(adjustment)

            Assert.Equal(Success, Fire(run, "CardReplaceSetup", e, "6009000000000003", DialogResult.OK, DialogResult.Yes).Last())
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card 6009000000000003: TRAN issuance"))
        End Using
    End Sub

    <Fact>
    Public Sub CardReplaceSetupKeepsEachDirectShipFlagWithItsFood()
        Using run As New JobRun()
            Dim e = DirectCast(run.Arguments("CardReplaceSetup", "100001", "3"), EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer))
            ' The latest issuance, of this month: whole milk in two rows, then eggs shipped directly.
            Dim issued As DateTimeOffset = DateTimeOffset.Now
            Dim issuance As New cEBTIssuance With {.ID = Guid.NewGuid(), .EBTIssueTypeCd = "ISSU", .IssueDt = issued}
            issuance.cEBTUniqueIssuanceList.Add(New cEBTUniqueIssuance With {.IssueDt = issued})
            For Each container As String In {"cc002001", "cc002001", "cc001000"}
                issuance.cEBTIssuedFoodList.Add(New cEBTIssuedFood With {.IssueDt = issued, .Quantity = 1D, .DirectShipIn = container = "cc001000",
                                                                        .PCon_ID = New Guid(container & "-0000-0000-0000-000000000000")})
            Next
            e.First.CurrentActiveCard.cEBTIssuanceList.Add(issuance)

            Assert.Equal(Success, Fire(run, "CardReplaceSetup", e, "6009000000000003", DialogResult.OK, DialogResult.Yes).Last())
            ' Its foods not on the card join this month's period, with no quantity and their own flags.
            Dim tran As cEBTIssuance = e.First.cEBTCardList.Single(Function(c) c.CardNr = 6009000000000003D).cEBTIssuanceList.Last()
            Assert.Equal({"cc002001 False", "cc001000 True"}, tran.cEBTIssuedFoodList.Where(Function(f) f.Quantity = 0).Select(Function(f) f.PCon_ID.Value.ToString().Substring(0, 8) & " " & f.DirectShipIn))
        End Using
    End Sub

    <Fact>
    Public Sub CardReplaceSetupMarksTheFoodsTheLatestIssuanceShipsDirectly()
        Using run As New JobRun()
            Dim e = DirectCast(run.Arguments("CardReplaceSetup", "100001", "3"), EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer))
            ' The latest issuance ships the cheese and the peanut butter directly.
            Dim directShip As String() = {"cc003001", "cc006002"}
            For Each food As cEBTIssuedFood In e.First.CurrentActiveCard.cEBTIssuanceList.Last().cEBTIssuedFoodList
                food.DirectShipIn = directShip.Contains(food.PCon_ID.Value.ToString().Substring(0, 8))
            Next

            Assert.Equal(Success, Fire(run, "CardReplaceSetup", e, "6009000000000003", DialogResult.OK, DialogResult.Yes).Last())
            ' Both periods moved to the new card, each with its cheese and peanut butter.
            Dim tran As cEBTIssuance = e.First.cEBTCardList.Single(Function(c) c.CardNr = 6009000000000003D).cEBTIssuanceList.Last()
            Assert.Equal(directShip.Concat(directShip), tran.cEBTIssuedFoodList.Where(Function(f) f.DirectShipIn).Select(Function(f) f.PCon_ID.Value.ToString().Substring(0, 8)))
        End Using
    End Sub

    <Fact>
    Public Sub CardReinstateMakesTheHotCardTheFamilysCardAgain()
        Using run As New JobRun()
            run.Fire("HotCard", run.Arguments("HotCard", "100001", "3"))
            Dim e = DirectCast(run.Arguments("CardReinstate", "100001"), EventArgs(Of cIncomeFamily, cFamilyClinic))

            Assert.Empty(run.Fire("CardReinstate", e))
            Assert.Equal(6009000000000001D, e.First.ActiveCardNr)
            Assert.Equal(6009000000000001D, e.First.CardNr)
            Assert.Null(e.First.HotCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card 6009000000000001: REIN transaction"))
        End Using
    End Sub

#End Region

#Region "Rules and error paths"

    ''' <summary>A card setup refuses a card it cannot set up with its message, and saves nothing.</summary>
    <Theory>
    <InlineData("100003", Nothing, "10104 ")>
    <InlineData("100003", "5999000000000003", "Card has invalid BIN Or Type")>
    <InlineData("100002", "6009000000000002", "10604 ")>
    <InlineData("100003", "6009000000000005", "10116 ")>
    <InlineData("100003", "6009000000000001", "10115 ")>
    Public Sub CardSetupRefusesACardItCannotSetUp(ByVal familyID As String, ByVal pan As String, ByVal message As String)
        Using run As New JobRun()
            InsertCard(run, pan)

            Assert.Contains(run.Fire("CardSetup", run.Arguments("CardSetup", familyID), DialogResult.OK), Function(text) text.StartsWith(message))
            Assert.Empty(run.Published("SaveFamilyRequest"))
        End Using
    End Sub

    ''' <summary>A stock card whose family ID reads back empty (Nothing) is still checked for its local agency.</summary>
    <Fact>
    Public Sub CardSetupRefusesACardOfAnotherAgencyWithoutAFamilyID()
        Using run As New JobRun()
            InsertCard(run, "6009000000000005")
            Data(run).GetEBTCardByCardNumber(6009000000000005D)
            Data(run).EBTCardDataSetEntity.cEBTCardList(0).IncF_ID = Nothing

            Assert.Contains(run.Fire("CardSetup", run.Arguments("CardSetup", "100003"), DialogResult.OK), Function(text) text.StartsWith("10116 "))
            Assert.Empty(run.Published("SaveFamilyRequest"))
        End Using
    End Sub

    <Fact>
    Public Sub CardReplaceSetupWithoutTheOldCardLeavesItsBenefitsToTransfer()
        Using run As New JobRun()
            InsertCard(run, "6009000000000003")
            Dim e = DirectCast(run.Arguments("CardReplaceSetup", "100001", "3"), EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer))

            Assert.EndsWith("Transfer any available benefits.", Fire(run, "CardReplaceSetup", e, Nothing, DialogResult.OK, DialogResult.No).Last())
            Assert.Empty(XElement.Load(run.DataFile("card.xml")).<Benefits>)
            Assert.Equal(6009000000000001D, e.First.HotCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card 6009000000000003: REPL transaction"))
            Assert.DoesNotContain(run.SavedRecords(), Function(line) line.Contains("TRAN issuance"))
        End Using
    End Sub

    ''' <summary>
    ''' A replacement refuses a card that is not the family's (Yes: the old card is in the
    ''' reader) and the old card given as the new one (No), and saves nothing.
    ''' </summary>
    <Theory>
    <InlineData("100001", "6009000000000002", DialogResult.Yes, "10111 ")>
    <InlineData("100001", Nothing, DialogResult.Yes, "10104 ")>
    <InlineData("100002", "5999000000000002", DialogResult.Yes, "Card is not an active card for this family")>
    <InlineData("100001", "6009000000000001", DialogResult.No, "10121 ")>
    Public Sub CardReplaceSetupRefusesAWrongCard(ByVal familyID As String, ByVal pan As String, ByVal oldCardAvailable As DialogResult, ByVal message As String)
        Using run As New JobRun()
            InsertCard(run, pan)

            Dim texts As List(Of String) = Fire(run, "CardReplaceSetup", run.Arguments("CardReplaceSetup", familyID, "3"), Nothing, DialogResult.OK, oldCardAvailable)
            Assert.Contains(texts, Function(text) text.StartsWith(message))
            Assert.Empty(run.Published("SaveFamilyRequest"))
        End Using
    End Sub

    ''' <summary>A family without the card a job needs is told so, and nothing is saved.</summary>
    <Theory>
    <InlineData("HotCard", "100003 3", "There is no active card for this income family")>
    <InlineData("CardReinstate", "100001", "There is no Hotcarded card for this income family to Reinstate")>
    <InlineData("CardReplaceSetup", "100003 3", "No card is issued, Please use Initial Setup")>
    Public Sub AJobWithoutTheCardItNeedsSaysSo(ByVal topic As String, ByVal arguments As String, ByVal message As String)
        Using run As New JobRun()
            Assert.Equal(message, run.Fire(topic, run.Arguments(topic, arguments.Split(" "c)), DialogResult.OK, DialogResult.Yes).Last())
            Assert.Empty(run.Published("SaveFamilyRequest"))
        End Using
    End Sub

#End Region

#Region "Helpers"

    Private Shared Function Data(ByVal run As JobRun) As ClinicServicesDataModuleService
        Return DirectCast(run.Host.RootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True), ClinicServicesDataModuleService)
    End Function

    ''' <summary>Puts a blank card with this PAN in the reader; Nothing leaves the reader empty.</summary>
    Private Shared Sub InsertCard(ByVal run As JobRun, ByVal pan As String)
        File.Delete(run.DataFile("card.xml"))
        If pan IsNot Nothing Then
            Dim card As XElement = <Card PAN=<%= pan %>/>
            card.Save(run.DataFile("card.xml"))
        End If
    End Sub

    ''' <summary>
    ''' Fires the topic as JobRun.Fire does, with a timer that swaps the card in the reader for a
    ''' blank card with newCardPAN, when given, while a replacement asks for the new card (its
    ''' "New Card" box).
    ''' </summary>
    Private Shared Function Fire(ByVal run As JobRun, ByVal topic As String, ByVal e As EventArgs, ByVal newCardPAN As String, ByVal ParamArray answers As DialogResult()) As List(Of String)
        Dim swapped As Boolean = newCardPAN Is Nothing
        Using helper As New Timer With {.Interval = 1}
            AddHandler helper.Tick,
                Sub()
                    If Not swapped AndAlso Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Text = "New Card") Then
                        InsertCard(run, newCardPAN)
                        swapped = True
                    End If
                End Sub
            helper.Start()
            Return run.Fire(topic, e, answers)
        End Using
    End Function

#End Region

End Class
