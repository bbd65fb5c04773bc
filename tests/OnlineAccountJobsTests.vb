Imports System.IO
Imports EBTCardReader.Tests.PopupDriver
Imports Host
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SystemAdminProxyService
Imports Xunit

''' <summary>
''' The online account jobs: card setup, hot card, card replacement and EBA update,
''' in the module's emulator ("TEST") and against the EBT host ("PROD").
''' </summary>
Public Class OnlineAccountJobsTests

    ''' <summary>The stock card of local agency 1 whose number passes the check digit test (cards.xml).</summary>
    Private Const StockPAN As String = "6009000000000032"
    Private Const ActivePAN As String = "6009000000000001"

#Region "Jobs"

    ''' <summary>The emulator (with the Xerox replies) and the EBT host as Xerox and as CDP.</summary>
    Public Shared ReadOnly Property Modes As New TheoryData(Of String, String) From {{"TEST", "XEROX"}, {"PROD", "XEROX"}, {"PROD", "CDP"}}

    <Theory>
    <MemberData(NameOf(Modes))>
    Public Sub CardSetupOnlineSetsUpTheSwipedCardForTheFamily(ByVal mode As String, ByVal host As String)
        Using run As New JobRun(Parameters(mode, host)), popups As New PopupDriver(Swipe(StockPAN))
            ' On CDP the cardholder then keys a PIN on the PIN pad.
            Dim texts As List(Of String) = run.Fire("CardSetupOnline", SetupArgs(run, 100003))

            Assert.Equal(If(host = "CDP", {"10105 The card transaction completed successfully."}, New String() {}), texts)
            Assert.Equal(CDec(StockPAN), Family(run, 100003).ActiveCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card " & StockPAN & ": SETP transaction") AndAlso line.EndsWith("sent to " & Tag(host)))
            Dim expected As String() = If(mode = "PROD", {"created EBT account for household 100003 (Nguyen, David)", "added card " & StockPAN & " of household 100003 for cardholder Nguyen, David"}, {"1000", "1300"})
            If host = "CDP" Then expected = expected.Concat({"changed the PIN of card " & StockPAN}).ToArray()
            Assert.Equal(expected, Sent(run))
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Modes))>
    Public Sub HotCardOnlineDeactivatesTheActiveCard(ByVal mode As String, ByVal host As String)
        Using run As New JobRun(Parameters(mode, host))
            Assert.Empty(run.Fire("HotCardOnline", HotCardArgs(Family(run, 100001))))

            Dim incomeFamily As cIncomeFamily = Family(run, 100001)
            Assert.Null(incomeFamily.ActiveCardNr)
            Assert.Equal(CDec(ActivePAN), incomeFamily.HotCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card " & ActivePAN & ": HOTC transaction") AndAlso line.EndsWith("reason STOL, sent to " & Tag(host)))
            Assert.Equal(If(mode = "PROD", {"deactivated card " & ActivePAN & " of household 100001, reason STOL"}, {"1400"}), Sent(run))
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Modes))>
    Public Sub CardReplaceSetupOnlineReplacesTheActiveCardByTheSwipedOne(ByVal mode As String, ByVal host As String)
        Using run As New JobRun(Parameters(mode, host)), popups As New PopupDriver(Swipe(StockPAN))
            Assert.Empty(run.Fire("CardReplaceSetupOnline", ReplaceArgs(run, 100001)))

            Dim incomeFamily As cIncomeFamily = Family(run, 100001)
            Assert.Equal(CDec(StockPAN), incomeFamily.ActiveCardNr)
            Assert.Equal(CDec(ActivePAN), incomeFamily.HotCardNr)
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card " & ActivePAN & ": HOTC transaction"))
            Assert.Contains(run.SavedRecords(), Function(line) line.StartsWith("Saved EBT card " & StockPAN & ": REPL transaction") AndAlso line.EndsWith("reason DAMG, sent to " & Tag(host)))
            If mode = "PROD" Then
                Assert.Contains("replaced card " & ActivePAN & " of household 100001 by card " & StockPAN & ", reason DAMG", Sent(run))
            Else
                ' The emulator's sample reply to the card query reports the card hot already.
                Assert.Equal({"3600", "1400"}, Sent(run))
            End If
        End Using
    End Sub

    ''' <summary>A foster child listed after the endorser is the CDP cardholder of the new card.</summary>
    <Fact>
    Public Sub CDPReplacementNamesAFosterChildListedAfterTheEndorserAsCardholder()
        Using run As New JobRun(Parameters("PROD", "CDP")), popups As New PopupDriver(Swipe(StockPAN))
            Dim e As EventArgs = ReplaceArgs(run, 100001)
            Service(Of IClinicServicesDataModuleService)(run).BenefitFamily.cFamilyMemberList.Single(Function(m) m.FirstName = "Diego").cParticipantList(0).IsFosterChild = True

            Assert.Empty(run.Fire("CardReplaceSetupOnline", e))
            Assert.Contains("added card " & StockPAN & " of household 100001 for cardholder Lopez, Diego", Sent(run))
        End Using
    End Sub

    ''' <summary>Only CDP keeps the household's demographics: UpdateEBA sends nothing to Xerox.</summary>
    <Theory>
    <InlineData("TEST", "CDP", "1100", "1400")>
    <InlineData("PROD", "CDP", "updated EBT account of household 100001 (Lopez, Ana)", "updated cardholder Lopez, Ana of card 6009000000000001")>
    <InlineData("PROD", "XEROX")>
    Public Sub UpdateEBASendsTheHouseholdAndItsCardholderToCDP(ByVal mode As String, ByVal host As String, ByVal ParamArray expected As String())
        Using run As New JobRun(Parameters(mode, host))
            Assert.Empty(run.Fire("UpdateEBA", UpdateEBAArgs(run, 100001)))
            Assert.Equal(expected, Sent(run))
        End Using
    End Sub

#End Region

#Region "Rules and error paths"

    ''' <summary>A setup the host refuses, or whose account step times out, is taken back.</summary>
    <Theory>
    <InlineData("AddCardAndCardholder", "<AddCardholderResponse><AddCardholderResult>1403</AddCardholderResult></AddCardholderResponse>", "EBT Host Error: 1403 - Card belongs to another household")>
    <InlineData("CreateEBA", Nothing, "EBT Host Error: Timeout")>
    Public Sub CardSetupOnlineRefusedByTheHostIsTakenBack(ByVal replyName As String, ByVal reply As String, ByVal message As String)
        Using run As New JobRun(Parameters("TEST", "XEROX")), popups As New PopupDriver(Swipe(StockPAN))
            Dim replyFile As String = "c:\MPSCWIC\XEROX\" & replyName & ".xml"
            If reply Is Nothing Then File.Delete(replyFile) Else File.WriteAllText(replyFile, reply)

            Assert.StartsWith(message, run.Fire("CardSetupOnline", SetupArgs(run, 100003)).Single())
            Assert.Null(Family(run, 100003).ActiveCardNr)
            Assert.Contains("Deleted EBT card " & StockPAN & ": SETP transaction of " & Date.Today.ToString("yyyy-MM-dd"), run.SavedRecords())
            Assert.Equal("Saved EBT card " & StockPAN & ": income family none", run.SavedRecords().Last(Function(line) line.StartsWith("Saved EBT card " & StockPAN & ": income")))
        End Using
    End Sub

    ''' <summary>A card given to a family can neither replace itself nor be set up for another family.</summary>
    <Fact>
    Public Sub ACardOfAFamilyIsRefusedForAReplacementOrAnotherSetup()
        Using run As New JobRun(Parameters("TEST", "XEROX")), popups As New PopupDriver(Swipe(StockPAN), Swipe(StockPAN), Swipe(StockPAN))
            run.Fire("CardSetupOnline", SetupArgs(run, 100003))
            Dim savedCount As Integer = run.SavedRecords().Count

            Assert.Equal({"10121 Card " & StockPAN & " was issued before and cannot be set up again."}, run.Fire("CardReplaceSetupOnline", ReplaceArgs(run, 100003)))
            Assert.Equal({"10115 This card belongs to another family.", "10106 The card could not be updated. "}, run.Fire("CardSetupOnline", SetupArgs(run, 100001)))
            Assert.Equal(savedCount, run.SavedRecords().Count)
        End Using
    End Sub

    ''' <summary>On Xerox a card already made hot for good is not sent again: the host only gets the new card.</summary>
    <Fact>
    Public Sub XeroxReplacementOfAPermanentHotCardSendsOnlyTheNewCard()
        Using run As New JobRun(Parameters("PROD", "XEROX")), popups As New PopupDriver(Swipe(StockPAN))
            run.Fire("HotCardOnline", HotCardArgs(Family(run, 100001)))
            Family(run, 100001).PermanantHotCard = True

            Assert.Empty(run.Fire("CardReplaceSetupOnline", ReplaceArgs(run, 100001)))
            Assert.Equal({"deactivated card " & ActivePAN & " of household 100001, reason STOL", "added card " & StockPAN & " of household 100001 for cardholder Lopez, Ana"}, Sent(run))
            Assert.Equal(CDec(StockPAN), Family(run, 100001).ActiveCardNr)
        End Using
    End Sub

    ''' <summary>A household the host has no account for: the host's error is shown and nothing is kept.</summary>
    <Theory>
    <InlineData("HotCardOnline", "XEROX")>
    <InlineData("UpdateEBA", "CDP")>
    Public Sub AHouseholdUnknownToTheHostShowsTheHostError(ByVal topic As String, ByVal host As String)
        Using run As New JobRun(Parameters("PROD", host))
            Dim e As EventArgs = If(topic = "UpdateEBA", UpdateEBAArgs(run, 100004), HotCardArgs(Family(run, 100004)))

            Assert.Equal({"EBT Host Error: 1004 - Household account not found"}, run.Fire(topic, e))
            Assert.Equal(CDec("6009000000000006"), Family(run, 100004).ActiveCardNr)
            Assert.Empty(run.SavedRecords())
        End Using
    End Sub

#End Region

#Region "Helpers"

    Private Shared Function Parameters(ByVal mode As String, ByVal host As String) As String()
        Return {"System.RunOnlineEBTMode=" & mode, "EBT.EBTDeliveryHost=" & host, "EBT.EBTDeliveryMethod=Online"}
    End Function

    Private Shared Function Service(Of T)(ByVal run As JobRun) As T
        Return run.Host.RootWorkItem.Services.Get(Of T)(True)
    End Function

    ''' <summary>Loads the benefit family, as the family screen does, and returns its income family.</summary>
    Private Shared Function Family(ByVal run As JobRun, ByVal familyID As Long) As cIncomeFamily
        Dim data As IClinicServicesDataModuleService = Service(Of IClinicServicesDataModuleService)(run)
        data.GetBenefitFamilyForCardActivities(familyID)
        Return data.BenefitFamily.cIncomeFamilyList(0)
    End Function

    Private Shared Function SetupArgs(ByVal run As JobRun, ByVal familyID As Long) As EventArgs
        Dim incomeFamily As cIncomeFamily = Family(run, familyID)
        Return New EventArgs(Of cIncomeFamily, cFamilyClinic)(incomeFamily, Service(Of IClinicServicesDataModuleService)(run).BenefitFamily.CurrentFamilyClinic)
    End Function

    ''' <summary>A hot card for a stolen card, effective now.</summary>
    Private Shared Function HotCardArgs(ByVal incomeFamily As cIncomeFamily) As EventArgs
        Return New EventArgs(Of Boolean, String, DateTimeOffset, cIncomeFamily)(False, "STOL", DateTimeOffset.Now, incomeFamily)
    End Function

    Private Shared Function ReplaceArgs(ByVal run As JobRun, ByVal familyID As Long) As EventArgs
        Dim incomeFamily As cIncomeFamily = Family(run, familyID)
        Return New EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, String)(incomeFamily, Service(Of IClinicServicesDataModuleService)(run).BenefitFamily.CurrentFamilyClinic, 0, "DAMG")
    End Function

    Private Shared Function UpdateEBAArgs(ByVal run As JobRun, ByVal familyID As Long) As EventArgs
        Dim incomeFamilyID As Guid = Family(run, familyID).ID
        Return New EventArgs(Of cBenefitFamily, Guid)(Service(Of IClinicServicesDataModuleService)(run).BenefitFamily, incomeFamilyID)
    End Function

    ''' <summary>The host name a record sent to it is tagged with.</summary>
    Private Shared Function Tag(ByVal host As String) As String
        Return If(host = "XEROX", "Xerox", "CDP")
    End Function

    ''' <summary>
    ''' What reached the host: the changes the EBT host applied, without their "EBT host X: "
    ''' prefix, or in the emulator the types of the messages logged (sign-on left out).
    ''' </summary>
    Private Shared Function Sent(ByVal run As JobRun) As String()
        Dim changes As List(Of String) = DirectCast(Service(Of IEBTHostService)(run), EBTHostService).Changes
        Dim logs As List(Of TALMEBEX.Services.SystemAdministration.BusinessObjects.EBTMessageLog) = DirectCast(Service(Of ISystemAdminProxyService)(run), Host.SystemAdminProxyService).SavedMessageLogs
        Return changes.Select(Function(line) line.Substring(line.IndexOf(": ") + 2)).Concat(logs.Select(Function(log) log.EBTMessageTypeCd).Where(Function(type) type <> "0000")).ToArray()
    End Function

#End Region

End Class
