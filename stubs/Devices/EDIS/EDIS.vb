' Stand-in for the card reader library (EDIS): a card reader with a smart card in it. The card is
' an XML card file that a tester writes (PAN, PIN and wrong PIN tries, card state, demographics,
' benefit periods with their foods); no card file means no card in the reader. The reader's
' settings are in a reader file: whether a reader is connected, the PIN the cardholder keys on
' it, the new PIN keyed when a PIN is changed, and whether the reader prints. Reads read the card
' file; writes, UpdateCardState, ChangePIN and VerifyPIN write it back.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports EDISDataDefinitions

Namespace EDIS

    ''' <summary>
    ''' A card reader holding the smart card of a card file. Every call reads the reader settings
    ''' and the card afresh, so a card may be swapped between calls. Calls returning text return
    ''' an empty string on success and the reader's message on failure; CardResult tells how the
    ''' last call went.
    ''' </summary>
    Public Class EDIS

        Private Const DateFormat As String = "yyyy-MM-dd"
        Private Const NoReader As String = "No card reader is connected"

        Private ReadOnly _cardFile As String
        Private ReadOnly _readerFile As String
        Private _reader As XElement
        Private _cardResult As New CardResult With {.LastSuccess = True, .LastErrorMessage = String.Empty}
        Private _readerTexts As New ConcurrentBag(Of CardReaderText)
        Private _catSubcats As New ConcurrentBag(Of CatSubcat)

        ''' <param name="cardFile">The card file: the card in the reader.</param>
        ''' <param name="readerFile">The reader settings file.</param>
        Public Sub New(ByVal cardFile As String, ByVal readerFile As String)
            _cardFile = cardFile
            _readerFile = readerFile
        End Sub

#Region "Reader"

        ''' <summary>How the last call went.</summary>
        Public ReadOnly Property CardResult As CardResult
            Get
                Return _cardResult
            End Get
        End Property

        ''' <summary>True when no reader answers: the reader file is missing or says Connected="false".</summary>
        Public Function IsTerminalDunsel() As Boolean
            Begin()
            If Not Connected() Then
                Fail(NoReader)
                Return True
            End If
            Return False
        End Function

        ''' <summary>Shows a text on the reader's display (printed to the console).</summary>
        Public Sub Display(ByVal text As String)
            Begin()
            If Connected() Then
                Console.WriteLine("Card reader display: " & text)
            Else
                Fail(NoReader)
            End If
        End Sub

        ''' <summary>True when the reader has a printer of its own (reader setting SupportsPrinting).</summary>
        Public ReadOnly Property SupportsPrinting As Boolean
            Get
                Return Connected() AndAlso IsTrue(_reader.@SupportsPrinting)
            End Get
        End Property

        ''' <summary>Gives the reader the texts it shows with its own prompts (kept; the stand-in shows only what Display gets).</summary>
        Public Sub SetCardReaderText(ByVal texts As ConcurrentBag(Of CardReaderText))
            _readerTexts = texts
        End Sub

        ''' <summary>Gives the reader the names of the food categories and subcategories it prints.</summary>
        Public Sub SetCatSubcat(ByVal data As ConcurrentBag(Of CatSubcat))
            _catSubcats = data
        End Sub

        ''' <summary>
        ''' Prints the card's benefit periods that have not ended on the reader's printer (to the
        ''' console), each food with its quantity, unit and names.
        ''' </summary>
        Public Function PrintBenefits() As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            If Not IsTrue(_reader.@SupportsPrinting) Then Return Fail("The card reader has no printer")
            Dim demographics As Demographics = DemographicsOf(card)
            Console.WriteLine("Card reader printout: card " & card.@PAN & ", family " & demographics.FamilyID & " " & demographics.HeadOfHouseholdFirstName & " " & demographics.HeadOfHouseholdLastName)
            For Each benefit As BenefitsData In BenefitsOf(card).Where(Function(b) Not String.IsNullOrWhiteSpace(b.EndDate) AndAlso CDate(b.EndDate) >= Date.Today)
                Console.WriteLine("  Benefits " & benefit.StartDate & " to " & benefit.EndDate)
                For i As Integer = 0 To benefit.ItemCode.Count - 1
                    If Not String.IsNullOrWhiteSpace(benefit.ItemCode(i)) Then
                        Console.WriteLine("    " & (Val(benefit.AvailableUnits(i)) / 100).ToString("0.00") & " " & FoodName(benefit.ItemCode(i)))
                    End If
                Next
            Next
            Return String.Empty
        End Function

#End Region

#Region "Card"

        ''' <summary>The card's PAN; empty when no card can be read.</summary>
        Public Function ReadPAN() As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return String.Empty
            If String.IsNullOrWhiteSpace(card.@PAN) Then
                Fail("The card holds no PAN")
                Return String.Empty
            End If
            Return card.@PAN.Trim()
        End Function

        ''' <summary>Checks that the card in the reader is a card of the system, one that holds a PAN.</summary>
        Public Function AuthenticateCard() As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            If String.IsNullOrWhiteSpace(card.@PAN) Then Return Fail("The card could not be authenticated: it holds no PAN")
            Return String.Empty
        End Function

        ''' <summary>The card's state record; a blank card reads as reason codes "0" and no dates.</summary>
        Public Function ReadCardState() As CardState
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return Nothing
            Dim state As XElement = If(card.<CardState>.FirstOrDefault(), <CardState/>)
            Return New CardState With {
                .AuthorizationDate = ReadDate(state.@AuthorizationDate),
                .StatusChangeReason = If(state.@StatusChangeReason, "0"),
                .StatusChangeDate = ReadDate(state.@StatusChangeDate),
                .RevocationReason = If(state.@RevocationReason, "0"),
                .HotListLockDate = ReadDate(state.@HotListLockDate)}
        End Function

        ''' <summary>
        ''' Writes the state record of an issued card: authorized today, its PIN unlocked and its
        ''' wrong PIN tries cleared. The status change and revocation reasons stay.
        ''' </summary>
        Public Function UpdateCardState() As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            Dim state As XElement = card.<CardState>.FirstOrDefault()
            If state Is Nothing Then
                state = <CardState StatusChangeReason="0" RevocationReason="0"/>
                card.Add(state)
            End If
            state.@AuthorizationDate = Date.Today.ToString(DateFormat)
            card.@PINTries = "0"
            card.@PINLocked = "false"
            Return SaveCard(card, "card state updated, PIN unlocked")
        End Function

        ''' <summary>The household on the card; a blank card reads as FamilyID 0 and empty slots.</summary>
        Public Function ReadDemographics() As Demographics
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return Nothing
            Return DemographicsOf(card)
        End Function

        ''' <summary>Writes the household to the card; empty participant slots are left off.</summary>
        Public Function WriteDemographics(ByVal demographics As Demographics) As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            Replace(card, <Demographics FamilyID=<%= demographics.FamilyID %>
                              ClinicID=<%= demographics.ClinicID %>
                              ClinicName=<%= demographics.ClinicName %>
                              HeadOfHouseholdFirstName=<%= demographics.HeadOfHouseholdFirstName %>
                              HeadOfHouseholdMiddleInitial=<%= demographics.HeadOfHouseholdMiddleInitial %>
                              HeadOfHouseholdLastName=<%= demographics.HeadOfHouseholdLastName %>>
                              <%= From p In demographics.Participants
                                  Where p IsNot Nothing AndAlso p.ParticipantID <> 0
                                  Select <Participant ParticipantID=<%= p.ParticipantID %>
                                             FirstName=<%= p.FirstName %>
                                             MiddleInitial=<%= p.MiddleInitial %>
                                             LastName=<%= p.LastName %>
                                             DateOfBirth=<%= p.DateOfBirth.ToString(DateFormat) %>
                                             CertificationDate=<%= p.CertificationDate.ToString(DateFormat) %>
                                             EndDate=<%= p.EndDate.ToString(DateFormat) %>/> %>
                          </Demographics>)
            Return SaveCard(card, "demographics of family " & demographics.FamilyID & " written")
        End Function

        ''' <summary>
        ''' The benefit periods on the card, in card order; FiscalYearMonth is the period's start.
        ''' Throws FoodStructureException when a food on the card does not fit the food structure.
        ''' </summary>
        Public Function ReadBenefits() As List(Of BenefitsData)
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return Nothing
            Return BenefitsOf(card)
        End Function

        ''' <summary>
        ''' Replaces the benefit periods on the card with the given ones. Throws
        ''' FoodStructureException, writing nothing, when a period does not fit the food structure.
        ''' </summary>
        Public Function WriteBenefits(ByVal benefits As List(Of BenefitsData)) As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            benefits.ForEach(AddressOf CheckFoodStructure)
            Replace(card, <Benefits>
                              <%= From b In benefits
                                  Select <Period StartDate=<%= b.StartDate %> EndDate=<%= b.EndDate %>
                                             IssueDate=<%= b.IssueDate %> IssueTime=<%= b.IssueTime %>
                                             IssuingSiteID=<%= b.IssuingSiteID %>>
                                             <%= From i In Enumerable.Range(0, b.ItemCode.Count)
                                                 Select <Food ItemCode=<%= CardItemCode(b.ItemCode(i)) %> Units=<%= b.AvailableUnits(i) %>/> %>
                                         </Period> %>
                          </Benefits>)
            Return SaveCard(card, benefits.Count & " benefit period(s) written")
        End Function

#End Region

#Region "PIN"

        ''' <summary>
        ''' Checks the PIN keyed on the reader (reader setting KeyedPIN) against the card's PIN. The
        ''' right PIN clears the card's wrong PIN tries; a wrong one counts a try, and the PIN locks
        ''' when attemptsAllowed tries are wrong. A locked PIN is refused.
        ''' </summary>
        Public Function VerifyPIN(ByVal attemptsAllowed As Integer) As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            If IsTrue(card.@PINLocked) Then Return Fail("The PIN is locked")
            If Not String.IsNullOrEmpty(card.@PIN) AndAlso _reader.@KeyedPIN = card.@PIN Then
                card.@PINTries = "0"
                Return SaveCard(card, "PIN verified")
            End If
            Dim tries As Integer = CInt(Val(card.@PINTries)) + 1
            Dim locked As Boolean = tries >= attemptsAllowed
            card.@PINTries = tries.ToString()
            card.@PINLocked = XmlConvert.ToString(locked)
            Dim message As String = If(locked, "Wrong PIN: the PIN is locked", "Wrong PIN, tries left: " & (attemptsAllowed - tries))
            Dim saveError As String = SaveCard(card, message)
            Return If(saveError.Length > 0, saveError, Fail(message))
        End Function

        ''' <summary>
        ''' Sets the card's PIN to the new PIN keyed on the reader (reader setting NewPIN) and clears
        ''' its wrong PIN tries; a blank NewPIN means none was keyed. attemptsAllowed is not needed
        ''' by the stand-in.
        ''' </summary>
        Public Function ChangePIN(ByVal attemptsAllowed As Integer) As String
            Dim card As XElement = LoadCard()
            If card Is Nothing Then Return _cardResult.LastErrorMessage
            If String.IsNullOrWhiteSpace(_reader.@NewPIN) Then Return Fail("No new PIN was keyed")
            card.@PIN = _reader.@NewPIN.Trim()
            card.@PINTries = "0"
            Return SaveCard(card, "PIN changed")
        End Function

#End Region

#Region "Card file"

        ''' <summary>Starts a call: the result is a success until the call fails.</summary>
        Private Sub Begin()
            _cardResult = New CardResult With {.LastSuccess = True, .LastErrorMessage = String.Empty}
        End Sub

        ''' <summary>Records a failure of the call and returns its message.</summary>
        Private Function Fail(ByVal message As String, Optional ByVal ex As Exception = Nothing) As String
            _cardResult = New CardResult With {.LastSuccess = False, .LastErrorMessage = message, .LastException = ex}
            Return message
        End Function

        ''' <summary>Reads the reader settings; True when they say a reader is connected.</summary>
        Private Function Connected() As Boolean
            _reader = If(File.Exists(_readerFile), XElement.Load(_readerFile), Nothing)
            Return _reader IsNot Nothing AndAlso IsTrue(_reader.@Connected)
        End Function

        ''' <summary>Starts a call and reads the card in the reader; Nothing, with the failure recorded, when there is none.</summary>
        Private Function LoadCard() As XElement
            Begin()
            If Not Connected() Then
                Fail(NoReader)
                Return Nothing
            End If
            If Not File.Exists(_cardFile) Then
                Fail("No card in the card reader")
                Return Nothing
            End If
            Try
                Return XDocument.Load(_cardFile).Root
            Catch ex As Exception
                Fail("The card could not be read", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>Writes the card back and prints what changed; returns the failure message, if any.</summary>
        Private Function SaveCard(ByVal card As XElement, ByVal change As String) As String
            Try
                card.Document.Save(_cardFile)
            Catch ex As Exception
                Return Fail("The card could not be written", ex)
            End Try
            Console.WriteLine("Smart card " & card.@PAN & ": " & change)
            Return String.Empty
        End Function

        ''' <summary>Puts the element in the card in place of the card's element of the same name.</summary>
        Private Shared Sub Replace(ByVal card As XElement, ByVal element As XElement)
            Dim existing As XElement = card.Element(element.Name)
            If existing Is Nothing Then
                card.Add(element)
            Else
                existing.ReplaceWith(element)
            End If
        End Sub

        Private Shared Function DemographicsOf(ByVal card As XElement) As Demographics
            Dim demographics As New Demographics
            Dim household As XElement = card.<Demographics>.FirstOrDefault()
            If household Is Nothing Then Return demographics
            demographics.FamilyID = CLng(Val(household.@FamilyID))
            demographics.ClinicID = household.@ClinicID
            demographics.ClinicName = household.@ClinicName
            demographics.HeadOfHouseholdFirstName = household.@HeadOfHouseholdFirstName
            demographics.HeadOfHouseholdMiddleInitial = household.@HeadOfHouseholdMiddleInitial
            demographics.HeadOfHouseholdLastName = household.@HeadOfHouseholdLastName
            Dim slot As Integer = 0
            For Each p As XElement In household.<Participant>.Take(demographics.Participants.Length)
                demographics.Participants(slot) = New Participant With {
                    .ParticipantID = CLng(Val(p.@ParticipantID)),
                    .FirstName = p.@FirstName,
                    .MiddleInitial = p.@MiddleInitial,
                    .LastName = p.@LastName,
                    .DateOfBirth = ReadDate(p.@DateOfBirth),
                    .CertificationDate = ReadDate(p.@CertificationDate),
                    .EndDate = ReadDate(p.@EndDate)}
                slot += 1
            Next
            Return demographics
        End Function

        Private Shared Function BenefitsOf(ByVal card As XElement) As List(Of BenefitsData)
            Dim benefits As New List(Of BenefitsData)
            For Each period As XElement In card.<Benefits>.<Period>
                Dim benefit As New BenefitsData With {
                    .StartDate = period.@StartDate,
                    .EndDate = period.@EndDate,
                    .FiscalYearMonth = period.@StartDate,
                    .IssueDate = period.@IssueDate,
                    .IssueTime = period.@IssueTime,
                    .IssuingSiteID = period.@IssuingSiteID}
                For Each food As XElement In period.<Food>
                    benefit.ItemCode.Add(CardItemCode(If(food.@ItemCode, String.Empty)))
                    benefit.AvailableUnits.Add(If(food.@Units, String.Empty))
                Next
                CheckFoodStructure(benefit)
                benefits.Add(benefit)
            Next
            Return benefits
        End Function

        ''' <summary>
        ''' Throws FoodStructureException when a period does not fit a card's food structure: as
        ''' many units as item codes, each code blank or a number of up to 5 digits.
        ''' </summary>
        Private Shared Sub CheckFoodStructure(ByVal benefit As BenefitsData)
            If benefit.ItemCode.Count <> benefit.AvailableUnits.Count Then
                Throw New FoodStructureException("The benefits from " & benefit.StartDate & " hold " & benefit.ItemCode.Count & " item codes but " & benefit.AvailableUnits.Count & " units")
            End If
            Dim badCode As String = benefit.ItemCode.FirstOrDefault(Function(code) Not String.IsNullOrWhiteSpace(code) AndAlso (code.Length > 5 OrElse Not code.All(AddressOf Char.IsDigit)))
            If badCode IsNot Nothing Then
                Throw New FoodStructureException("Item code " & badCode & " of the benefits from " & benefit.StartDate & " is not a number of up to 5 digits (2-digit category, 3-digit subcategory)")
            End If
        End Sub

        ''' <summary>An item code as the card holds it, a 5-digit number: 1 becomes 00001; blank stays blank.</summary>
        Private Shared Function CardItemCode(ByVal code As String) As String
            Return If(String.IsNullOrWhiteSpace(code), code, code.PadLeft(5, "0"c))
        End Function

        ''' <summary>"unit category subcategory" of an item code by the reader's food names, else the code.</summary>
        Private Function FoodName(ByVal itemCode As String) As String
            Dim food As CatSubcat = _catSubcats.FirstOrDefault(Function(c) Val(c.Cat) = Val(itemCode.Substring(0, 2)) AndAlso Val(c.SubCat) = Val(itemCode.Substring(2, 3)))
            If food Is Nothing Then Return itemCode
            Return food.UofM & " " & food.CatDesc & " " & food.SubCatDesc
        End Function

        Private Shared Function ReadDate(ByVal text As String) As Date
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Return Date.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsTrue(ByVal text As String) As Boolean
            Return String.Equals(text, "true", StringComparison.OrdinalIgnoreCase)
        End Function

#End Region

    End Class

End Namespace
