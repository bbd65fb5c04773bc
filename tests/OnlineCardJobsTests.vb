Imports System.IO
Imports EBTCardReader.Tests.PopupDriver
Imports Host
Imports Shell
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.EBTCardReader
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports Xunit

''' <summary>
''' The jobs CardChangePINOnline, CardUnlockOnline, ResendBenefits, GetMagStripePAN and
''' GetCardHoldersAndCards, in the emulator and against the EBT host (PROD). Family 100005's
''' card 6009000000000016 passes the Luhn check of the Select PAN dialog; family 100001's
''' 6009000000000001 does not.
''' </summary>
Public Class OnlineCardJobsTests

    Private Const OnlinePAN As String = "6009000000000016"

#Region " Jobs "

    <Theory>
    <InlineData("TEST", "XEROX", Nothing)>
    <InlineData("PROD", "XEROX", "EBT host XEROX: unlocked the PIN of card 6009000000000016")>
    <InlineData("PROD", "CDP", "EBT host CDP: unlocked the PIN of card 6009000000000016")>
    Public Sub CardUnlockOnlineUnlocksThePINAndSavesUNLK(ByVal mode As String, ByVal host As String, ByVal hostChange As String)
        ' In TEST mode no host change is expected, so the third InlineData passes Nothing and the
        ' expected array is empty; in PROD, exactly one line naming the delivery host is expected.
        Using run As New JobRun("System.RunOnlineEBTMode=" & mode, "EBT.EBTDeliveryHost=" & host)
            ' FireWithPAN answers the Select PAN dialog with the keyed PAN while the job runs, and
            ' returns the messages the job reported; one success message is expected.
            Assert.Equal({"10105 The card transaction completed successfully."}, FireWithPAN(run, "CardUnlockOnline", EventArgs.Empty, OnlinePAN))
            ' Single() makes the test fail if the unlock saved more or fewer than one EBT card
            ' record.
            Assert.Contains("Saved EBT card 6009000000000016: UNLK transaction", SavedRecords(run).Single())
            ' For example, PROD with CDP expects {"EBT host CDP: unlocked the PIN of card
            ' 6009000000000016"}, and TEST expects an empty array.
            Assert.Equal(If(hostChange Is Nothing, New String() {}, {hostChange}), run.HostChanges().ToArray())
        End Using
    End Sub

    <Theory>
    <InlineData("TEST", 0)>
    <InlineData("PROD", 1)>
    Public Sub CardChangePINOnlineTakesThePINFromThePadAndSavesCPIN(ByVal mode As String, ByVal pinChanges As Integer)
        ' The delivery host is fixed to CDP, so only the run mode decides whether a PIN change
        ' reaches the host.
        Using run As New JobRun("System.RunOnlineEBTMode=" & mode, "EBT.EBTDeliveryHost=CDP")
            Assert.Equal({"10105 The card transaction completed successfully."}, FireWithPAN(run, "CardChangePINOnline", EventArgs.Empty, OnlinePAN))
            Assert.Contains("Saved EBT card 6009000000000016: CPIN transaction", SavedRecords(run).Single())
            ' Counts only CDP's change line for this card: 0 in TEST and 1 in PROD.
            Assert.Equal(pinChanges, run.HostChanges().Where(Function(c) c = "EBT host CDP: changed the PIN of card 6009000000000016").Count())
        End Using
    End Sub

    <Theory>
    <InlineData("TEST", 1000)>
    <InlineData("PROD", 2)>
    Public Sub ResendBenefitsReturnsTheCountResent(ByVal mode As String, ByVal count As Long)
        Using run As New JobRun("System.RunOnlineEBTMode=" & mode)
            ' The shell-style arguments for family 100005 are cast to EventArgs(Of Guid, Long),
            ' whose Second is read after the fire, so the same object carries the resent count
            ' back.
            Dim e = DirectCast(New TopicArguments(run.Host.RootWorkItem).Build("ResendBenefits", {"100005"}), EventArgs(Of Guid, Long))
            run.Fire("ResendBenefits", e)
            Assert.Equal(count, e.Second)
            ' The count is a Long, hence CInt. PROD expects one host change per resent benefit
            ' (2), and TEST expects none although it reports 1000.
            Assert.Equal(CInt(If(mode = "PROD", count, 0)), run.HostChanges().Count)
        End Using
    End Sub

    <Fact>
    Public Sub GetMagStripePANPublishesTheKeyedPAN()
        Using run As New JobRun()
            FireWithPAN(run, "GetMagStripePAN", EventArgs.Empty, OnlinePAN)
            ' The PAN is published as a Decimal, so the 16-digit string is compared through CDec.
            Assert.Equal(CDec(OnlinePAN), DirectCast(run.Published("MagStripePANRead").Single(), EventArgs(Of Decimal)).Data)
        End Using
    End Sub

    ''' <summary>The host reports family 100001's active card lost two days ago; the card is made hot, and the family screen saves it.</summary>
    <Theory>
    <InlineData("TEST", "XEROX")>
    <InlineData("PROD", "XEROX")>
    <InlineData("PROD", "CDP")>
    Public Sub GetCardHoldersAndCardsMakesACardTheHostReportsLostHot(ByVal mode As String, ByVal host As String)
        Using run As New JobRun("System.RunOnlineEBTMode=" & mode, "EBT.EBTDeliveryHost=" & host)
            ' Only PROD seeds the host with a lost status (reason "2") dated two days back. TEST
            ' seeds nothing yet expects the same hot-card result.
            If mode = "PROD" Then
                run.Host.RootWorkItem.Services.Get(Of IEBTHostService)(True).UpdateCardHolder(Guid.Empty, "100001", "6009000000000001", "A002", "2", Date.Now.AddDays(-2), String.Empty, "P", Nothing, Nothing)
            End If
            ' FireForFamily returns the first income family of the open benefit family after the
            ' job has run.
            Dim incomeFamily As cIncomeFamily = FireForFamily(run, "GetCardHoldersAndCards", "100001")
            Assert.Equal(6009000000000001D, incomeFamily.HotCardNr)
            ' Making the card hot must also clear the active card number, not just set HotCardNr.
            Assert.Null(incomeFamily.ActiveCardNr)
            Assert.Equal("HOTC", incomeFamily.cEBTCardList.Single().MostRecentCardTransaction.EBTTransactionTypeCd)
            Assert.Contains("Saved EBT card 6009000000000001: HOTC transaction", SavedRecords(run).Single())
        End Using
    End Sub

#End Region

#Region " Rules and error paths "

    ''' <summary>
    ''' The dialog's checks: the Luhn check digit (a space left in the number fails it), and the
    ''' card of the family that is open.
    ''' </summary>
    <Theory>
    <InlineData(0L, "6009000000000001", 9033)>
    <InlineData(0L, "6009 00000000001", 9033)>
    <InlineData(100001L, OnlinePAN, 10137)>
    <InlineData(100005L, OnlinePAN, 0)>
    Public Sub SelectPANChecksTheNumberAndTheOpenFamily(ByVal openFamily As Long, ByVal pan As String, ByVal errorCode As Integer)
        Using run As New JobRun()
            ' A family of 0 means no family is opened first, so only the Luhn check can raise an
            ' error.
            If openFamily <> 0 Then run.Host.RootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).GetBenefitFamilyForCardActivities(openFamily)
            FireWithPAN(run, "GetMagStripePAN", EventArgs.Empty, pan)
            ' Last() requires at least one ShowMessages publish even on success, where the list
            ' shown is expected to be empty.
            Dim shown As ClientList(Of cErrorMessage) = DirectCast(run.Published("ShowMessages").Last(), EventArgs(Of ClientList(Of cErrorMessage))).Data
            Assert.Equal(If(errorCode = 0, New Integer() {}, {errorCode}), shown.Select(Function(m) m.PublicErrorCd).ToArray())
            ' The PAN is published only when no error was shown: once for family 100005, and never
            ' for the failing rows.
            Assert.Equal(If(errorCode = 0, 1, 0), run.Published("MagStripePANRead").Count)
        End Using
    End Sub

    <Fact>
    Public Sub SelectPANTakesThePANOfASwipedCard()
        Using run As New JobRun()
            ' Track 1 and track 2 are sent as a reader would. The expected result is the 16-digit
            ' PAN alone, without the name or expiry fields.
            FireWithPAN(run, "GetMagStripePAN", EventArgs.Empty, "%B" & OnlinePAN & "^DIAZ/ROSA^2812101?;" & OnlinePAN & "=2812101?")
            Assert.Equal(CDec(OnlinePAN), DirectCast(run.Published("MagStripePANRead").Single(), EventArgs(Of Decimal)).Data)
        End Using
    End Sub

    ''' <summary>Fifteen digits leave Search disabled; Close ends the job with no message and nothing saved.</summary>
    <Fact>
    Public Sub CardUnlockOnlineEndsQuietlyWhenTheDialogIsClosed()
        ' The popup step runs during the fire inside the modal loop, so it stores what it saw here
        ' to assert after the job returns.
        Dim searchEnabled As Boolean
        Using run As New JobRun(), popups As New PopupDriver(Work(Of SelectPANPopup)(
            Sub(popup)
                ' Fifteen digits are one short of the card number, so Search is expected to stay
                ' disabled.
                TypeKeys(Find(Of Control)(popup, "PANTextBox"), OnlinePAN.Substring(0, 15))
                searchEnabled = Find(Of Button)(popup, "btnSearch").Enabled
                ClickButton(popup, "btnClose")
            End Sub))
            ' An empty list from Fire means the job reported no message after Close.
            Assert.Empty(run.Fire("CardUnlockOnline", EventArgs.Empty))
            Assert.False(searchEnabled)
            Assert.Empty(run.Published("MagStripePANRead"))
            Assert.Empty(SavedRecords(run))
        End Using
    End Sub

    ''' <summary>A second unlock: Xerox reports the host's 1314 as an error, CDP takes 1314 as done.</summary>
    <Theory>
    <InlineData("XEROX", "EBT Host Error: 1314 - PIN already set", 1)>
    <InlineData("CDP", "10105 The card transaction completed successfully.", 2)>
    Public Sub CardUnlockOnlineOfAnUnlockedPIN(ByVal host As String, ByVal message As String, ByVal unlockRecords As Integer)
        Using run As New JobRun("System.RunOnlineEBTMode=PROD", "EBT.EBTDeliveryHost=" & host)
            FireWithPAN(run, "CardUnlockOnline", EventArgs.Empty, OnlinePAN)
            ' The first unlock above sets the PIN state. Xerox then saves nothing more (1 record),
            ' while CDP saves a second UNLK record (2).
            Assert.Equal({message}, FireWithPAN(run, "CardUnlockOnline", EventArgs.Empty, OnlinePAN))
            Assert.Equal(unlockRecords, SavedRecords(run).Count)
        End Using
    End Sub

    <Fact>
    Public Sub CardChangePINOnlineWithoutAPINPadShows10140()
        Using run As New JobRun("System.RunOnlineEBTMode=PROD", "EBT.EBTDeliveryHost=CDP")
            ' The run's pinpad.xml is rewritten before the job fires so that the job reads this
            ' configuration. The test expects 10140 with no record saved and nothing sent to the
            ' host.
            File.WriteAllText(run.DataFile("pinpad.xml"), "<PinPad Device="""" KeyedPIN=""1234"" Ksn=""FFFF9876543210E00001"" />")
            Assert.Equal({"10140 The PIN could not be changed. "}, FireWithPAN(run, "CardChangePINOnline", EventArgs.Empty, OnlinePAN))
            Assert.Empty(SavedRecords(run))
            Assert.Empty(run.HostChanges())
        End Using
    End Sub

    ''' <summary>A stock card of no family: the dialog says so once, and the PIN is not changed.</summary>
    <Fact>
    Public Sub CardChangePINOnlineOfACardOfNoFamilySaysSoOnce()
        Using run As New JobRun("System.RunOnlineEBTMode=PROD", "EBT.EBTDeliveryHost=CDP")
            ' Asserting a one-element array checks that the message appears exactly once, not once
            ' from the dialog and again from the job.
            Assert.Equal({"PAN 6009000000000032 is not assigned to an Economic Unit."}, FireWithPAN(run, "CardChangePINOnline", EventArgs.Empty, "6009000000000032"))
            Assert.Empty(run.HostChanges())
        End Using
    End Sub

    ''' <summary>The sample host reports family 100001's card active: it stays the active card.</summary>
    <Theory>
    <InlineData("XEROX")>
    <InlineData("CDP")>
    Public Sub GetCardHoldersAndCardsLeavesACardTheHostReportsActive(ByVal host As String)
        Using run As New JobRun("System.RunOnlineEBTMode=PROD", "EBT.EBTDeliveryHost=" & host)
            Dim incomeFamily As cIncomeFamily = FireForFamily(run, "GetCardHoldersAndCards", "100001")
            Assert.Equal(6009000000000001D, incomeFamily.ActiveCardNr)
            Assert.Null(incomeFamily.HotCardNr)
        End Using
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>Fires the topic while the Select PAN dialog is answered with the keys given.</summary>
    Private Shared Function FireWithPAN(ByVal run As JobRun, ByVal topic As String, ByVal e As EventArgs, ByVal keys As String) As List(Of String)
        ' Disposing the driver stops its timer only after Fire returns, and the dialog is answered
        ' while the job is still inside Fire.
        Using New PopupDriver(EnterPAN(keys))
            Return run.Fire(topic, e)
        End Using
    End Function

    ''' <summary>Fires a topic with the family's arguments as the shell builds them; returns its income family.</summary>
    Private Shared Function FireForFamily(ByVal run As JobRun, ByVal topic As String, ByVal familyID As String) As cIncomeFamily
        run.Fire(topic, New TopicArguments(run.Host.RootWorkItem).Build(topic, {familyID}))
        ' Reads the family the job loaded through the data module service, taking the first income
        ' family.
        Return run.Host.RootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).BenefitFamily.cIncomeFamilyList(0)
    End Function

    Private Shared Function SavedRecords(ByVal run As JobRun) As List(Of String)
        ' Keeps only EBT card save lines, so other saved records don't disturb Single() or the
        ' counts in the tests.
        Return run.SavedRecords().Where(Function(r) r.StartsWith("Saved EBT card")).ToList()
    End Function

#End Region

End Class
