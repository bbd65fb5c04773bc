' Decides whether an economic unit still has unsent benefits, shows the related messages, and
' picks the most recent online benefit for each benefit start date. DoesEUHaveUnsentBenefits
' raises ValidateBenefits and turns the status that handlers return into a Boolean, setting the
' shared _readCardAgain flag when that Boolean is False. GetMostRecentBenefits reads the shared
' _onlineBenefits list, so that list must be filled before it is called. It matches each start
' date against the issuance and adjustment numbers that GetUniqueBenefitID collects from the
' family's EBT cards. The Dispose pair follows the standard IDisposable pattern around
' disposedValue.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.EBTCardReader.Interface
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface

Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.Services.SystemAdmin
Imports TALMEBEX.EBTHostController.Interface
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities


Imports TALMEBEX.EDIS.Interface
Imports TALMEBEX.EDIS.ServiceProxy

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

    'Have we already tried the emulator
    ' do we have to read the card again

    Private Function DoesEUHaveUnsentBenefits(ByVal pANNumber As Decimal, ByVal benefitFamilyDatasetEntity As cBenefitFamilyDatasetEntity) As Boolean
        ' The status starts as Nothing and goes in as the event's third value; it is read back
        ' from e.Third, so it changes only if a handler sets it there.
        Dim BenefitsStatus As String = Nothing
        Dim myErrorMessageService As IErrorMessageService = Me.WorkItem.Services.Get(Of IErrorMessageService)(True)

        Dim result As Boolean = False
        Dim e As EventArgs(Of cBenefitFamilyDatasetEntity, Decimal, String) = New EventArgs(Of cBenefitFamilyDatasetEntity, Decimal, String)(benefitFamilyDatasetEntity, pANNumber, BenefitsStatus)
        ' With no subscribers the event does nothing, e.Third stays Nothing, and the method
        ' returns False.
        RaiseEvent ValidateBenefits(Me, e)
        BenefitsStatus = e.Third
        ' Mapping: "NotValidated", "NotValidatedBenefitsSave" and "NotValidatedStructureSave"
        ' return True with an error box, and "PreviouslyNotValidated" returns True with no box.
        ' The two "Validated…Fixed" statuses return False with an information box, and any other
        ' string returns False silently.
        If (BenefitsStatus IsNot Nothing) Then
            If BenefitsStatus.IsEqual("NotValidated") Then
                result = True
                MessageBox.Show(myErrorMessageService.GetErrorMessage(9600).PublicErrorDc, "Pending Benefits", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf BenefitsStatus.IsEqual("ValidatedBenefitsFixed") Then
                result = False
                MessageBox.Show(myErrorMessageService.GetErrorMessage(9610).PublicErrorDc, "Pending Benefits", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf BenefitsStatus.IsEqual("ValidatedStructureFixed") Then
                result = False
                MessageBox.Show(myErrorMessageService.GetErrorMessage(9611).PublicErrorDc, "Pending Benefits", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf BenefitsStatus.IsEqual("NotValidatedBenefitsSave") Then
                result = True
                MessageBox.Show(myErrorMessageService.GetErrorMessage(9612).PublicErrorDc, "Pending Benefits", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf BenefitsStatus.IsEqual("NotValidatedStructureSave") Then
                result = True
                MessageBox.Show(myErrorMessageService.GetErrorMessage(9613).PublicErrorDc, "Pending Benefits", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf BenefitsStatus.IsEqual("PreviouslyNotValidated") Then
                result = True
            End If
        End If
        ' Every False outcome sets _readCardAgain, including a Nothing or unrecognised status; a
        ' True outcome leaves the flag as it was.
        If (result = False) Then _readCardAgain = True

        Return result
    End Function


    Private Sub ShowInactiveEUMessage()
        Dim myErrorMessageService As IErrorMessageService = Me.WorkItem.Services.Get(Of IErrorMessageService)(True)
        Dim myErrorMessage = myErrorMessageService.GetErrorMessage(10139)
        ' The shown text is the public error code, a space, then the public description.
        MessageBox.Show(myErrorMessage.PublicErrorCd.ToString() + " " + myErrorMessage.PublicErrorDc, "Economic Unit is Inactive", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub ShowHotCardMessage(ByVal functionalArea As String)
        Dim sHotCardMessage As String = "Card is deactivated. {0} is not allowed"
        ' functionalArea fills the {0} placeholder and is also used as the message box caption.
        sHotCardMessage = String.Format(sHotCardMessage, functionalArea)
        DisplayStatus(sHotCardMessage)
        ' DoEvents lets the status text paint before the modal box blocks the UI thread.
        Application.DoEvents()
        MessageBox.Show(sHotCardMessage, functionalArea, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub


    ''' <summary>
    ''' fdtu is compared with the date part of each food's first-use date. The returned list may
    ''' contain repeats.
    ''' </summary>
    Private Function GetUniqueBenefitID(ByVal fdtu As Date, ByVal incF As cIncomeFamily) As List(Of Long)
        Dim result As New List(Of Long)
        Dim issList As New List(Of cEBTIssuance)
        Dim adjList As New List(Of cEBTAdjustmentTransaction)
        ' Issuances and adjustments are pooled from every card in the family, so numbers from any
        ' card can match.
        For Each ccard In incF.cEBTCardList
            issList.AddRange(ccard.cEBTIssuanceList)
            adjList.AddRange(ccard.cEBTAdjustmentTransactionList)
        Next

        ' The numbers of the issuances and adjustments with a food whose first use is fdtu (the
        ' period's start). Issuance numbers are ordered newest first by full time. A unique
        ' issuance number repeats once per issued food row, which only matters to callers that
        ' count rather than test with Contains.
        Dim iss As IEnumerable(Of Long) = issList.
            SelectMany(Function(t) t.cEBTIssuedFoodList, Function(t, f) _
           New With {Key .t = t, Key .f = f}).
           SelectMany(Function(t) t.t.cEBTUniqueIssuanceList, Function(t, u) _
           New With {Key .wl = t, Key .u = u}).
           Where(Function(t) t.wl.f.FirstUseDtAsSaved.Date = fdtu).
           OrderByDescending(Function(t) t.wl.t.IssueDtAsSaved).
           Select(Function(t) t.u.UniqueIssuanceNr).ToList()
        result.AddRange(iss)


        ' Adjustment numbers follow all issuance numbers. They sort by date only, so same-day
        ' adjustments keep no time order. A Nothing FirstUseDt or TransactionDtAsSaved throws.
        Dim adj As IEnumerable(Of Long) = adjList.
            SelectMany(Function(t) t.cEBTAdjustmentFoodList, Function(t, f) _
           New With {Key .t = t, Key .f = f}).
            Where(Function(t) t.f.FirstUseDt.Value.Date = fdtu).
            OrderByDescending(Function(t) t.t.TransactionDtAsSaved.Value.Date).
            Select(Function(t) Convert.ToInt64(t.t.UniqueNr)).ToList()
        result.AddRange(adj)

        Return result
    End Function

    Private Function GetMostRecentBenefits(ByVal incF As cIncomeFamily) As List(Of EDISDataDefinitions.BenefitsData)
        Dim result As New List(Of EDISDataDefinitions.BenefitsData)

        ' With the emulator, every online benefit is kept and no per-date matching is done.
        If _useEmulator Then
            result = _onlineBenefits
        Else
            ' Distinct start dates are kept in first-seen order; Date.Parse uses the current
            ' culture and throws on an unparsable StartDate.
            Dim dates As New List(Of DateTime)
            For Each benefit As EDISDataDefinitions.BenefitsData In _onlineBenefits
                If (Not dates.Contains(Date.Parse(benefit.StartDate).Date)) Then
                    dates.Add(Date.Parse(benefit.StartDate).Date)
                End If
            Next
            For Each dt As DateTime In dates
                ' For example, three online benefits spread over two start dates give at most two
                ' results: one per date whose IssuingSiteID is among that date's numbers. A date
                ' with no match adds nothing.
                Dim uniqueBenefitIDs As List(Of Long) = GetUniqueBenefitID(dt, incF)
                ' FirstOrDefault takes the first match in _onlineBenefits order, not in the order
                ' of uniqueBenefitIDs. With And rather than AndAlso, IssuingSiteID (the unique benefit ID)
                ' is converted for every benefit, even when the dates differ.
                Dim recentbenefit = _onlineBenefits.Where(Function(b) Date.Parse(b.StartDate).Date = dt.Date And uniqueBenefitIDs.Contains(Convert.ToInt64(b.IssuingSiteID))).Select(Function(b) b).FirstOrDefault()

                'Get Most Recent benefit for the respective date
                If Not recentbenefit Is Nothing Then
                    result.Add(recentbenefit)
                End If
            Next
        End If

        ' The final order is the reverse of BenefitsDateComparer's order. In the emulator branch,
        ' result is the same list object as _onlineBenefits, so that list is reordered in place.
        result.Sort(New BenefitsDateComparer)
        result.Reverse()

        Return result
    End Function

    Private ReadOnly Property PeriodStartDay() As Integer

        Get

            ' Defaults to 1. Only a "ROLLING" cycle with at least one benefit family replaces it.
            Dim periodDay As Integer = 1
            '* Only ROLLING uses periodStartDay
            If Me.FoodIssuanceCycle.IsEqual("ROLLING") Then
                If Not _clinicServicesDataService.BenefitFamilyDatasetEntity Is Nothing AndAlso _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList.Count > 0 Then
                    ' Only the first benefit family's floating day is used.
                    periodDay = _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0).FamilyFloatingDayToUse
                End If
            End If
            Return periodDay
        End Get
    End Property

    ''' <summary>
    ''' Each benefit is passed through its Clone, and the results go into a new ClientList in the
    ''' same order as the input.
    ''' </summary>
    Private Function ReplicateBenefits(ByVal benefits As List(Of EDISDataDefinitions.BenefitsData)) As ClientList(Of EDISDataDefinitions.BenefitsData)
        Dim result As New ClientList(Of EDISDataDefinitions.BenefitsData)

        For Each benefit As EDISDataDefinitions.BenefitsData In benefits
            Dim newBenefit As EDISDataDefinitions.BenefitsData = benefit.Clone
            result.Add(newBenefit)
        Next
        Return result
    End Function

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Later calls skip the disposing branch because disposedValue is set at the end of the
        ' first call.
        If Not Me.disposedValue Then
            If disposing Then
                '* Dispose other objects here
            End If
        End If

        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Suppressing finalization tells the runtime not to run a finalizer for this instance once
        ' Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub
End Class
