Imports System.IO
Imports System.Xml.Linq
Imports EDISDataDefinitions
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports Xunit

''' <summary>
''' The smart-card jobs that read the card (CardBenefitInquiry, CardDiagnostics, CardPrintBenefits,
''' CardTerminalCheck, ReadBenefitsFromCard, GetCardStatus), run as the
''' shell runs them on a card file, and the rules they rest on.
''' </summary>
Public Class CardReadJobsTests

    Private Const SamplePAN As String = "6009000000000001"
    Private Shared ReadOnly Foods As String() = {"02015:200", "03001:100", "05002:100", "06002:3600", "19001:1100"}

#Region "Jobs"

    <Fact>
    Public Sub CardBenefitInquiryShowsTheBalancesNotEndedOnTheBoard()
        Using run As New JobRun()
            InsertCard(run, {Month(-1, "02015:300"), Month(0, Foods), Month(1, "02015:400", "19001:1100")})
            Assert.StartsWith("10105 ", run.Fire("CardBenefitInquiry", EventArgs.Empty).Last())

            Assert.Single(run.Published("LoadCardBenefitsBoard"))
            Dim board As cEBTCardBenefits = CType(run.Published("ShowCardBenefits").Single(), EventArgs(Of cEBTCardBenefits, Boolean)).First
            Assert.Equal("Ana M Lopez", board.EconomicUnit)
            ' Newest period first; last month's has ended.
            Assert.Equal({MonthStart(1), MonthStart(0)}, board.cEBTCardBenefitsBenefitList.Select(Function(b) b.StartDate))
            Assert.Equal(5, board.cEBTCardBenefitsBenefitList(1).cEBTCardBenefitsFoodList.Count)
            Dim milk As cEBTCardBenefitsFood = board.cEBTCardBenefitsBenefitList(0).cEBTCardBenefitsFoodList(0)
            Assert.Equal({"Milk", "Milk, lactose free", "4"}, {milk.CategoryName, milk.SubCategoryName, milk.Quantity.ToString("0.##")})
        End Using
    End Sub

    <Fact>
    Public Sub CardDiagnosticsReportsTheCardStateAndValidBenefits()
        Using run As New JobRun()
            InsertCard(run, {Month(0, Foods), Month(1, Foods)})
            Dim report As String = run.Fire("CardDiagnostics", EventArgs.Empty).Last()
            Assert.Contains("Hot List Lock Byte = 0 Not on the hot list", report)
            Assert.Contains("Status Change Reason = 0 Card issued", report)
            Assert.Contains("Benefit Data is Valid", report)
        End Using
    End Sub

    ''' <summary>
    ''' The receipt prints to the default printer (cups-pdf): 35 food rows, 3 certification lines
    ''' and 3 message lines are 41 rows, 40 on a page.
    ''' </summary>
    <Fact>
    Public Sub CardPrintBenefitsPrintsTheReceiptPageByPage()
        Using run As New JobRun()
            Dim family As String = "Lopez" & New Random().Next(100000, 999999)
            InsertCard(run, Enumerable.Range(0, 7).Select(Function(offset) Month(offset, Foods)).ToArray(),
                       Sub(card) card.<Demographics>.<Participant>.ToList().ForEach(Sub(p) p.@LastName = family))
            Dim printed As String() = Directory.GetFiles(ReceiptFolder)
            Assert.StartsWith("10105 ", run.Fire("CardPrintBenefits", EventArgs.Empty).Last())

            Dim pages As List(Of XElement) = ReceiptPages(printed, family)
            Dim text As List(Of String) = pages.Select(Function(page) String.Join(" ", page.Elements().Select(Function(word) word.Value))).ToList()
            Assert.Equal(2, pages.Count)
            Assert.Contains("Family Food Benefits", text(0))
            Assert.Contains("LACT FREE MILK 2 gal", text(0))
            Assert.Contains("PEANUT BUTTER 36 oz", text(0))
            Assert.Contains("Diego " & family & ". Certification ends ", text(0))
            Assert.Contains("Page 1 of 2", text(0))
            Assert.Contains("Call your clinic at once if your card is lost or stolen.", text(1))
            Assert.Contains("Page 2 of 2", text(1))
            ' The footer stands at the same place on every page.
            Assert.Single(pages.Select(Function(page) Math.Round(CDbl(page.Elements().First(Function(word) word.Value = "Page").@yMin))).Distinct())
        End Using
    End Sub

    <Theory>
    <InlineData("true", "10102 The card reader is connected and working.")>
    <InlineData("false", "The card reader is not responding. ")>
    Public Sub CardTerminalCheckReportsWhetherTheReaderAnswers(ByVal connected As String, ByVal expected As String)
        Using run As New JobRun()
            File.WriteAllText(run.DataFile("reader.xml"), $"<Reader Connected=""{connected}"" KeyedPIN=""1234"" NewPIN="""" SupportsPrinting=""false"" />")
            Assert.StartsWith(expected, run.Fire("CardTerminalCheck", EventArgs.Empty).Last())
        End Using
    End Sub

    ''' <summary>
    ''' A blank slot ahead of the foods is dropped with its units, so each food keeps its own
    ''' units: in session mode (the current period) and for every period.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ReadBenefitsFromCardPublishesTheBenefitsFoodByFood(ByVal currentOnly As Boolean)
        Using run As New JobRun()
            InsertCard(run, {Month(0, {":"}.Concat(Foods).ToArray()), Month(1, Foods)})
            Assert.Single(run.Fire("ReadBenefitsFromCard", New EventArgs(Of String, Boolean)(" " & SamplePAN & " ", currentOnly)))

            Dim periods As List(Of BenefitsData)
            If currentOnly Then
                periods = {CType(run.Published("GetCardReadBenefits").Single(), EventArgs(Of BenefitsData)).Data}.ToList()
            Else
                periods = CType(run.Published("GetCardReadBenefitList").Single(), EventArgs(Of List(Of BenefitsData))).Data
                Assert.Equal(2, periods.Count)
            End If
            Assert.Equal(MonthStart(0), CDate(periods(0).StartDate))
            Assert.Equal(Foods, periods(0).ItemCode.Select(Function(code, i) code & ":" & periods(0).AvailableUnits(i)))
            Assert.Equal(5, periods(0).AvailableUnits.Count)
            Assert.All(run.Published("CardReaderTransactionSuccess"), Sub(e) Assert.True(CType(e, EventArgs(Of Boolean)).Data))
        End Using
    End Sub

    <Fact>
    Public Sub GetCardStatusPublishesTheStatusChangeReason()
        Using run As New JobRun()
            InsertCard(run, {Month(0, Foods)}, Sub(card) card.<CardState>.Single().@StatusChangeReason = "5")
            Assert.Single(run.Fire("GetCardStatus", New EventArgs(Of String)(SamplePAN)))
            Assert.Equal(5, CType(run.Published("CardStatusNumber").Single(), EventArgs(Of Integer)).Data)
            Assert.True(CType(run.Published("CardReaderTransactionSuccess").Single(), EventArgs(Of Boolean)).Data)
        End Using
    End Sub

#End Region

#Region "Rules and error paths"

    ''' <summary>
    ''' A card the jobs may not read is refused with its message, and nothing read is published:
    ''' no card, a card of another system, another card than the one selected, the family's hot
    ''' card (family B's, reported lost), a deactivated card (status change reason 1), a card
    ''' without benefits (the inquiry clears the board).
    ''' </summary>
    <Theory>
    <InlineData("CardBenefitInquiry", "none", "10104 The card could not be read. No card in the card reader")>
    <InlineData("CardDiagnostics", "none", "10104 The card could not be read. No card in the card reader")>
    <InlineData("CardPrintBenefits", "5000000000000001", "Card has invalid BIN or Type, Valid BIN - 600900, Valid Type -  for the system ")>
    <InlineData("ReadBenefitsFromCard", "6009000000000004", "10111 ")>
    <InlineData("GetCardStatus", "6009000000000004", "10111 ")>
    <InlineData("GetCardStatus", "none", "10104 The card could not be read. No card in the card reader")>
    <InlineData("CardBenefitInquiry", "6009000000000002", "Card is deactivated. Benefit Inquiry is not allowed")>
    <InlineData("CardPrintBenefits", "6009000000000002", "Card is deactivated. Print Receipt is not allowed")>
    <InlineData("CardBenefitInquiry", "deactivated", "4844 ")>
    <InlineData("CardPrintBenefits", "deactivated", "4844 ")>
    <InlineData("ReadBenefitsFromCard", "deactivated", "4844 ")>
    <InlineData("CardBenefitInquiry", "empty", "10108 ")>
    <InlineData("CardPrintBenefits", "empty", "10108 ")>
    <InlineData("ReadBenefitsFromCard", "empty", "10108 ")>
    Public Sub ACardThatMayNotBeReadIsRefused(ByVal topic As String, ByVal card As String, ByVal expected As String)
        Using run As New JobRun()
            Select Case card
                Case "none"
                    File.Delete(run.DataFile("card.xml"))
                Case "deactivated"
                    InsertCard(run, {Month(0, Foods)}, Sub(c) c.<CardState>.Single().@StatusChangeReason = "1")
                Case "empty"
                    InsertCard(run, {})
                Case Else
                    InsertCard(run, {Month(0, Foods)}, Sub(c) c.@PAN = card)
            End Select
            Dim e As EventArgs = EventArgs.Empty
            If topic = "ReadBenefitsFromCard" Then e = New EventArgs(Of String, Boolean)(SamplePAN, False)
            If topic = "GetCardStatus" Then e = New EventArgs(Of String)(SamplePAN)

            Assert.StartsWith(expected, run.Fire(topic, e).Last())
            For Each result As String In {"ShowCardBenefits", "GetCardReadBenefits", "GetCardReadBenefitList", "CardStatusNumber"}
                Assert.Empty(run.Published(result))
            Next
            Assert.All(run.Published("CardReaderTransactionSuccess"), Sub(r) Assert.False(CType(r, EventArgs(Of Boolean)).Data))
            ' The card status request always reports its outcome.
            If topic = "GetCardStatus" Then Assert.Single(run.Published("CardReaderTransactionSuccess"))
            Assert.Equal(If(topic = "CardBenefitInquiry" AndAlso card = "empty", 1, 0), run.Published("ClearCardBenefits").Count)
        End Using
    End Sub

    <Fact>
    Public Sub CardDiagnosticsListsWhatIsWrongWithTheBenefits()
        Using run As New JobRun()
            ' Periods newest first, a blank slot ahead of a food, a hot list lock byte of 3.
            InsertCard(run, {Month(1, Foods), Month(0, ":", "02015:200")}, Sub(card) card.<CardState>.Single().@RevocationReason = "3")
            Dim report As String = run.Fire("CardDiagnostics", EventArgs.Empty).Last()
            Assert.Contains("Hot List Lock Byte = 3 Damaged", report)
            Assert.Contains("Invalid Benefit Data: ", report)
            Assert.Contains("Benefit period are not in oldest to most recent order", report)
            Assert.Contains("Food items are not contigious", report)
        End Using
    End Sub

#End Region

#Region "Card and receipt"

    ''' <summary>
    ''' Puts the sample card in the reader with these benefit periods; edit changes more of the
    ''' card (its root element).
    ''' </summary>
    Private Shared Sub InsertCard(ByVal run As JobRun, ByVal periods As XElement(), Optional ByVal edit As Action(Of XElement) = Nothing)
        Dim card As XDocument = XDocument.Load(run.DataFile("card.xml"))
        card.Root.<Benefits>.Single().ReplaceNodes(periods)
        If edit IsNot Nothing Then edit(card.Root)
        card.Save(run.DataFile("card.xml"))
    End Sub

    ''' <summary>The first day of the month offset months from this one.</summary>
    Private Shared Function MonthStart(ByVal offset As Integer) As Date
        Return New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(offset)
    End Function

    ''' <summary>A benefit period of a whole month; each food "itemCode:units" (":" an empty slot).</summary>
    Private Shared Function Month(ByVal offset As Integer, ByVal ParamArray foods As String()) As XElement
        Return <Period StartDate=<%= MonthStart(offset).ToString("yyyy-MM-dd") %> EndDate=<%= MonthStart(offset + 1).AddDays(-1).ToString("yyyy-MM-dd") %>
                   IssueDate="2026-11-02" IssueTime="1030" IssuingSiteID="01101">
                   <%= From food In foods Select <Food ItemCode=<%= food.Split(":"c)(0) %> Units=<%= food.Split(":"c)(1) %>/> %>
               </Period>
    End Function

    ''' <summary>Where cups-pdf writes the PDFs of the default printer (made here: cups-pdf makes it with its first PDF).</summary>
    Private Shared ReadOnly Property ReceiptFolder As String
        Get
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")).FullName
        End Get
    End Property

    ''' <summary>
    ''' The pages of the new receipt PDF holding the marker, once cups-pdf has written it: each
    ''' page's words in the order drawn, with their places, as pdftotext reads them.
    ''' </summary>
    Private Shared Function ReceiptPages(ByVal printedBefore As String(), ByVal marker As String) As List(Of XElement)
        For attempt As Integer = 1 To 60
            For Each pdf As String In Directory.GetFiles(ReceiptFolder).Except(printedBefore)
                Using pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", $"-bbox ""{pdf}"" -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    ' The font's "fi" ligatures read as two letters.
                    Dim html As String = pdftotext.StandardOutput.ReadToEnd().Normalize(System.Text.NormalizationForm.FormKC)
                    pdftotext.WaitForExit()
                    If html.Contains(marker) Then
                        Return XElement.Parse(html.Substring(html.IndexOf("<html"))).Descendants().Where(Function(e) e.Name.LocalName = "page").ToList()
                    End If
                End Using
            Next
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("No receipt for " & marker & " in " & ReceiptFolder)
    End Function

#End Region

End Class
