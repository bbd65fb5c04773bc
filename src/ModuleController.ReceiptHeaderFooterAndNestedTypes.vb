Imports TALMEBEX.Infrastructure.Interface
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Xml.Linq
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports EDISDataDefinitions

Imports TALMEBEX.SystemAdmin.Interface.WebReference1
Imports TALMEBEX.EBTCardReader.Interface

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable


    ''' <summary>
    ''' Draws the page footer: the "Page n of total" text centred in a fixed box, then the optional
    ''' footer image. The total comes from _totalNoOfPages, so that field must hold the final page
    ''' count before the first page prints, or every page shows the wrong total. The font, brush and
    ''' format are created and disposed within each call, so nothing carries over between pages.
    ''' </summary>
    Private Sub DrawFooter(ByVal e As PrintPageEventArgs, ByVal iCurrentPage As Integer)
        ' leadingMargin is used only as the height of the text box, making it 20 units tall.
        Dim leadingMargin As Short = 20

        Dim footerStart As Short = e.MarginBounds.Top + 100
        Dim HeaderFont As Font
        Dim mybrush As SolidBrush
        HeaderFont = New Font("Arial", 7, FontStyle.Bold)
        mybrush = New SolidBrush(Color.Black)
        Dim rec As RectangleF
        ' The footer uses fixed page coordinates and ignores MarginBounds. In printer units of
        ' a hundredth of an inch, y = 1050 puts the text about 10.5 inches down the page.
        rec = New RectangleF(600, 1050, 200, leadingMargin)


        Dim format As StringFormat
        Dim pageText As String
        ' For page 2 of a 5-page run, the text reads "Page 2 of 5".
        pageText = String.Format("Page {0} of {1}", iCurrentPage.ToString(), _totalNoOfPages.ToString())
        format = New StringFormat()
        ' The text is centred inside the 200-wide box that starts at x = 600, so its centre falls
        ' on x = 700.
        format.Alignment = StringAlignment.Center

        e.Graphics.DrawString(pageText, HeaderFont, mybrush, rec, format)
        If FooterImage IsNot Nothing Then
            ' The image is drawn at its own Width and Height, so a taller image can run into
            ' the page-count text at y = 1050.
            e.Graphics.DrawImage(FooterImage, 320, 1000, FooterImage.Width, FooterImage.Height)
        End If
        ' These objects belong to this call alone, so disposing them here cannot affect drawing on
        ' later pages.
        HeaderFont.Dispose()
        mybrush.Dispose()
        format.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the fixed title and the date d, each centred in the same 200-wide box, then the
    ''' optional header image at the top left. Like DrawFooter, it works in fixed page coordinates
    ''' and disposes its own drawing objects.
    ''' </summary>
    Private Sub DrawHeader(ByVal e As PrintPageEventArgs, ByVal d As DateTime)
        Dim leadingMargin As Short = 20

        Dim HeaderFont As Font
        Dim mybrush As SolidBrush
        Dim rec As RectangleF

        ' The header text is 10 point, larger than the 7-point footer text.
        HeaderFont = New Font("Arial", 10, FontStyle.Bold)
        mybrush = New SolidBrush(Color.Black)
        Dim format As StringFormat
        format = New StringFormat()
        format.Alignment = StringAlignment.Center
        ' The 200-wide box starting at x = 320 centres the title around x = 420. The date
        ' below it uses the same box so the two lines line up.
        rec = New RectangleF(320, 40, 200, leadingMargin)
        e.Graphics.DrawString("Family Food Benefits", HeaderFont, mybrush, rec, format)

        ' y = 75 starts 35 units below the title's box at y = 40. With a box 20 units high, that
        ' leaves 15 units between the two lines.
        rec = New RectangleF(320, 75, 200, leadingMargin)
        ' ToShortDateString follows the current culture, so the printed date pattern changes with
        ' the machine's regional settings.
        e.Graphics.DrawString(d.ToShortDateString(), HeaderFont, mybrush, rec, format)

        If (HeaderImage IsNot Nothing) Then
            ' Starting at x = 40, an image wider than 280 units reaches x = 320, where the title
            ' box begins.
            e.Graphics.DrawImage(HeaderImage, 40, 20, HeaderImage.Width, HeaderImage.Height)
        End If
        HeaderFont.Dispose()
        mybrush.Dispose()
        format.Dispose()
    End Sub

    ''' <summary>
    ''' This handler runs before every page, so each page is forced to portrait with these
    ''' margins. The Margins values are in hundredths of an inch; for example, Bottom = 40 is
    ''' 0.4 inch.
    ''' </summary>
    Private Sub _printDocument_QueryPageSettings(sender As Object, e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles _printDocument.QueryPageSettings
        ' The header and footer use fixed coordinates, so these margins change MarginBounds but
        ' not where those two are drawn.
        e.PageSettings.Margins.Top = 0
        e.PageSettings.Margins.Bottom = 40
        e.PageSettings.Margins.Right = 5
        e.PageSettings.Margins.Left = 5
        e.PageSettings.Landscape = False

    End Sub

    ''' <summary>
    ''' Holds what SearchForPAN finds for one card: the card and income family, household and
    ''' head-of-household details, agency and clinic, and the active participants. Callers tell the
    ''' outcomes apart through familyID, which stays 0 unless set and is -1 when the card has no
    ''' Economic Unit.
    ''' </summary>
    Public Class SelectPANData
        ''' <summary>
        ''' These nullable values stay Nothing until a matching card fills them, so Nothing here
        ''' means that step was not reached.
        ''' </summary>
        Public Property eWICCardNr As Decimal?
        Public Property householdID As Long?
        Public Property incFID As Guid?
        Public Property Agency As Integer?
        Public Property Clinic As Integer?
        Public Property hohFirstName As String
        Public Property hohLastName As String
        Public Property hohMiddleName As String
        ''' <summary>
        ''' familyID is an Integer, not nullable, so an unset record reads 0 rather than Nothing.
        ''' </summary>
        Public Property familyID As Integer
        Private _cEBTCard As cEBTCard
        ''' <summary>
        ''' The property is backed by a plain field with no extra logic. SearchForPAN sets it only
        ''' when a card number matches.
        ''' </summary>
        Public Property EBTCard As cEBTCard
            Get
                Return _cEBTCard
            End Get
            Set(value As cEBTCard)
                _cEBTCard = value
            End Set
        End Property

        Public Property hohSuffix As String

        Public Property gender As String

        ''' <summary>
        ''' A new instance starts as active until a caller sets this property to False.
        ''' </summary>
        Private _isIncFamActive As Boolean = True
        Public Property IsIncFamActive() As Boolean
            Get
                Return Me._isIncFamActive
            End Get
            Set(value As Boolean)
                Me._isIncFamActive = value
            End Set
        End Property
        Public Property incomeFamily As cIncomeFamily

        Private _benefitFamilyDatasetEntity As cBenefitFamilyDatasetEntity
        ''' <summary>
        ''' SearchForPAN gives each record a new dataset entity holding only the one family it
        ''' found, kept apart from the shared dataset that it may clear.
        ''' </summary>
        Public Property BenefitFamilyDatasetEntity As cBenefitFamilyDatasetEntity
            Get
                Return _benefitFamilyDatasetEntity
            End Get
            Set(value As cBenefitFamilyDatasetEntity)
                _benefitFamilyDatasetEntity = value

            End Set
        End Property
        ''' <summary>
        ''' for cases where families exist, but no benefits do
        ''' </summary>
        Public particpants As New List(Of SelectPANDataParticipant)
        ''' <summary>
        ''' The object is read-only once built, because the constructor fixes all three values.
        ''' </summary>
        Public Class SelectPANDataParticipant


            ''' <summary>
            ''' The parameters are typed Object and are converted when assigned. A value that
            ''' cannot convert to String or DateTimeOffset throws InvalidCastException at
            ''' runtime.
            ''' </summary>
            Public Sub New(ByVal firstName As Object, lastName As Object, CED As Object)
                _firstName = firstName
                _lastName = lastName
                _CED = CED
            End Sub
            Private _firstName As String
            Public ReadOnly Property FirstName() As String
                Get
                    Return Me._firstName
                End Get
            End Property
            Private _lastName As String
            Public ReadOnly Property LastName() As String
                Get
                    Return Me._lastName
                End Get
            End Property
            ''' <summary>
            ''' SearchForPAN passes the default DateTimeOffset here when it finds neither a pending
            ''' termination nor a latest certification.
            ''' </summary>
            Private _CED As DateTimeOffset
            Public ReadOnly Property CED() As DateTimeOffset
                Get
                    Return Me._CED
                End Get
            End Property
        End Class
    End Class
    ''' <summary>
    ''' Holds message header fields, which XmlValue turns into one XML element with a child element
    ''' per field.
    ''' </summary>
    Public Class SecurityAuthorizationObject
        Public eWICSystemID As Int16
        Public MessageType As String
        Public MessageVersion As String
        Public WICStateAgencyID As String
        Public WICMISSystemID As Int16
        Public WorkstationID As String
        Public Username As String
        Public MessageDateAndTime As DateTime
        Public SecurityToken As String

        Public ReadOnly Property XmlValue As XElement
            Get
                ' Two elements ignore their fields: MessageVersion is always "1.0" and
                ' WorkstationID is always Environment.MachineName. A String field left Nothing
                ' yields an empty element. MessageDateAndTime is written to the second with no
                ' time zone, so 14:05:09.750 becomes T14:05:09.
                Return New XElement("SecurityAuthorizationObject",
                                    New XElement("eWICSystemID", Me.eWICSystemID),
                                    New XElement("MessageType", Me.MessageType),
                                    New XElement("MessageVersion", "1.0"),
                                    New XElement("WICStateAgencyID", Me.WICStateAgencyID),
                                    New XElement("WICMISSystemID", Me.WICMISSystemID),
                                    New XElement("WorkstationID", Environment.MachineName),
                                    New XElement("Username", Me.Username),
                                    New XElement("MessageDateAndTime", Me.MessageDateAndTime.ToString("yyyy-MM-ddTHH:mm:ss")),
                                    New XElement("SecurityToken", Me.SecurityToken))
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Serialises a cardholder's name, email and birth date. DateOfBirth keeps only the date part,
    ''' and an unset value writes "0001-01-01".
    ''' </summary>
    Public Class CardholderPersonObject
        Public FirstName As String
        Public LastName As String
        Public MiddleInitial As String
        Public EmailAddress As String
        Public DateOfBirth As DateTime

        Public ReadOnly Property XmlVal As XElement
            Get
                Return New XElement("CardholderPersonObject",
                    New XElement("FirstName", Me.FirstName),
                    New XElement("LastName", Me.LastName),
                    New XElement("MiddleInitial", Me.MiddleInitial),
                    New XElement("EmailAddress", Me.EmailAddress),
                    New XElement("DateOfBirth", Me.DateOfBirth.ToString("yyyy-MM-dd")))
            End Get
        End Property
    End Class
    ''' <summary>
    ''' The status element is named "HouseholdStatus", not after its field. Both nested objects must
    ''' be set before XmlVal is read, because their XmlVal is called directly and a Nothing one
    ''' throws NullReferenceException.
    ''' </summary>
    Public Class HouseholdObject
        Public HouseholdID As String
        Public HouseholdStatusCode As String
        Public HouseholdTypeCode As String
        Public HeadOfHouseholdPersonObject As HeadOfHouseholdPersonObject
        Public HouseholdMailingAddressObject As HouseholdMailingAddressObject
        Public ReadOnly Property XmlVal As XElement
            Get
                Return New XElement("HouseholdObject",
                                          New XElement("HouseholdID", Me.HouseholdID),
                                          New XElement("HouseholdStatus", Me.HouseholdStatusCode),
                                          New XElement("HouseholdTypeCode", Me.HouseholdTypeCode),
                                          HeadOfHouseholdPersonObject.XmlVal,
                                          HouseholdMailingAddressObject.XmlVal)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' This has the same fields and formats as CardholderPersonObject, under a different root
    ''' element name.
    ''' </summary>
    Public Class HeadOfHouseholdPersonObject
        Public FirstName As String
        Public LastName As String
        Public MiddleInitial As String
        Public EmailAddress As String
        Public DateOfBirth As DateTime
        Public ReadOnly Property XmlVal As XElement
            Get
                Return New XElement("HeadOfHouseholdPersonObject",
                    New XElement("FirstName", FirstName),
                    New XElement("LastName", LastName),
                    New XElement("MiddleInitial", MiddleInitial),
                    New XElement("EmailAddress", EmailAddress),
                    New XElement("DateOfBirth", DateOfBirth.ToString("yyyy-MM-dd")))
            End Get
        End Property
    End Class
    ''' <summary>
    ''' All five address elements are always written, so an unused AddressLine2 still appears as an
    ''' empty element.
    ''' </summary>
    Public Class HouseholdMailingAddressObject
        Public AddressLine1 As String
        Public AddressLine2 As String
        Public City As String
        Public StateAbbreviation As String
        Public ZIPCode As String
        Public ReadOnly Property XmlVal As XElement
            Get
                Return New XElement("HouseholdMailingAddressObject",
                                          New XElement("AddressLine1", Me.AddressLine1),
                                          New XElement("AddressLine2", Me.AddressLine2),
                                          New XElement("City", Me.City),
                                          New XElement("StateAbbreviation", Me.StateAbbreviation),
                                          New XElement("ZIPCode", Me.ZIPCode))
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Serialises one household's benefit for a period, together with its food items. The items
    ''' come either from the FoodBenefitObject array or from the foodObject list, never from both.
    ''' </summary>
    Public Class MonthlyFoodBenefitObject
        Public HouseholdID As String
        Public eWICCardNumber As String
        Public UniqueBenefitID As Decimal
        Public LocalAgencyID As String
        Public ClinicID As String
        Public BenefitStartDate As DateTime
        Public BenefitEndDate As DateTime
        Public BenefitActionCode As String
        ''' <summary>
        ''' XmlVal still picks an empty array over the list, as long as the array is not Nothing.
        ''' That gives an empty wrapper even when foodObject has items.
        ''' </summary>
        Public FoodBenefitObject() As FoodBenefitObject
        Public foodObject As New List(Of FoodBenefitObject)
        Public Function XmlVal() As XElement
            ' The wrapper element and each child element are both named "FoodBenefitObject",
            ' so the output nests one inside the other.
            Dim parent As New XElement("FoodBenefitObject")
            ' The FoodBenefitObject array is written out, or the foodObject list when the array
            ' is not set.
            For Each child As FoodBenefitObject In If(FoodBenefitObject, foodObject.ToArray)
                Dim eChild = New XElement("FoodBenefitObject",
                               New XElement("CategoryCode", child.CategoryCode),
                               New XElement("SubcategoryCode", child.SubcategoryCode),
                               New XElement("BenefitQuantity", child.BenefitQuantity))
                parent.Add(eChild)
            Next
            ' The time parts of the two dates are dropped. The start is written at T00:00:00 and
            ' the end at T23:59:59 of its day, so an end date at 08:30 is written as that day's
            ' T23:59:59.
            Return New XElement("MonthlyFoodBenefitObject",
                                      New XElement("HouseholdID", Me.HouseholdID),
                                      New XElement("eWICCardNumber", Me.eWICCardNumber),
                                      New XElement("UniqueBenefitID", Me.UniqueBenefitID),
                                      New XElement("LocalAgencyID", Me.LocalAgencyID),
                                      New XElement("ClinicID", Me.ClinicID),
                                      New XElement("BenefitStartDate", Me.BenefitStartDate.ToString("yyyy-MM-ddT00:00:00")),
                                      New XElement("BenefitEndDate", Me.BenefitEndDate.ToString("yyyy-MM-ddT23:59:59")),
                                      New XElement("BenefitActionCode", Me.BenefitActionCode),
                                      parent)
        End Function
    End Class
    ''' <summary>
    ''' A plain data item. MonthlyFoodBenefitObject.XmlVal writes out its three fields.
    ''' </summary>
    Public Class FoodBenefitObject
        Public CategoryCode As String
        Public SubcategoryCode As String
        Public BenefitQuantity As Decimal
    End Class

    ''' <summary>
    ''' Orders benefits by ascending StartDate and pushes default-dated records to the end. Both
    ''' records are parsed on every comparison.
    ''' </summary>
    Public Class BenefitsDateComparer
        Implements IComparer(Of BenefitsData)

        Public Function Compare(x As BenefitsData, y As BenefitsData) As Integer Implements IComparer(Of BenefitsData).Compare
            Dim result As Integer
            Dim defaultDate As New DateTime(2000, 1, 1)
            ' A StartDate of exactly 2000-01-01 marks a record with no real start, and such
            ' records sort after all dated ones. DateTime.Parse throws if StartDate is Nothing
            ' or cannot be read as a date, so every record must carry a parseable value.
            Dim xDate As DateTime = DateTime.Parse(x.StartDate)
            Dim yDate As DateTime = DateTime.Parse(y.StartDate)
            ' When both dates are the default, neither branch applies and the Else returns 0, so
            ' such records tie.
            If xDate.CompareTo(defaultDate) = 0 AndAlso yDate.CompareTo(defaultDate) <> 0 Then
                result = 1
            ElseIf xDate.CompareTo(defaultDate) <> 0 AndAlso yDate.CompareTo(defaultDate) = 0 Then
                result = -1
            Else
                ' The strings are parsed again here, and the values equal xDate and yDate.
                result = DateTime.Compare(DateTime.Parse(x.StartDate), DateTime.Parse(y.StartDate))
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Orders benefits newest first, with default-dated records at the front. Both StartDate values
    ''' are parsed on every comparison, as in BenefitsDateComparer.
    ''' </summary>
    Public Class BenefitsDateComparerReverse
        Implements IComparer(Of BenefitsData)

        Public Function Compare(x As BenefitsData, y As BenefitsData) As Integer Implements IComparer(Of BenefitsData).Compare
            Dim result As Integer
            Dim defaultDate As New DateTime(2000, 1, 1)
            Dim xDate As DateTime = DateTime.Parse(x.StartDate)
            Dim yDate As DateTime = DateTime.Parse(y.StartDate)
            ' This is the mirror of BenefitsDateComparer. Default-dated records come first
            ' here, and the rest run from newest to oldest.
            If xDate.CompareTo(defaultDate) = 0 AndAlso yDate.CompareTo(defaultDate) <> 0 Then
                result = -1
            ElseIf xDate.CompareTo(defaultDate) <> 0 AndAlso yDate.CompareTo(defaultDate) = 0 Then
                result = 1
            Else
                ' DateTime.Compare returns only -1, 0 or 1, so negating it cannot overflow and
                ' simply reverses the order.
                result = -1 * DateTime.Compare(DateTime.Parse(x.StartDate), DateTime.Parse(y.StartDate))
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Orders benefits by ascending IssuingSiteID. Equal IDs return 0, so records from one site
    ''' keep no set order under an unstable sort such as List.Sort.
    ''' </summary>
    Public Class BenefitsIDComparer
        Implements IComparer(Of BenefitsData)

        Public Function Compare(x As BenefitsData, y As BenefitsData) As Integer Implements IComparer(Of BenefitsData).Compare
            Dim result As Integer = 0
            ' Site IDs compare as numbers, so "9" sorts before "10", unlike a string sort. A
            ' blank or non-numeric IssuingSiteID makes Long.Parse throw.
            Dim xSiteID As Long = Long.Parse(x.IssuingSiteID)
            Dim ySiteID As Long = Long.Parse(y.IssuingSiteID)
            ' Comparing with = and > keeps the result at -1, 0 or 1. Subtracting two Longs and
            ' converting the difference to Integer could overflow for IDs that are far apart.
            If xSiteID = ySiteID Then
                result = 0
            ElseIf xSiteID > ySiteID Then
                result = 1
            ElseIf xSiteID < ySiteID Then
                result = -1
            End If
            Return result
        End Function
    End Class

End Class
