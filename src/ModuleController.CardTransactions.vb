' Records EBT card activity for the current income family as transaction entities on cards held by
' the clinic services data service: manual food-benefit adjustments, the later marking of an
' adjustment as sent, hot-card and replacement pairs, and single card transactions. Each method
' finds its target card by number or by active or hot status in the loaded lists, then attaches a
' new transaction with a fresh Guid. SendDt and SendFileNm are stamped only when EBTDeliveryMode
' is "Online" and, for card transactions, the call is not a timeout. The two adjustment methods
' call SaveEBTCard and then reload the benefit family when Data's income families contain the
' given economic unit; the card-transaction methods only add entities to _currentIncomeFamily and
' NewEBTCardDataSetEntity and do not call SaveEBTCard. The UniqueNr that
' WriteFoodAdjustmentTransaction returns in online mode is the key that
' UpdateFoodAdjustmentTransaction searches by.
#Region "Imports..."

Imports System
Imports TALMEBEX
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.EBTCardReader.Interface
Imports LoginController.Interface
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.COMMON
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports System.Xml
Imports System.Drawing
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports System.Collections.Generic
Imports System.Linq


#End Region

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Declarations..."

#End Region

    ''' <summary>
    ''' Returns -1 when ebtCardDatasetEntity is Nothing or has no cards, 0 when offline or when the
    ''' reloaded card has no transaction with the new Guid, and otherwise that transaction's
    ''' UniqueNr. Because the dataset is ByRef, in online mode the caller's variable ends up
    ''' pointing at the service's reloaded dataset.
    ''' </summary>
    Private Function WriteFoodAdjustmentTransaction(ByVal strCardNumber As String,
                                                    ByVal economicUnitNr As Long,
                                                    ByRef adjustments As ClientList(Of cEBTAdjustmentFood),
                                                    ByRef ebtCardDatasetEntity As cEBTCardDataSetEntity,
                                                    ByVal Doc As XmlDocument,
                                                    ByVal Reason As String,
                                                    ByVal Comment As String, ByVal transDt As Date) As Integer
        Dim result As Integer = 0
        ' Convert.ToDecimal throws on a non-numeric string, so strCardNumber must hold only a
        ' number; the decimal is what CardNr is compared against.
        Dim cardNr As Decimal = Convert.ToDecimal(strCardNumber)
        ' A Date of Local or Unspecified kind gets the local UTC offset here, while one of Utc
        ' kind gets a zero offset.
        Dim transDtofst = New DateTimeOffset(transDt)
        If (ebtCardDatasetEntity IsNot Nothing AndAlso ebtCardDatasetEntity.cEBTCardList.Count > 0) Then
            ' When no card matches the number, the first card of the list is kept, so the
            ' adjustment is attached to that card.
            Dim ebtCard = ebtCardDatasetEntity.cEBTCardList(0)
            For Each card In ebtCardDatasetEntity.cEBTCardList
                If card.CardNr = cardNr Then
                    ebtCard = card
                    Exit For
                End If
            Next

            Dim adjustmentTransaction As New cEBTAdjustmentTransaction
            adjustmentTransaction.ID = Guid.NewGuid()
            adjustmentTransaction.EBTC_ID = ebtCard.ID
            adjustmentTransaction.TransactionDt = transDtofst
            ' The type code is stored as written, four characters including the trailing space.
            adjustmentTransaction.TransTypeCd = "MAN "

            ' The query selects every element unchanged, so the whole adjustments list is copied
            ' into the transaction's food list.
            Dim foodAdjustments = From adjust In adjustments Select adjust

            adjustmentTransaction.cEBTAdjustmentFoodList.AddRange(foodAdjustments)

            ' The card contents as read are kept as the document's full XML text.
            adjustmentTransaction.ReadCardContentsXML = Doc.OuterXml
            adjustmentTransaction.ManAdjReasonCd = Reason
            adjustmentTransaction.ManAdjReason = Comment
            ' Both send fields start empty; in online mode UpdateFoodAdjustmentTransaction fills
            ' them later.
            adjustmentTransaction.SendDtDate = Nothing
            adjustmentTransaction.SendFileNm = Nothing
            ebtCard.cEBTAdjustmentTransactionList.Add(adjustmentTransaction)
            ' Saving comes before the online reload below, so the reload can find the new
            ' transaction by its Guid.
            _clinicServicesDataService.SaveEBTCard()

            If IsEqual(EBTDeliveryMode, "Online") Then
                _clinicServicesDataService.GetEBTCardByCardNumber(cardNr)
                ebtCardDatasetEntity = _clinicServicesDataService.EBTCardDataSetEntity
                ' If the reloaded list holds no card with this number, ebtCard remains the card
                ' from the original dataset, whose list still contains adjustmentTransaction.
                For Each card In ebtCardDatasetEntity.cEBTCardList
                    If card.CardNr = cardNr Then
                        ebtCard = card
                        Exit For
                    End If
                Next
                ' UniqueNr is read from the reloaded card, not from adjustmentTransaction. If no
                ' transaction matches, the result stays 0.
                For Each adjustTran In ebtCard.cEBTAdjustmentTransactionList
                    If adjustTran.ID = adjustmentTransaction.ID Then
                        result = adjustTran.UniqueNr
                        Exit For
                    End If
                Next
            End If
            ' This reload runs in both delivery modes, but only for a matching unit: with economic
            ' units 1 and 2 held and economicUnitNr 3, GetBenefitFamily is not called.
            If Data IsNot Nothing Then
                If Data.cIncomeFamilyList IsNot Nothing Then
                    Dim incomeFamilyNeedsUpdate As Boolean = False
                    For Each incFam In Data.cIncomeFamilyList
                        If incFam.EconomicUnitNr = economicUnitNr Then
                            incomeFamilyNeedsUpdate = True
                            Exit For
                        End If
                    Next
                    If incomeFamilyNeedsUpdate Then
                        _clinicServicesDataService.GetBenefitFamily(Data.ID)
                    End If
                End If
            End If
        Else
            result = -1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Works only in online mode. It returns False only when the online card lookup yields no
    ''' cards; offline calls and a UniqueNr with no matching transaction both return True and change
    ''' nothing.
    ''' </summary>
    Private Function UpdateFoodAdjustmentTransaction(ByVal strCardNumber As String, ByVal economicUnitNr As Long, ByVal uniqueNr As Integer) As Boolean
        Dim success As Boolean = True
        If (IsEqual(EBTDeliveryMode, "Online")) Then
            Dim cardNr As Decimal = Convert.ToDecimal(strCardNumber)
            Dim foodAdjustTrans As cEBTAdjustmentTransaction

            _clinicServicesDataService.GetEBTCardByCardNumber(cardNr)
            Dim ebtCardDatasetEntity As cEBTCardDataSetEntity = _clinicServicesDataService.EBTCardDataSetEntity
            If (ebtCardDatasetEntity IsNot Nothing AndAlso ebtCardDatasetEntity.cEBTCardList.Count > 0) Then
                ' As in WriteFoodAdjustmentTransaction, an unmatched number falls back to the
                ' first card of the list.
                Dim ebtCard = ebtCardDatasetEntity.cEBTCardList(0)
                For Each card In ebtCardDatasetEntity.cEBTCardList
                    If card.CardNr = cardNr Then
                        ebtCard = card
                        Exit For
                    End If
                Next
                ' Several transactions can share a UniqueNr; descending order makes FirstOrDefault
                ' take the latest, so of two dated 1 March and 4 March the 4 March one is marked.
                Dim adjustmentsForUniqueNr = From adjust In ebtCard.cEBTAdjustmentTransactionList Where adjust.UniqueNr = uniqueNr
                                    Order By adjust.TransactionDtDate Descending

                foodAdjustTrans = adjustmentsForUniqueNr.FirstOrDefault
                If foodAdjustTrans IsNot Nothing Then
                    ' The sent time copies the transaction time rather than the current time.
                    foodAdjustTrans.SendDt = foodAdjustTrans.TransactionDt
                    ' SendFileNm takes the emulator subdirectory value as it stands, unlike the
                    ' card transactions below, which map it to "Xerox" or "CDP".
                    foodAdjustTrans.SendFileNm = _emulatorSubDir
                    _clinicServicesDataService.SaveEBTCard()

                    If Data IsNot Nothing Then
                        If Data.cIncomeFamilyList IsNot Nothing Then
                            Dim incomeFamilyNeedsUpdate As Boolean = False
                            For Each incFam In Data.cIncomeFamilyList
                                If incFam.EconomicUnitNr = economicUnitNr Then
                                    incomeFamilyNeedsUpdate = True
                                    Exit For
                                End If
                            Next
                            If incomeFamilyNeedsUpdate Then
                                _clinicServicesDataService.GetBenefitFamily(Data.ID)
                            End If
                        End If
                    End If
                End If
            Else
                success = False
            End If
        End If

        Return success
    End Function

    ''' <summary>
    ''' Adds a HOTC transaction to the family's current card when hotCardTranNeeded, then a REPL
    ''' transaction to the card loaded for newCardNr, which is appended to the family and to
    ''' NewEBTCardDataSetEntity. Nothing is saved here, and IsTimeout True leaves both transactions
    ''' without send stamps.
    ''' </summary>
    Private Sub ReplaceCardTrans(ByVal transType As String, ByVal newCardNr As Nullable(Of Decimal), ByVal swap As Boolean, ByVal hotCardTranNeeded As Boolean, ByVal replReason As String, Optional ByVal IsTimeout As Boolean = False)
        Dim oldCard As New cEBTCard
        Dim replCard As New cEBTCard
        If hotCardTranNeeded Then
            ' The first active card in list order is the one that is hot-carded.
            For Each card In _currentIncomeFamily.cEBTCardList
                If card.IsAnActiveCard Then
                    oldCard = card
                    Exit For
                End If
            Next

            If oldCard Is Nothing Then
                Dim MostRecentCardTransactionDt = Date.MinValue
                For Each card In _currentIncomeFamily.cEBTCardList
                    If card.IsAHotCard Then
                        If card.MostRecentCardTransaction.TransactionDt > MostRecentCardTransactionDt Then
                            oldCard = card
                            MostRecentCardTransactionDt = card.MostRecentCardTransaction.TransactionDt.Value.LocalDateTime
                        End If
                    End If
                Next
            End If

            If oldCard IsNot Nothing Then
                oldCard.IncF_ID = CurrentIncomeFamily.ID
                Dim oldCardTrans As New cEBTCardTransaction
                oldCardTrans.ID = Guid.NewGuid()
                oldCardTrans.EBTC_ID = oldCard.ID
                If _familyClinic IsNot Nothing Then
                    oldCardTrans.LA_ID = _familyClinic.LAID
                    oldCardTrans.Cln_ID = _familyClinic.Cln_ID
                End If

                oldCardTrans.EBTTransactionTypeCd = "HOTC"
                oldCardTrans.HotCardReasonCd = replReason
                oldCardTrans.HotCardEffectiveDt = DateTimeOffset.Now
                oldCardTrans.TransactionDt = DateTimeOffset.Now

                If IsEqual(EBTDeliveryMode, "Online") AndAlso IsTimeout = False Then
                    oldCardTrans.SendDt = DateTimeOffset.Now
                    ' Here the hot-card record is always tagged Xerox; the replacement record
                    ' below is tagged by host, as CreateNewEBTCardTrans does.
                    oldCardTrans.SendFileNm = "Xerox"
                End If

                ' oldCard, when taken from the loop, is the family's own entity, so the new
                ' transaction is visible through _currentIncomeFamily.
                oldCard.cEBTCardTransactionList.Add(oldCardTrans)
            End If
        End If

        ' newCardNr must have a value, since Nullable.Value throws otherwise; the lookup fills the
        ' service's EBTCardDataSetEntity that is read below.
        _clinicServicesDataService.GetEBTCardByCardNumber(newCardNr.Value)

        ' A missing or empty NewEBTCardDataSetEntity is replaced by a fresh one so that the final
        ' Add has a list to go into.
        If _clinicServicesDataService.NewEBTCardDataSetEntity Is Nothing OrElse
            _clinicServicesDataService.NewEBTCardDataSetEntity.cEBTCardList.Count = 0 Then
            _clinicServicesDataService.NewEBTCardDataSetEntity = New cEBTCardDataSetEntity
        End If

        ' Takes the first card the lookup returned, so the lookup must have found at least one
        ' card.
        replCard = _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList(0)
        replCard.IncF_ID = CurrentIncomeFamily.ID
        Dim replCardTrans As New cEBTCardTransaction
        replCardTrans.ID = Guid.NewGuid()
        replCardTrans.EBTC_ID = replCard.ID
        If _familyClinic IsNot Nothing Then
            replCardTrans.LA_ID = _familyClinic.LAID
            replCardTrans.Cln_ID = _familyClinic.Cln_ID
        End If

        replCardTrans.EBTTransactionTypeCd = "REPL"
        replCardTrans.TransactionDt = DateTimeOffset.Now
        replCardTrans.HotCardEffectiveDt = DateTimeOffset.Now
        replCardTrans.HotCardReasonCd = replReason

        If IsEqual(EBTDeliveryMode, "Online") AndAlso IsTimeout = False Then
            replCardTrans.SendDt = DateTimeOffset.Now
            ' With _emulatorSubDir "XEROX" the tag is "Xerox"; "CDP" or any other value gives
            ' "CDP".
            replCardTrans.SendFileNm = If(_emulatorSubDir = "XEROX", "Xerox", "CDP")
        End If

        replCard.cEBTCardTransactionList.Add(replCardTrans)
        _currentIncomeFamily.cEBTCardList.Add(replCard)

        _clinicServicesDataService.NewEBTCardDataSetEntity.cEBTCardList.Add(replCard)
    End Sub

    ''' <summary>
    ''' Adds one transaction of type transType to a card picked by type and stamps it as sent only
    ''' online, for types other than SETP, and when IsTimeoutVal is False. It appends the card to
    ''' NewEBTCardDataSetEntity when that exists and to the family list when needed.
    ''' </summary>
    Private Sub CreateNewEBTCardTrans(ByVal transType As String, ByVal HotCardReasonCd As String, ByVal HotCardEffDate As Nullable(Of DateTimeOffset), Optional ByVal IsTimeoutVal As Boolean = False)
        Dim eBTCard = New cEBTCard

        ' HOTC takes the first active card and REIN the hot card with the latest transaction; any
        ' other type keeps the new blank card. SETP, or a family with no cards, loads the card
        ' from the service instead.
        If transType <> "SETP" AndAlso _currentIncomeFamily.cEBTCardList.Count > 0 Then
            If transType = "HOTC" Then
                For Each ebtCardLoop In _currentIncomeFamily.cEBTCardList
                    If ebtCardLoop.IsAnActiveCard Then
                        eBTCard = ebtCardLoop
                        Exit For
                    End If
                Next
                ' For XEROX the lookup refreshes the service's datasets for this card; the result
                ' is not read here.
                If _emulatorSubDir = "XEROX" Then
                    _clinicServicesDataService.GetEBTCardByCardNumber(eBTCard.CardNr)
                End If
            ElseIf transType = "REIN" Then
                ' For example, hot cards whose latest transactions fall on 3 Jan and 5 Jan give
                ' the 5 Jan card; with no hot card, eBTCard stays the new blank card.
                Dim dateOnCard = DateTime.MinValue

                For Each ebtCardLoop In _currentIncomeFamily.cEBTCardList
                    If ebtCardLoop.IsAHotCard() Then
                        ' The DateTime part of the offset is the clock time as stored, with no
                        ' conversion to local time.
                        Dim MostRecentTransactionDateOnCard = ebtCardLoop.MostRecentCardTransaction.TransactionDt.Value.DateTime
                        If MostRecentTransactionDateOnCard > dateOnCard Then
                            eBTCard = ebtCardLoop
                            dateOnCard = MostRecentTransactionDateOnCard
                        End If
                    End If
                Next
            End If
        Else
            ' The active card number wins over the hot card number; with neither set no lookup
            ' happens, and the next card comes from whatever EBTCardDataSetEntity the service
            ' already holds.
            If _currentIncomeFamily.ActiveCardNr.HasValue Then
                _clinicServicesDataService.GetEBTCardByCardNumber(_currentIncomeFamily.ActiveCardNr.Value)

                ' Only the active-card path makes sure NewEBTCardDataSetEntity exists, so on the
                ' hot-card path the later Add can be skipped.
                If _clinicServicesDataService.NewEBTCardDataSetEntity Is Nothing Then
                    _clinicServicesDataService.NewEBTCardDataSetEntity = New cEBTCardDataSetEntity
                End If
            ElseIf _currentIncomeFamily.HotCardNr.HasValue Then
                _clinicServicesDataService.GetEBTCardByCardNumber(_currentIncomeFamily.HotCardNr.Value)
            End If

            eBTCard = _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList(0)
        End If

        If eBTCard IsNot Nothing Then
            eBTCard.IncF_ID = CurrentIncomeFamily.ID
            Dim cardTrans As New cEBTCardTransaction
            cardTrans.ID = Guid.NewGuid()
            cardTrans.EBTC_ID = eBTCard.ID
            If _familyClinic IsNot Nothing Then
                cardTrans.LA_ID = _familyClinic.LAID
                cardTrans.Cln_ID = _familyClinic.Cln_ID
            End If

            cardTrans.EBTTransactionTypeCd = transType
            If transType = "HOTC" Then
                ' Only HOTC takes a reason and an effective date; a blank reason or a missing date
                ' leaves that field unset.
                If Not String.IsNullOrWhiteSpace(HotCardReasonCd) Then
                    cardTrans.HotCardReasonCd = HotCardReasonCd
                End If

                If HotCardEffDate.HasValue Then
                    cardTrans.HotCardEffectiveDt = HotCardEffDate.Value
                End If
            End If

            ' SETP is never stamped, and an _emulatorSubDir other than "XEROX" or "CDP" leaves the
            ' transaction unstamped as well.
            If IsEqual(EBTDeliveryMode, "Online") AndAlso
                                Not IsEqual(transType, "SETP") AndAlso
                                IsTimeoutVal = False Then

                If _emulatorSubDir = "XEROX" Then
                    cardTrans.SendFileNm = "Xerox"
                    cardTrans.SendDt = DateTimeOffset.Now
                ElseIf _emulatorSubDir = "CDP" Then
                    cardTrans.SendFileNm = "CDP"

                    cardTrans.SendDt = DateTimeOffset.Now
                End If

            End If

            cardTrans.TransactionDt = DateTimeOffset.Now
            eBTCard.cEBTCardTransactionList.Add(cardTrans)

            ' The card is added to the new-card dataset only when one exists.
            If _clinicServicesDataService.NewEBTCardDataSetEntity IsNot Nothing Then
                _clinicServicesDataService.NewEBTCardDataSetEntity.cEBTCardList.Add(eBTCard)
            End If

            ' HOTC and REIN cards come from the family list already, so the card is added only
            ' when that list was empty or the type is SETP.
            If _currentIncomeFamily.cEBTCardList.Count = 0 OrElse transType = "SETP" Then
                _currentIncomeFamily.cEBTCardList.Add(eBTCard)
            End If
        End If
    End Sub
End Class
