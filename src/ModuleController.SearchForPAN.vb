' Resolves a card number (PAN) to the family it belongs to and returns a SelectPANData holding the
' agency, clinic, household, income family, a copy of the card and the active participants with
' their certification end dates. The card number is first checked against the configured BIN and
' optional type digit. With doSearch set, it searches by card number, falls back to the "STAT" and
' "LCL" investigator family searches, loads the benefit family through the shared
' _clinicServicesDataService and checks that the user can access it. Without doSearch, it reads
' the family already loaded in that service. A familyID of -1 tells the caller no economic unit
' was found, and _benefitFamilyOnly is left pointing at the benefit family read last.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services

Imports TALMEBEX.Infrastructure.Interface

Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Services
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Infrastructure.Control.Command
Imports TALMEBEX.Infrastructure.Layout.Interface.Services

Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServices.SimpleSearch.Interface.BusinessEntities
Imports TALMEBEX.ClinicServices.InvestigatorFamily.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Library.Security
Imports TALMEBEX.SystemAdminProxyService

Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.EBTCardReader.Interface.Events

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Class Variables:"

    ' this service should be declared at the top of your module controller
    ' so that is can be referenced by all of your command and workflow 
    ' methods.

    ' service to handle translation of dataset entities

#End Region

#Region "FieldVariables"
#End Region

    ''' <summary>
    ''' Returns a record with only its defaults when the BIN or type check fails, and a record with
    ''' familyID -1 when no economic unit holds the card. Every failure is also shown to the user in
    ''' a message box before returning, so callers need not report it again.
    ''' </summary>
    Private Function SearchForPAN(ByVal ebtcardno As Decimal, ByVal doSearch As Boolean) As SelectPANData
        Dim selectPANRecord As New SelectPANData

        Dim blnDataObjectAdded As Boolean = False
        Dim ErrMessSvc As TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)
        Dim consolidatedError As New ClientList(Of TALMEBEX.ErrorMessageController.Interface.BusinessEntities.cErrorMessage)

        ' The BIN is the first six characters of the number's string form and the type is the
        ' eighth (index 7). For example, with ValidPANBIN "123456", a number whose string starts
        ' "654321" is rejected. Because Or evaluates both sides, the number must have at least
        ' eight digits whenever ValidPANType is set, or Substring throws
        ' ArgumentOutOfRangeException.
        If ebtcardno.ToString.Substring(0, 6) <> ValidPANBIN Or (Not String.IsNullOrWhiteSpace(ValidPANType) AndAlso ebtcardno.ToString.Substring(7, 1) <> ValidPANType) Then
            MessageBox.Show("PAN " & ebtcardno.ToString() + " has an invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return selectPANRecord

        End If

        ' blnDataObjectAdded is True when the data service holds no usable family on entry (no
        ' entity, no list, an empty list, or a first family without income families). In that case
        ' the family loaded below is cleared again before returning, so the call leaves the
        ' service empty as it found it.
        If _clinicServicesDataService.BenefitFamilyDatasetEntity Is Nothing Then
            blnDataObjectAdded = True
        Else
            If _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList Is Nothing Then
                blnDataObjectAdded = True
            Else
                If _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList.Count = 0 Then
                    blnDataObjectAdded = True
                Else
                    If _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0).cIncomeFamilyList Is Nothing Then
                        blnDataObjectAdded = True
                    End If
                End If
            End If
        End If

        ' These are assigned only in the doSearch branch; the other branch never touches them.
        Dim simpleSearchDataSet As cFamilySearchDatasetEntity
        Dim searchResults As TALMEBEX.Services.ClinicServices.BusinessObjects.FamilySearchDatasetEntity
        Dim invFamSearchDatasets As TALMEBEX.Services.ClinicServices.BusinessObjects.InvestigatorFamilySearchDatasetEntity
        Dim invFamSearchResults As cInvestigatorFamilySearchDatasetEntity
        Dim investigatorFamilies As New ClientList(Of cInvestigatorFamilySearch)
        Dim blnInvFam As Boolean = False

        If doSearch Then
            Dim benId As Integer = -1
            Dim locAgencyId As Integer

            Dim clinicId As Integer
            ' The proxy service is fetched from the WorkItem only on first use and kept in the
            ' field for later calls.
            If _simpleSearchService Is Nothing Then
                _simpleSearchService = Me.WorkItem.Services.Get(Of TALMEBEX.ClinicProxyService.IClinicProxyService)()
            End If

            invFamSearchResults = Nothing
            investigatorFamilies = New ClientList(Of cInvestigatorFamilySearch)

            ' Only the card number is passed as a criterion; every other search field is Nothing
            ' or empty.
            searchResults = Me._simpleSearchService.SimpleSearch(Nothing, Nothing, String.Empty, String.Empty, String.Empty, Nothing, ebtcardno, Nothing)

            simpleSearchDataSet = _translator.Translate(Of cFamilySearchDatasetEntity)(searchResults)
            ' When no regular family has the card, both investigator categories are gathered.
            ' Those searches are not filtered by card, so the card is matched later by scanning
            ' each family's cards, and blnInvFam selects that path.
            If simpleSearchDataSet.cFamilySearchResultList.Count = 0 Then
                '##################Search for an Investigator Family########
                invFamSearchDatasets = Me._simpleSearchService.InvestigatorFamilySearch(Nothing, "STAT")
                invFamSearchResults = _translator.Translate(Of cInvestigatorFamilySearchDatasetEntity)(invFamSearchDatasets)
                investigatorFamilies.AddRange(invFamSearchResults.cInvestigatorFamilySearchList)

                invFamSearchDatasets = Me._simpleSearchService.InvestigatorFamilySearch(Nothing, "LCL")
                invFamSearchResults = _translator.Translate(Of cInvestigatorFamilySearchDatasetEntity)(invFamSearchDatasets)
                investigatorFamilies.AddRange(invFamSearchResults.cInvestigatorFamilySearchList)

                blnInvFam = True
                '########################################################
            End If

            ' An empty result from both kinds of search ends the call here, before anything is
            ' loaded into the data service.
            If investigatorFamilies.Count = 0 AndAlso simpleSearchDataSet.cFamilySearchResultList.Count = 0 Then
                MessageBox.Show("PAN " & ebtcardno.ToString() + " is not assigned to an Economic Unit.", "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If blnDataObjectAdded Then
                    _clinicServicesDataService.ClearBenefitFamilyDataset()
                End If
                selectPANRecord.familyID = -1
                Return selectPANRecord
            End If

            benId = -1
            _incFID = Nothing

            Try
                Dim oBenefitFamilyRowProxy As cBenefitFamily = Nothing
                Dim invFam As cInvestigatorFamilySearch = Nothing
                ' Each candidate family is loaded into the data service in turn, and the first
                ' benefit family of the loaded dataset is read. The first income-family card equal
                ' to the PAN wins: setting invFam breaks all three loops. If no candidate holds
                ' the card, benId stays -1, and oBenefitFamilyRowProxy and the record's dataset
                ' are left as the last family loaded.
                If blnInvFam Then
                    'rules:1- if any participants are active and certified or
                    '  active participant certified forever
                    '2- Return income family which contains highest
                    ' certification period
                    For Each oInvestigatorFamilyRowProxy In investigatorFamilies
                        Me._clinicServicesDataService.GetBenefitFamilyForCardActivities(oInvestigatorFamilyRowProxy.FFFamilyId)

                        oBenefitFamilyRowProxy = Me._clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0)
                        _benefitFamilyOnly = oBenefitFamilyRowProxy
                        ' A fresh dataset entity is built on each pass, so only the family that
                        ' matched, or the last one tried, stays attached to the record.
                        selectPANRecord.BenefitFamilyDatasetEntity = New cBenefitFamilyDatasetEntity

                        selectPANRecord.BenefitFamilyDatasetEntity.cBenefitFamilyList.Add(_benefitFamilyOnly)

                        For Each oIncomeFamilyRowProxy As cIncomeFamily In oBenefitFamilyRowProxy.cIncomeFamilyList
                            For Each oEBTCardRowProxy As cEBTCard In oIncomeFamilyRowProxy.cEBTCardList
                                If oEBTCardRowProxy.CardNr = ebtcardno Then
                                    benId = oBenefitFamilyRowProxy.FFFamilyID

                                    ' A Nothing EndDt is treated as open-ended and leaves
                                    ' IsIncFamActive unchanged. An EndDt of yesterday sets it to
                                    ' False.
                                    If Not oIncomeFamilyRowProxy.EndDt Is Nothing Then
                                        If oIncomeFamilyRowProxy.EndDt < DateTimeOffset.Now Then
                                            selectPANRecord.IsIncFamActive = False
                                        End If
                                    End If

                                    invFam = oInvestigatorFamilyRowProxy
                                    selectPANRecord.incomeFamily = oIncomeFamilyRowProxy.CloneMe
                                    selectPANRecord.EBTCard = oEBTCardRowProxy.CloneMe
                                    Exit For
                                End If

                            Next

                            If Not invFam Is Nothing Then
                                Exit For
                            End If
                        Next

                        If Not invFam Is Nothing Then
                            Exit For
                        End If
                    Next
                    ' When nothing matched, locAgencyId and clinicId keep their zero defaults, but
                    ' benId is still -1, so the call returns below before they are used.
                    If Not invFam Is Nothing Then
                        locAgencyId = invFam.FFLocalAgencyID
                        clinicId = invFam.FFClinicID

                    End If
                Else
                    ' Only the first regular search result is used; any further matches are
                    ' ignored.
                    benId = simpleSearchDataSet.cFamilySearchResultList(0).FFFamilyID
                    locAgencyId = simpleSearchDataSet.cFamilySearchResultList(0).FFLocalAgencyID
                    clinicId = simpleSearchDataSet.cFamilySearchResultList(0).FFClinicID
                    Me._clinicServicesDataService.GetBenefitFamilyForCardActivities(benId)
                    oBenefitFamilyRowProxy = Me._clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0)
                    _benefitFamilyOnly = oBenefitFamilyRowProxy
                    selectPANRecord.BenefitFamilyDatasetEntity = New cBenefitFamilyDatasetEntity

                    selectPANRecord.BenefitFamilyDatasetEntity.cBenefitFamilyList.Add(_benefitFamilyOnly)

                    For Each oIncomeFamilyRowProxy As cIncomeFamily In oBenefitFamilyRowProxy.cIncomeFamilyList
                        For Each oEBTCardRowProxy As cEBTCard In oIncomeFamilyRowProxy.cEBTCardList
                            If oEBTCardRowProxy.CardNr = ebtcardno Then
                                selectPANRecord.EBTCard = oEBTCardRowProxy.CloneMe
                                selectPANRecord.incomeFamily = oIncomeFamilyRowProxy.CloneMe
                                If Not oIncomeFamilyRowProxy.EndDt Is Nothing Then
                                    If oIncomeFamilyRowProxy.EndDt < DateTimeOffset.Now Then
                                        selectPANRecord.IsIncFamActive = False
                                    End If
                                End If

                                ' This leaves only the card loop; the outer loop keeps scanning
                                ' the remaining income families.
                                Exit For
                            End If

                        Next
                    Next
                End If

                ' On the investigator path, this is reached when no loaded family held the card.
                If benId = -1 Then
                    MessageBox.Show("PAN " & ebtcardno.ToString() + " is not assigned to an Economic Unit.", "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If blnDataObjectAdded Then
                        _clinicServicesDataService.ClearBenefitFamilyDataset()
                    End If
                    selectPANRecord.familyID = -1
                    Return selectPANRecord
                End If

                ' When access is denied, error 9556 is queued and shown. The record keeps the
                ' benefit family dataset, but familyID and the other fields below are not filled
                ' from the family.
                If Me.UserCanAccessFamily(oBenefitFamilyRowProxy.ID, locAgencyId, clinicId, String.Empty) Then
                    For Each oIncomeFamilyRowProxy As cIncomeFamily In oBenefitFamilyRowProxy.cIncomeFamilyList
                        For Each oEBTCardRowProxy As cEBTCard In oIncomeFamilyRowProxy.cEBTCardList
                            If oEBTCardRowProxy.CardNr = ebtcardno Then
                                ' The head-of-household data is filled using the ID of the income
                                ' family that holds the card.
                                Me.FillInHOHData(selectPANRecord, oBenefitFamilyRowProxy, oIncomeFamilyRowProxy.ID)
                                selectPANRecord.eWICCardNr = ebtcardno
                                selectPANRecord.householdID = oIncomeFamilyRowProxy.EconomicUnitNr
                                selectPANRecord.incFID = oIncomeFamilyRowProxy.ID
                                selectPANRecord.Agency = locAgencyId
                                selectPANRecord.Clinic = clinicId
                                selectPANRecord.familyID = oBenefitFamilyRowProxy.FFFamilyID
                                If Not oIncomeFamilyRowProxy.EndDt Is Nothing Then
                                    If oIncomeFamilyRowProxy.EndDt < DateTimeOffset.Now Then
                                        selectPANRecord.IsIncFamActive = False
                                    End If
                                End If

                                For Each oFamilyMemberRowProxy As cFamilyMember In oBenefitFamilyRowProxy.cFamilyMemberList
                                    ' Only members flagged as participants whose first participant
                                    ' entry is active are listed; other members are skipped.
                                    If oFamilyMemberRowProxy.IsParticipant AndAlso oFamilyMemberRowProxy.cParticipantList(0).IsActiveStatus Then

                                        Dim certTerm = oFamilyMemberRowProxy.cParticipantList(0).MostCurrentCertificationTermination
                                        Dim latestCertTerm = oFamilyMemberRowProxy.cParticipantList(0).LatestCertificationTermination

                                        ' The end date is chosen in this order. First, a
                                        ' not-reinstated current termination dated in the future.
                                        ' Second, a not-reinstated latest termination dated in the
                                        ' future. Third, the latest certification's saved end
                                        ' date. If none applies, the value keeps the
                                        ' DateTimeOffset default. For example, a termination
                                        ' effective next month with no reinstatement gives next
                                        ' month, even when the certification runs longer.
                                        Dim certEndDate As DateTimeOffset
                                        If Not certTerm Is Nothing AndAlso certTerm.EffectiveDt > DateTimeOffset.Now AndAlso certTerm.ReinstateDt Is Nothing Then
                                            certEndDate = certTerm.EffectiveDt
                                        ElseIf Not latestCertTerm Is Nothing AndAlso latestCertTerm.EffectiveDt > DateTimeOffset.Now AndAlso latestCertTerm.ReinstateDt Is Nothing Then
                                            certEndDate = latestCertTerm.EffectiveDt
                                        Else
                                            If Not oFamilyMemberRowProxy.cParticipantList(0).LatestCertification Is Nothing Then
                                                certEndDate = oFamilyMemberRowProxy.cParticipantList(0).LatestCertification.CertificationEndDtAsSaved
                                            End If
                                        End If

                                        Dim data As New SelectPANData.SelectPANDataParticipant(oFamilyMemberRowProxy.FirstName, oFamilyMemberRowProxy.LastName, certEndDate)

                                        selectPANRecord.particpants.Add(data)

                                    End If
                                Next

                                ' As in the regular path, this exits only the card loop, so a
                                ' later income family holding the same card would add its
                                ' participants again.
                                Exit For

                            End If
                        Next
                    Next
                Else
                    consolidatedError.Add(ErrMessSvc.GetErrorMessage(9556))
                End If
                ' Only the first queued error is displayed.
                If consolidatedError.Count > 0 Then
                    MessageBox.Show(consolidatedError(0).PublicErrorDc, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Catch ex As System.Exception
                Throw ex
            Finally
                ' Finally runs on every exit from the Try, including the early return for benId -1
                ' and any thrown exception, so the cleanup happens exactly once on these paths.
                If blnDataObjectAdded Then
                    _clinicServicesDataService.ClearBenefitFamilyDataset()
                End If
            End Try

        Else
            ' This path requires the data service to already hold at least one benefit family. An
            ' empty or missing list throws here instead of returning a -1 record.
            Dim oBenefitFamilyRowProxy As cBenefitFamily

            oBenefitFamilyRowProxy = Me._clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0)
            _benefitFamilyOnly = oBenefitFamilyRowProxy
            selectPANRecord.BenefitFamilyDatasetEntity = New cBenefitFamilyDatasetEntity

            selectPANRecord.BenefitFamilyDatasetEntity.cBenefitFamilyList.Add(_benefitFamilyOnly)
            Dim locclinic() As String
            ' LAClinicId is read as "agency-clinic". For example, "12-345" gives Agency 12 and
            ' Clinic 345. A value without a dash, or with non-numeric parts, throws at CInt or at
            ' the index.
            locclinic = oBenefitFamilyRowProxy.LAClinicId.Split("-")
            selectPANRecord.Agency = CInt(locclinic(0))       'Local Agency
            selectPANRecord.Clinic = CInt(locclinic(1))       'Clinic
            selectPANRecord.eWICCardNr = ebtcardno
            For Each oIncomeFamilyRowProxy As cIncomeFamily In oBenefitFamilyRowProxy.cIncomeFamilyList
                For Each oEBTCardRowProxy As cEBTCard In oIncomeFamilyRowProxy.cEBTCardList
                    If oEBTCardRowProxy.CardNr = ebtcardno Then
                        selectPANRecord.EBTCard = oEBTCardRowProxy.CloneMe

                        selectPANRecord.householdID = oIncomeFamilyRowProxy.EconomicUnitNr
                        selectPANRecord.incFID = oIncomeFamilyRowProxy.ID
                        ' Unlike the search path, the income family is not cloned, so changes made
                        ' through the record affect the family held by the data service.
                        selectPANRecord.incomeFamily = oIncomeFamilyRowProxy


                        If Not oIncomeFamilyRowProxy.EndDt Is Nothing Then
                            If oIncomeFamilyRowProxy.EndDt < DateTimeOffset.Now Then
                                selectPANRecord.IsIncFamActive = False
                            End If
                        End If

                        For Each oFamilyMemberRowProxy As cFamilyMember In oBenefitFamilyRowProxy.cFamilyMemberList
                            If oFamilyMemberRowProxy.IsParticipant AndAlso oFamilyMemberRowProxy.cParticipantList(0).IsActiveStatus Then

                                Dim certTerm = oFamilyMemberRowProxy.cParticipantList(0).MostCurrentCertificationTermination
                                Dim latestCertTerm = oFamilyMemberRowProxy.cParticipantList(0).LatestCertificationTermination

                                Dim certEndDate As DateTimeOffset
                                If Not certTerm Is Nothing AndAlso certTerm.EffectiveDt > DateTimeOffset.Now AndAlso certTerm.ReinstateDt Is Nothing Then
                                    certEndDate = certTerm.EffectiveDt
                                ElseIf Not latestCertTerm Is Nothing AndAlso latestCertTerm.EffectiveDt > DateTimeOffset.Now AndAlso latestCertTerm.ReinstateDt Is Nothing Then
                                    certEndDate = latestCertTerm.EffectiveDt
                                Else
                                    If Not oFamilyMemberRowProxy.cParticipantList(0).LatestCertification Is Nothing Then
                                        certEndDate = oFamilyMemberRowProxy.cParticipantList(0).LatestCertification.CertificationEndDtAsSaved
                                    End If
                                End If

                                Dim data As New SelectPANData.SelectPANDataParticipant(oFamilyMemberRowProxy.FirstName, oFamilyMemberRowProxy.LastName, certEndDate)

                                selectPANRecord.particpants.Add(data)

                            End If
                        Next

                        ' Here familyID and head-of-household data are filled after the
                        ' participants, and there is no access check and no clearing of the data
                        ' service.
                        selectPANRecord.familyID = oBenefitFamilyRowProxy.FFFamilyID
                        Me.FillInHOHData(selectPANRecord, oBenefitFamilyRowProxy, oIncomeFamilyRowProxy.ID)

                        Exit For
                    End If
                Next
            Next
        End If



        ' The search branch also ends here when the access check fails, with the error already
        ' shown and the record only partly filled.
        Return selectPANRecord
    End Function

End Class
