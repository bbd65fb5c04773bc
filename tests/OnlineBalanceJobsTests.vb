Imports System.Reflection
Imports EBTCardReader.Tests.PopupDriver
Imports EDISDataDefinitions
Imports Host
Imports Shell
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.EBTCardReader
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects
Imports TALMEBEX.SystemAdminProxyService
Imports Xunit

''' <summary>
''' The online balance and receipt jobs, on family 100006 and its
''' card 6009000000000008 (data folder): in the module's emulator and against the EBT host, Xerox
''' and CDP. The host holds December (milk 3) and January (milk 4); the card comes in by a swipe
''' through the PAN popup.
''' </summary>
Public Class OnlineBalanceJobsTests

    ''' <summary>
    ''' The card of family 100006 that every swipe in this file enters, except the check-digit test,
    ''' which swipes 6009000000000001 instead.
    ''' </summary>
    Private Const PAN As String = "6009000000000008"
    ''' <summary>
    ''' Expected balances in the format Periods builds: the period's start, then
    ''' "category-subcategory quantity" for each food, in the host's order.
    ''' AMonthCorrectedOnTheHostIsStillFoundByItsAdjustmentNumber derives its expected December by
    ''' replacing "2-15 3" in this text, so that substring must stay exact.
    ''' </summary>
    Private Const December As String = "2026-12-01: 2-15 3, 3-1 1, 5-2 2, 6-2 36, 19-1 8"
    Private Const January As String = "2027-01-01: 2-15 4, 3-1 1, 5-2 2, 6-2 36, 19-1 11"

#Region " The jobs "

    ''' <summary>The modes each job runs in: the module's emulator, and the EBT host as Xerox and as CDP.</summary>
    Public Shared ReadOnly Property Modes() As TheoryData(Of String, String)
        Get
            ' A new TheoryData is built on every read, so no two tests share one instance; each
            ' test using it runs three times: emulator with Xerox replies, then the EBT host as
            ' Xerox and as CDP.
            Return New TheoryData(Of String, String) From {{"TEST", "XEROX"}, {"PROD", "XEROX"}, {"PROD", "CDP"}}
        End Get
    End Property

    <Theory, MemberData(NameOf(Modes))>
    Public Sub BenefitInquiryShowsTheHostsBalancesOnTheBoard(ByVal mode As String, ByVal host As String)
        Using run As JobRun = Start(mode, host), popups As New PopupDriver(Swipe(PAN))
            ' An empty list is what every successful job here returns; the error tests compare the
            ' same list against host error texts.
            Assert.Empty(run.Fire("CardBenefitInquiryOnine", EventArgs.Empty))

            ' The board is loaded once, with True, before the balances are shown.
            Assert.Equal(True, CType(run.Published("LoadCardBenefitsBoard").Single(), EventArgs(Of Boolean)).Data)
            ' The balances reach the board newest first: January, then December.
            Assert.Equal({January, December}, Periods(CType(run.Published("ShowCardBenefits").Single(), EventArgs(Of cEBTCardBenefits, Boolean)).First))
        End Using
    End Sub

    <Theory, MemberData(NameOf(Modes))>
    Public Sub BalanceCorrectionDebitsTheOldBalanceCreditsTheEditedOneAndPrintsIt(ByVal mode As String, ByVal host As String)
        ' The popups are answered in this order: the swipe in the PAN popup, then SetMilk sets
        ' December's milk to 1 and clicks Overwrite.
        Using run As JobRun = Start(mode, host), popups As New PopupDriver(Swipe(PAN), SetMilk(1))
            Assert.Empty(run.Fire("CardBalanceCorrectionOnline", EventArgs.Empty))

            ' The adjustment number varies between runs, so it is matched as digits. The host is
            ' the raw mode value ("XEROX" or "CDP"), which the emulator run also writes.
            Assert.Matches("^Saved EBT card 6009000000000008: MAN adjustment \d+ of .*, 1 foods, sent to " & host & "$", run.SavedRecords().Last())
            If mode = "PROD" Then
                ' Worked example: the debit negates every December quantity (3, 1, 2, 36, 8), and
                ' the credit re-adds them with milk now 1. Each code is the two-digit category
                ' followed by the three-digit subcategory, so 2-15 appears as 02015.
                Assert.Equal({"EBT host " & host & ": debited household 100006, month 2026-12-01 to 2026-12-31: 02015 -3, 03001 -1, 05002 -2, 06002 -36, 19001 -8",
                              "EBT host " & host & ": credited household 100006, month 2026-12-01 to 2026-12-31: 02015 +1, 03001 +1, 05002 +2, 06002 +36, 19001 +8"}, run.HostChanges())
            Else
                ' The emulator logs the same two steps as action codes: "003" for the debit first,
                ' then "001" for the credit, the code TheCreditGoesToTheEditedPeriod checks on its
                ' credit.
                Assert.Equal({"003", "001"}, SentAdjustments(run).Select(Function(a) a.Element("BenefitActionCode").Value))
            End If
            ' The receipt printed after the correction shows the edited December milk.
            Assert.Contains(Food("2026-12-01", "LACT FREE MILK 1 gal"), Receipt(run))
        End Using
    End Sub

    <Theory, MemberData(NameOf(Modes))>
    Public Sub PrintBenefitsPrintsTheHostsBalancesAndTheCertificationEnds(ByVal mode As String, ByVal host As String)
        Using run As JobRun = Start(mode, host), popups As New PopupDriver(Swipe(PAN))
            Assert.Empty(run.Fire("CardPrintBenefitsOnline", EventArgs.Empty))

            Dim printed As List(Of String) = Receipt(run)
            ' Both host periods are printed, January's milk and December's fruit and vegetables
            ' alike.
            Assert.Contains(Food("2027-01-01", "LACT FREE MILK 4 gal"), printed)
            Assert.Contains(Food("2026-12-01", "FRUIT/VEG 8 dollars"), printed)
            ' The date is built through ToShortDateString, the same way Food builds its dates, so
            ' the test matches under any culture.
            Assert.Contains(printed, Function(line) line.StartsWith("Lucas Garcia. Certification ends " & Date.Parse("2027-03-31").ToShortDateString))
        End Using
    End Sub

    <Fact>
    Public Sub PrintJustIssuedBenefitsPrintsTheBenefitsItIsGiven()
        Using run As JobRun = Start("TEST", "XEROX")
            ' The benefits come from benefits-online.xml rather than the host, which is why
            ' February and March are printed instead of December and January.
            Assert.Empty(run.Fire("PrintJustIssuedBenefitsOnline", run.Arguments("PrintJustIssuedBenefitsOnline", PAN, "benefits-online.xml")))

            Dim printed As List(Of String) = Receipt(run)
            Assert.Contains(Food("2027-02-01", "PEANUT BUTTER 36 oz"), printed)
            Assert.Contains(Food("2027-03-01", "COLD CEREAL 2 box"), printed)
        End Using
    End Sub

    <Theory>
    <InlineData("TEST", "XEROX", True)>
    <InlineData("TEST", "XEROX", False)>
    <InlineData("PROD", "XEROX", False)>
    <InlineData("PROD", "CDP", True)>
    Public Sub ReadBenefitsPublishesTheCurrentPeriodOrAllOfThem(ByVal mode As String, ByVal host As String, ByVal currentOnly As Boolean)
        Using run As JobRun = Start(mode, host)
            ' currentOnly is passed as its text, "True" or "False".
            Assert.Empty(run.Fire("ReadBenefits", run.Arguments("ReadBenefits", "100006", PAN, currentOnly.ToString)))

            Assert.Equal(True, CType(run.Published("CardReaderTransactionSuccess").Single(), EventArgs(Of Boolean)).Data)
            If currentOnly Then
                ' With currentOnly, a single BenefitsData for December is published; it is wrapped
                ' in an array to use the list overload of Periods.
                Assert.Equal({December}, Periods({CType(run.Published("GetCardReadBenefits").Single(), EventArgs(Of BenefitsData)).Data}))
            Else
                ' Without currentOnly, every period is published, newest first.
                Assert.Equal({January, December}, Periods(CType(run.Published("GetCardReadBenefitList").Single(), EventArgs(Of List(Of BenefitsData))).Data))
            End If
        End Using
    End Sub

    <Theory, MemberData(NameOf(Modes))>
    Public Sub UpdateBenefitsSendsTheIssuedMonthsToTheHost(ByVal mode As String, ByVal host As String)
        Using run As JobRun = Start(mode, host)
            Assert.Empty(run.Fire("UpdateBenefits", run.Arguments("UpdateBenefits", "100006", PAN, "benefits-online.xml", "001")))

            ' A single result, "S", is published; the refused case in
            ' AHostRefusingTheCardIsShownAndReported expects "A" on this topic.
            Assert.Equal({"S"}, run.Published("OnlineCardTransactionResult").Select(Function(e) CType(e, EventArgs(Of String)).Data))
            If mode = "PROD" Then
                ' Worked example: one credit per month in the file, each ending on that month's
                ' last day (2027-02-28, 2027-03-31), listing only the foods that month carries.
                Assert.Equal({"EBT host " & host & ": credited household 100006, month 2027-02-01 to 2027-02-28: 02015 +4, 03001 +1, 06002 +36, 19001 +11",
                              "EBT host " & host & ": credited household 100006, month 2027-03-01 to 2027-03-31: 02015 +4, 05002 +2, 19001 +11"}, run.HostChanges())
            Else
                ' The emulator receives one AdjustBenefits message per month, in month order.
                Assert.Equal({"2027-02-01", "2027-03-01"}, SentAdjustments(run).Select(Function(a) a.Element("BenefitStartDate").Value))
            End If
        End Using
    End Sub

#End Region

#Region " Mistakes and host errors "

    <Theory>
    <InlineData("CardBenefitInquiryOnine", "ShowCardBenefits")>
    <InlineData("CardBalanceCorrectionOnline", "OnValidateBenefits")>
    <InlineData("CardPrintBenefitsOnline", "MagStripePANRead")>
    Public Sub APanFailingTheCheckDigitIsReportedAndNothingElseHappens(ByVal topic As String, ByVal nextStep As String)
        Using run As JobRun = Start("PROD", "XEROX"), popups As New PopupDriver(Swipe("6009000000000001"))
            ' Each inline row names the step its job would take next after a good swipe. That step
            ' must never be published, and nothing may be printed.
            Assert.Empty(run.Fire(topic, EventArgs.Empty))

            Dim shown As ClientList(Of cErrorMessage) = CType(run.Published("ShowMessages").Last(), EventArgs(Of ClientList(Of cErrorMessage))).Data
            ' Exactly one message is shown, with public code 9033.
            Assert.Equal(9033, shown.Single().PublicErrorCd)
            Assert.Empty(run.Published(nextStep))
            Assert.Empty(Receipt(run))
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheCorrectionSavesSendsAndPrintsNothing()
        ' The correction popup is cancelled right after the swipe, in place of SetMilk.
        Using run As JobRun = Start("PROD", "XEROX"), popups As New PopupDriver(Swipe(PAN), Click(Of CardBalanceCorrectionPopup)("btnCancel"))
            Assert.Empty(run.Fire("CardBalanceCorrectionOnline", EventArgs.Empty))

            Assert.Empty(run.SavedRecords())
            Assert.Empty(run.HostChanges())
            Assert.Empty(Receipt(run))
        End Using
    End Sub

    <Theory>
    <InlineData("ReadBenefits", "CardReaderTransactionSuccess", "False")>
    <InlineData("UpdateBenefits", "OnlineCardTransactionResult", "A")>
    Public Sub AHostRefusingTheCardIsShownAndReported(ByVal topic As String, ByVal resultTopic As String, ByVal result As String)
        Using run As JobRun = Start("PROD", "CDP")
            ' Each job gets its own argument list. In both, card 6009000000000006 is sent for
            ' household 100006, and the CDP host refuses it.
            Dim e As EventArgs = If(topic = "ReadBenefits", run.Arguments(topic, "100006", "6009000000000006", "True"),
                                    run.Arguments(topic, "100006", "6009000000000006", "benefits-online.xml", "001"))
            Assert.Equal({"EBT Host Error: 1401 - Card not found"}, run.Fire(topic, e))

            ' Declared as Object so that .Data is read late-bound, since the two result topics
            ' carry different payloads (Boolean and String); CStr turns False into "False" to
            ' match the inline data.
            Dim reported As Object = run.Published(resultTopic).Last()
            Assert.Equal(result, CStr(reported.Data))
            Assert.Empty(run.HostChanges())
        End Using
    End Sub

    <Fact>
    Public Sub ACorrectionWhoseDebitGetsNoAnswerPrintsNoReceiptAndShows10113()
        Using run As JobRun = Start("TEST", "XEROX"), popups As New PopupDriver(Swipe(PAN), SetMilk(1))
            ' Without its AdjustBenefits reply, the emulator gives the debit no answer, which the
            ' job reports as a timeout.
            IO.File.Delete("c:\MPSCWIC\XEROX\AdjustBenefits.xml")

            Dim boxes As List(Of String) = run.Fire("CardBalanceCorrectionOnline", EventArgs.Empty)

            ' The timeout box comes first, then 10113.
            Assert.Equal("EBT Host Error: Timeout", boxes(0))
            Assert.StartsWith("10113 ", boxes(1))
            Assert.Empty(Receipt(run))
            ' No saved record is marked as sent to a host.
            Assert.DoesNotContain(run.SavedRecords(), Function(line) line.Contains("sent to"))
        End Using
    End Sub

#End Region

#Region " Rules the jobs rest on "

    <Fact>
    Public Sub TheCreditGoesToTheEditedPeriodWhenTheHostAlsoHasAnOlderOne()
        Using run As JobRun = Start("TEST", "XEROX"), popups As New PopupDriver(Swipe(PAN), SetMilk(1))
            ' The host's reply starts with November, which has ended.
            Dim reply As XElement = XElement.Load("c:\MPSCWIC\XEROX\GetBenefitBalance.xml")
            ' The XElement copy constructor makes an independent copy of the first balance object,
            ' which becomes November once its dates are changed.
            Dim november As New XElement(reply...<BenefitBalanceObject>.First())
            november.<BenefitStartDate>.Single().Value = "2026-11-01"
            november.<BenefitEndDate>.Single().Value = "2026-11-30"
            ' AddFirst puts November ahead of December in the reply, so taking the reply's first
            ' period would credit November.
            reply.<GetBenefitBalanceResult>.Single().AddFirst(november)
            reply.Save("c:\MPSCWIC\XEROX\GetBenefitBalance.xml")

            Assert.Empty(run.Fire("CardBalanceCorrectionOnline", EventArgs.Empty))

            Dim credit As XElement = SentAdjustments(run).Last()
            Assert.Equal({"001", "2026-12-01"}, {credit.Element("BenefitActionCode").Value, credit.Element("BenefitStartDate").Value})
            Assert.EndsWith("sent to XEROX", run.SavedRecords().Last())
        End Using
    End Sub

    <Theory>
    <InlineData("XEROX")>
    <InlineData("CDP")>
    Public Sub AMonthCorrectedOnTheHostIsStillFoundByItsAdjustmentNumber(ByVal host As String)
        ' Five popups for three jobs: swipe and milk 1, swipe and milk 2, then a swipe for the
        ' inquiry.
        Using run As JobRun = Start("PROD", host), popups As New PopupDriver(Swipe(PAN), SetMilk(1), Swipe(PAN), SetMilk(2), Swipe(PAN))
            Assert.Empty(run.Fire("CardBalanceCorrectionOnline", EventArgs.Empty))
            ' The host now knows December by the adjustment's number.
            Assert.Empty(run.Fire("CardBalanceCorrectionOnline", EventArgs.Empty))
            Assert.Empty(run.Fire("CardBenefitInquiryOnine", EventArgs.Empty))

            ' Changes 0 and 1 are the first correction's debit and credit. Change 2 is the second
            ' correction's debit, so its milk is -1, the value the first correction left.
            Assert.StartsWith("EBT host " & host & ": debited household 100006, month 2026-12-01 to 2026-12-31: 02015 -1,", run.HostChanges()(2))
            ' After the second correction, the inquiry shows December's milk at 2 and January
            ' unchanged.
            Assert.Equal({January, December.Replace("2-15 3", "2-15 2")}, Periods(CType(run.Published("ShowCardBenefits").Single(), EventArgs(Of cEBTCardBenefits, Boolean)).First))
        End Using
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>A run of the shell with online EBT, in a mode (PROD or the emulator) against a host.</summary>
    Private Shared Function Start(ByVal mode As String, ByVal host As String) As JobRun
        Return New JobRun("System.RunOnlineEBTMode=" & mode, "EBT.EBTDeliveryHost=" & host, "EBT.EBTDeliveryMethod=Online")
    End Function

    ''' <summary>Each period as "yyyy-MM-dd: category-subcategory units, ...".</summary>
    Private Shared Function Periods(ByVal benefits As cEBTCardBenefits) As String()
        ' Quantities use "0.##", so 36 prints as 36 and not as 36.00, matching the expected
        ' strings.
        Return benefits.cEBTCardBenefitsBenefitList.Select(Function(b) b.StartDate.ToString("yyyy-MM-dd") & ": " &
            String.Join(", ", b.cEBTCardBenefitsFoodList.Select(Function(f) f.CategoryNr & "-" & f.SubCategoryNr & " " & f.Quantity.ToString("0.##")))).ToArray()
    End Function

    Private Shared Function Periods(ByVal benefits As IEnumerable(Of BenefitsData)) As String()
        ' Each ItemCode splits into a two-digit category and the remaining subcategory, and CInt
        ' drops the leading zeros: "02015" becomes 2-15. Units are paired with codes by index.
        Return benefits.Select(Function(b) b.StartDate & ": " &
            String.Join(", ", b.ItemCode.Select(Function(code, i) CInt(code.Substring(0, 2)) & "-" & CInt(code.Substring(2)) & " " & b.AvailableUnits(i)))).ToArray()
    End Function

    ''' <summary>A food line of the receipt: its period (from its start to the month's end), name, quantity and unit.</summary>
    Private Shared Function Food(ByVal start As String, ByVal line As String) As String
        Dim first As Date = Date.Parse(start)
        ' Worked example: "2026-12-01" gives 2026-12-01 to 2026-12-31, because one month is added
        ' and one day taken away.
        Return first.ToShortDateString & " - " & first.AddMonths(1).AddDays(-1).ToShortDateString & " " & line
    End Function

    ''' <summary>
    ''' The lines of the receipt the module printed last (its print grid: food lines, then the
    ''' certification and family messages); none when it has printed nothing.
    ''' </summary>
    Friend Shared Function Receipt(ByVal run As JobRun) As List(Of String)
        Dim controller As ModuleController = run.Host.RootWorkItem.WorkItems.Values.OfType(Of ControlledWorkItem(Of ModuleController))().Single().Controller
        ' The print grid is a private field, read by reflection; renaming _grdData on
        ' ModuleController breaks every receipt assertion.
        Dim grid As DataGridView = CType(GetType(ModuleController).GetField("_grdData", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(controller), DataGridView)
        Dim columns As String() = {"Month", "DisplayCategory", "DisplayQuantity", "UOM", "ParticipantMessage", "Message"}
        ' The grid's new row is skipped. Empty cells are dropped before the join, so food lines
        ' and message lines both come out without extra spaces.
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).
            Select(Function(r) String.Join(" ", columns.Select(Function(c) CStr(r.Cells(c).Value)).Where(Function(v) Not String.IsNullOrEmpty(v)))).ToList()
    End Function

    ''' <summary>The monthly benefits of each AdjustBenefits message the emulator was sent.</summary>
    Private Shared Function SentAdjustments(ByVal run As JobRun) As List(Of XElement)
        Dim logs As List(Of EBTMessageLog) = CType(run.Host.RootWorkItem.Services.Get(Of ISystemAdminProxyService)(True), SystemAdminProxyService).SavedMessageLogs
        ' Only logs of message type "2000" are kept, and Single requires each of them to carry
        ' exactly one month's benefits.
        Return logs.Where(Function(l) l.EBTMessageTypeCd = "2000").Select(Function(l) XElement.Parse(l.EBTMessageContentsXML).Descendants("MonthlyFoodBenefitObject").Single()).ToList()
    End Function

#End Region

#Region " Popups "

    ''' <summary>Sets the current period's milk (2-15) in the correction popup and clicks Overwrite.</summary>
    Private Shared Function SetMilk(ByVal units As Decimal) As Tuple(Of Type, Action(Of Control))
        ' Returns the step that the PopupDriver runs when a CardBalanceCorrectionPopup opens.
        Return Work(Of CardBalanceCorrectionPopup)(
            Sub(popup)
                Dim grid As DataGridView = Find(Of DataGridView)(popup, "grdCardBenefits")
                ' The milk row is found through its bound cEBTAdjustmentFood, and rows bound to
                ' anything else are skipped. Single fails the test if no milk row is found, or
                ' more than one.
                Dim milk As cEBTAdjustmentFood = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) TryCast(r.DataBoundItem, cEBTAdjustmentFood)).Single(Function(f) f IsNot Nothing AndAlso f.Category = 2 AndAlso f.SubCategory = 15)
                ' The quantity is set on the bound object, not on the grid cell, before Overwrite
                ' is clicked.
                milk.Quantity = units
                ClickButton(popup, "btnOverwrite")
            End Sub)
    End Function

#End Region

End Class
