' Stand-in for the shell's clinic services data module, which holds the family being worked on
' and reads and saves benefit families and EBT cards in the WIC database. Here the database is
' two data files read into memory when the service is made: families.xml (the benefit families
' with their income families, members and cards) and cards.xml (card stock not yet given to a
' family). A save prints one line for each record it stores and lists the line in SavedRecords.
Imports System.Reflection
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace Host

    ''' <summary>
    ''' The benefit families and EBT cards of the data files, held in memory for the run. The
    ''' records handed out are the held ones, so the module changes them in place; a save stores
    ''' the records that are new or changed since they were read or last saved, giving them the
    ''' numbers and stored dates the database would give.
    ''' </summary>
    ''' <remarks>
    ''' The cards form one table: a family's cards are the cards whose IncF_ID is one of its income
    ''' families, so each load of a family reads its cards from that table.
    ''' </remarks>
    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService

#Region "Declarations"

        Private _families As List(Of cBenefitFamily)
        Private _cards As List(Of cEBTCard)
        ' The description each stored record had when it was read or last saved, by record ID.
        Private _storedRecords As New Dictionary(Of Guid, String)
        Private _savedRecords As New List(Of String)
        Private _benefitFamilyDatasetEntity As New cBenefitFamilyDatasetEntity
        Private _ebtCardDataSetEntity As cEBTCardDataSetEntity
        Private _newEBTCardDataSetEntity As cEBTCardDataSetEntity
        Private _fiFoodItems As New ClientList(Of cFIFoodItem)

#End Region

        ''' <summary>Reads families.xml and cards.xml from the data folder.</summary>
        Public Sub New()
            _cards = HostData.Load(Of cEBTCard)("cards.xml", "cEBTCard")
            _families = HostData.Load(Of cBenefitFamily)("families.xml", "cBenefitFamily")
            For Each family As cBenefitFamily In _families
                Prepare(family)
                For Each member As cFamilyMember In family.cFamilyMemberList
                    For Each participant As cParticipant In member.cParticipantList
                        ReadParticipant(participant, member)
                    Next
                Next
                For Each incomeFamily As cIncomeFamily In family.cIncomeFamilyList
                    incomeFamily.BFam_ID = family.ID
                    For Each card As cEBTCard In incomeFamily.cEBTCardList
                        card.IncF_ID = incomeFamily.ID
                        _cards.Add(card)
                    Next
                    StoreIncomeFamily(incomeFamily, False)
                Next
                family.AcceptChanges()
            Next
            For Each card As cEBTCard In _cards
                StoreCard(card, False)
            Next
        End Sub

        ''' <summary>
        ''' One line for each record saved during the run ("Saved ..." or "Deleted ..."), as
        ''' printed.
        ''' </summary>
        Public ReadOnly Property SavedRecords() As List(Of String)
            Get
                Return _savedRecords
            End Get
        End Property

#Region "Families"

        ''' <summary>The loaded benefit family, or Nothing when none is loaded.</summary>
        Public ReadOnly Property BenefitFamily() As cBenefitFamily Implements IClinicServicesDataModuleService.BenefitFamily
            Get
                Return _benefitFamilyDatasetEntity.cBenefitFamilyList.FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property BenefitFamilyDatasetEntity() As cBenefitFamilyDatasetEntity Implements IClinicServicesDataModuleService.BenefitFamilyDatasetEntity
            Get
                Return _benefitFamilyDatasetEntity
            End Get
        End Property

        Public Sub ClearBenefitFamilyDataset() Implements IClinicServicesDataModuleService.ClearBenefitFamilyDataset
            _benefitFamilyDatasetEntity = New cBenefitFamilyDatasetEntity
        End Sub

        ''' <summary>Loads the benefit family with this ID; none leaves the dataset empty.</summary>
        Public Sub GetBenefitFamily(ByVal benefitFamilyID As Guid) Implements IClinicServicesDataModuleService.GetBenefitFamily
            LoadBenefitFamily(_families.Find(Function(family) family.ID = benefitFamilyID))
        End Sub

        ''' <summary>Loads the benefit family with this family number (FFFamilyID).</summary>
        Public Sub GetBenefitFamilyForCardActivities(ByVal familyID As Long) Implements IClinicServicesDataModuleService.GetBenefitFamilyForCardActivities
            LoadBenefitFamily(_families.Find(Function(family) family.FFFamilyID = familyID))
        End Sub

        ''' <summary>
        ''' The current clinic of the benefit family that has an income family with this economic
        ''' unit number; Guid.Empty when there is no such family or clinic.
        ''' </summary>
        Public Function GetClinicIdByEconmicUnitNumber(ByVal economicUnitNr As Long) As Guid Implements IClinicServicesDataModuleService.GetClinicIdByEconmicUnitNumber
            Dim family As cBenefitFamily = _families.Find(Function(f) f.cIncomeFamilyList.Exists(Function(incomeFamily) incomeFamily.EconomicUnitNr = economicUnitNr))
            If family Is Nothing OrElse family.CurrentFamilyClinic Is Nothing Then Return Guid.Empty
            Return family.CurrentFamilyClinic.Cln_ID
        End Function

        ''' <summary>
        ''' Saves the loaded benefit family: its income families and their cards, undistributed
        ''' foods included, then the cards of NewEBTCardDataSetEntity, which is emptied.
        ''' </summary>
        Public Sub SaveBenefitFamily() Implements IClinicServicesDataModuleService.SaveBenefitFamily
            Dim family As cBenefitFamily = BenefitFamily
            If family IsNot Nothing Then
                For Each incomeFamily As cIncomeFamily In family.cIncomeFamilyList
                    For Each card As cEBTCard In incomeFamily.cEBTCardList
                        StoreCard(card, True)
                    Next
                    SetActiveCard(incomeFamily)
                    StoreIncomeFamily(incomeFamily, True)
                Next
                family.AcceptChanges()
            End If
            If _newEBTCardDataSetEntity IsNot Nothing Then
                For Each card As cEBTCard In _newEBTCardDataSetEntity.cEBTCardList
                    StoreCard(card, True)
                Next
                _newEBTCardDataSetEntity = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Puts the family into the dataset, each income family with the cards the card table
        ''' holds for it; Nothing leaves the dataset empty.
        ''' </summary>
        Private Sub LoadBenefitFamily(ByVal family As cBenefitFamily)
            _benefitFamilyDatasetEntity = New cBenefitFamilyDatasetEntity
            If family Is Nothing Then Return
            For Each incomeFamily As cIncomeFamily In family.cIncomeFamilyList
                Dim incomeFamilyID As Guid = incomeFamily.ID
                incomeFamily.cEBTCardList = New ClientList(Of cEBTCard)(_cards.Where(Function(card) card.IncF_ID.Equals(incomeFamilyID)))
                incomeFamily.cEBTCardList.ForEach(AddressOf SortTransactions)
            Next
            _benefitFamilyDatasetEntity.cBenefitFamilyList.Add(family)
        End Sub

        ''' <summary>
        ''' Ties a participant record to its member; a record without names takes the member's
        ''' names and birth date.
        ''' </summary>
        Private Sub ReadParticipant(ByVal participant As cParticipant, ByVal member As cFamilyMember)
            participant.FMem_ID = member.ID
            participant.FamilyMember = member
            If participant.FirstName Is Nothing Then
                participant.FirstName = member.FirstName
                participant.MiddleName = member.MiddleName
                participant.LastName = member.LastName
                participant.LastNameSuffix = member.LastNameSuffix
                participant.BirthDt = member.BirthDt
            End If
        End Sub

        ''' <summary>
        ''' Keeps the income family's active card number with its cards, as the database does: the
        ''' family's card made active last (SETP, REPL, REIN) and not made hot since, which is also
        ''' its card number; none when there is no such card (e.g. a setup taken back).
        ''' </summary>
        Private Sub SetActiveCard(ByVal incomeFamily As cIncomeFamily)
            Dim card As cEBTCard = incomeFamily.MostRecentActiveCard
            If card IsNot Nothing AndAlso card.IsAnActiveCard AndAlso card.IncF_ID.Equals(incomeFamily.ID) Then
                incomeFamily.CardNr = card.CardNr
                incomeFamily.ActiveCardNr = card.CardNr
            Else
                incomeFamily.ActiveCardNr = Nothing
            End If
        End Sub

        Private Sub StoreIncomeFamily(ByVal incomeFamily As cIncomeFamily, ByVal report As Boolean)
            For Each food As cEBTUndistributedFood In incomeFamily.cEBTUndistributedFoodList
                Prepare(food)
                food.IncF_ID = incomeFamily.ID
                StoreRecord(food.ID, String.Format("income family {0}: undistributed food {1} quantity {2}", incomeFamily.EconomicUnitNr, food.PCon_ID, food.Quantity), report)
            Next
            StoreRecord(incomeFamily.ID, String.Format("income family {0}: card {1}, active card {2}, hot card {3}", incomeFamily.EconomicUnitNr, incomeFamily.CardNr, incomeFamily.ActiveCardNr, incomeFamily.HotCardNr), report)
        End Sub

#End Region

#Region "Cards"

        Public ReadOnly Property EBTCardDataSetEntity() As cEBTCardDataSetEntity Implements IClinicServicesDataModuleService.EBTCardDataSetEntity
            Get
                Return _ebtCardDataSetEntity
            End Get
        End Property

        ''' <summary>Cards the module gathers for the next SaveBenefitFamily; Nothing after it.</summary>
        Public Property NewEBTCardDataSetEntity() As cEBTCardDataSetEntity Implements IClinicServicesDataModuleService.NewEBTCardDataSetEntity
            Get
                Return _newEBTCardDataSetEntity
            End Get
            Set(ByVal value As cEBTCardDataSetEntity)
                _newEBTCardDataSetEntity = value
            End Set
        End Property

        ''' <summary>Always empty: no food instrument items are kept.</summary>
        Public ReadOnly Property FIFoodItems() As ClientList(Of cFIFoodItem) Implements IClinicServicesDataModuleService.FIFoodItems
            Get
                Return _fiFoodItems
            End Get
        End Property

        ''' <summary>
        ''' Loads the card with this number, a family's or from stock, into EBTCardDataSetEntity;
        ''' an unknown number leaves its card list empty.
        ''' </summary>
        Public Sub GetEBTCardByCardNumber(ByVal cardNumber As Decimal) Implements IClinicServicesDataModuleService.GetEBTCardByCardNumber
            _ebtCardDataSetEntity = New cEBTCardDataSetEntity
            Dim card As cEBTCard = _cards.Find(Function(c) c.CardNr = cardNumber)
            If card IsNot Nothing Then
                SortTransactions(card)
                _ebtCardDataSetEntity.cEBTCardList.Add(card)
            End If
        End Sub

        ''' <summary>Saves the cards of EBTCardDataSetEntity.</summary>
        Public Sub SaveEBTCard() Implements IClinicServicesDataModuleService.SaveEBTCard
            If _ebtCardDataSetEntity Is Nothing Then Return
            For Each card As cEBTCard In _ebtCardDataSetEntity.cEBTCardList
                StoreCard(card, True)
            Next
        End Sub

        ''' <summary>
        ''' Stores a card and its records in the card table: IDs, keys, unique numbers and stored
        ''' dates are filled in, each new or changed record is reported, and the transactions of
        ''' the deleted list are removed.
        ''' </summary>
        Private Sub StoreCard(ByVal card As cEBTCard, ByVal report As Boolean)
            If Not _cards.Contains(card) Then _cards.Add(card)
            ' A card given to no family is stock: its IncF_ID reads back as Guid.Empty.
            If Not card.IncF_ID.HasValue Then card.IncF_ID = Guid.Empty
            Prepare(card)
            Dim allIssuances = _cards.SelectMany(Function(c) c.cEBTIssuanceList).SelectMany(Function(issuance) issuance.cEBTUniqueIssuanceList)
            Dim allAdjustments = _cards.SelectMany(Function(c) c.cEBTAdjustmentTransactionList)

            StoreRecord(card.ID, String.Format("EBT card {0}: income family {1}", card.CardNr, EconomicUnitNr(card.IncF_ID.Value)), report)
            For Each trans As cEBTCardTransaction In card.cEBTCardTransactionList
                trans.EBTC_ID = card.ID
                StoreRecord(trans.ID, String.Format("EBT card {0}: {1} transaction of {2:yyyy-MM-dd}{3}{4}", card.CardNr, trans.EBTTransactionTypeCd,
                                                    trans.TransactionDt, If(String.IsNullOrEmpty(trans.HotCardReasonCd), "", ", reason " & trans.HotCardReasonCd), SentText(trans.SendDt, trans.SendFileNm)), report)
            Next
            For Each trans As cEBTCardTransaction In card.cEBTCardTransactionDeletedList
                If _storedRecords.Remove(trans.ID) AndAlso report Then
                    Announce(String.Format("Deleted EBT card {0}: {1} transaction of {2:yyyy-MM-dd}", card.CardNr, trans.EBTTransactionTypeCd, trans.TransactionDt))
                End If
            Next
            card.cEBTCardTransactionDeletedList.Clear()

            For Each issuance As cEBTIssuance In card.cEBTIssuanceList
                issuance.EBTC_ID = card.ID
                For Each food As cEBTIssuedFood In issuance.cEBTIssuedFoodList
                    food.EBTI_ID = issuance.ID
                    If food.IssueDt = DateTimeOffset.MinValue Then food.IssueDt = issuance.IssueDt
                Next
                For Each unique As cEBTUniqueIssuance In issuance.cEBTUniqueIssuanceList
                    unique.EBTI_ID = issuance.ID
                    If unique.IssueDt = DateTimeOffset.MinValue Then unique.IssueDt = issuance.IssueDt
                    If unique.RecipientID = Guid.Empty Then unique.RecipientID = card.IncF_ID.Value
                    If unique.UniqueIssuanceNr = 0 Then unique.UniqueIssuanceNr = allIssuances.Max(Function(u) u.UniqueIssuanceNr) + 1
                Next
                StoreRecord(issuance.ID, String.Format("EBT card {0}: {1} issuance of {2:yyyy-MM-dd}, {3} foods", card.CardNr, issuance.EBTIssueTypeCd,
                                                       issuance.IssueDt, issuance.cEBTIssuedFoodList.Count), report)
            Next
            For Each adjustment As cEBTAdjustmentTransaction In card.cEBTAdjustmentTransactionList
                adjustment.EBTC_ID = card.ID
                If Not adjustment.Recipient_ID.HasValue Then adjustment.Recipient_ID = card.IncF_ID
                If adjustment.UniqueNr = 0 Then adjustment.UniqueNr = allAdjustments.Max(Function(a) a.UniqueNr) + 1
                StoreRecord(adjustment.ID, String.Format("EBT card {0}: {1} adjustment {2} of {3:yyyy-MM-dd}, reason {4}, {5} foods{6}", card.CardNr, adjustment.TransTypeCd.Trim(), adjustment.UniqueNr,
                                                         adjustment.TransactionDt, adjustment.ManAdjReasonCd, adjustment.cEBTAdjustmentFoodList.Count, SentText(adjustment.SendDt, adjustment.SendFileNm)), report)
            Next
            SortTransactions(card)
        End Sub

        ''' <summary>The card's transactions newest first, the order the database returns them in.</summary>
        Private Sub SortTransactions(ByVal card As cEBTCard)
            card.cEBTCardTransactionList.Sort(Function(a, b) Nullable.Compare(b.TransactionDt, a.TransactionDt))
        End Sub

        ''' <summary>The economic unit number of the income family with this ID, or "none".</summary>
        Private Function EconomicUnitNr(ByVal incomeFamilyID As Guid) As String
            Dim incomeFamily As cIncomeFamily = _families.SelectMany(Function(family) family.cIncomeFamilyList).FirstOrDefault(Function(i) i.ID = incomeFamilyID)
            Return If(incomeFamily Is Nothing, "none", incomeFamily.EconomicUnitNr.ToString())
        End Function

        Private Shared Function SentText(ByVal sendDt As DateTimeOffset?, ByVal sendFileNm As String) As String
            Return If(sendDt.HasValue, ", sent to " & sendFileNm, "")
        End Function

#End Region

#Region "Storing"

        ''' <summary>
        ''' Keeps the record's description; when reporting, prints it as saved if the record is
        ''' new or its description changed.
        ''' </summary>
        Private Sub StoreRecord(ByVal id As Guid, ByVal description As String, ByVal report As Boolean)
            Dim stored As String = Nothing
            If _storedRecords.TryGetValue(id, stored) AndAlso stored = description Then Return
            _storedRecords(id) = description
            If report Then Announce("Saved " & description)
        End Sub

        ''' <summary>Prints a line of what was saved and keeps it in SavedRecords.</summary>
        Private Sub Announce(ByVal line As String)
            Console.WriteLine(line)
            _savedRecords.Add(line)
        End Sub

        ''' <summary>
        ''' Fills in what the database gives a stored record and the records in its lists: a new
        ''' ID for one without, and the stored forms of each date X (XAsSaved, and XDate for the
        ''' day).
        ''' </summary>
        Private Shared Sub Prepare(ByVal record As Object)
            Dim recordType As Type = record.GetType()
            Dim idProperty As PropertyInfo = recordType.GetProperty("ID")
            If idProperty IsNot Nothing AndAlso Guid.Empty.Equals(idProperty.GetValue(record, Nothing)) Then
                idProperty.SetValue(record, Guid.NewGuid(), Nothing)
            End If
            For Each prop As PropertyInfo In recordType.GetProperties().Where(Function(p) p.CanWrite)
                Dim value As Object = prop.GetValue(record, Nothing)
                If TypeOf value Is IList Then
                    For Each item As Object In CType(value, IList)
                        Prepare(item)
                    Next
                ElseIf TypeOf value Is DateTimeOffset Then
                    SetIfPresent(record, prop.Name & "AsSaved", value)
                    SetIfPresent(record, prop.Name & "Date", CType(value, DateTimeOffset).Date)
                End If
            Next
        End Sub

        Private Shared Sub SetIfPresent(ByVal record As Object, ByVal propertyName As String, ByVal value As Object)
            Dim prop As PropertyInfo = record.GetType().GetProperty(propertyName)
            If prop IsNot Nothing AndAlso prop.CanWrite Then prop.SetValue(record, value, Nothing)
        End Sub

#End Region

    End Class

End Namespace
