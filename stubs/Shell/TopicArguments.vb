' Stand-in for the host shell: builds the event arguments that the shell's other modules pass with
' each topic, from plain command-line values and the host data files.
Imports EDISDataDefinitions
Imports Host
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Interface

Namespace Shell

    ''' <summary>
    ''' The event arguments of each topic the module subscribes to. A family is given by its family
    ''' number (the benefit family's FFFamilyID), loaded through the clinic data service as the
    ''' family screen loads it; the shell takes its first economic unit and its current clinic.
    ''' </summary>
    Public Class TopicArguments

        ''' <summary>Every topic the module subscribes to, with the arguments the shell takes for it.</summary>
        Public Shared ReadOnly Usage As New Dictionary(Of String, String) From {
            {"CardBenefitInquiry", ""}, {"CardBalanceCorrection", ""}, {"CardChangePIN", ""},
            {"CardDiagnostics", ""}, {"CardForgottenPIN", ""}, {"CardPrintBenefits", ""},
            {"CardTerminalCheck", ""}, {"CardUnlock", ""},
            {"CardSetup", "<familyID>"},
            {"HotCard", "<familyID> <reasonCode> [effectiveDate]"},
            {"CardReplaceSetup", "<familyID> <hotCardReasonCode>"},
            {"CardReinstate", "<familyID>"},
            {"ReadBenefitsFromCard", "<PAN> <True|False: current period only>"},
            {"WriteBenefitsToCard", "<familyID> <PAN> <benefitsFile>"},
            {"GetCardStatus", "<PAN>"},
            {"CardBenefitInquiryOnine", ""}, {"CardBalanceCorrectionOnline", ""}, {"CardChangePINOnline", ""},
            {"CardUnlockOnline", ""}, {"CardPrintBenefitsOnline", ""},
            {"PrintJustIssuedBenefitsOnline", "<PAN> <benefitsFile>"},
            {"CardSetupOnline", "<familyID>"},
            {"HotCardOnline", "<familyID> <reasonCode> [effectiveDate]"},
            {"CardReplaceSetupOnline", "<familyID> <reasonCode>"},
            {"UpdateEBA", "<familyID>"},
            {"ResendBenefits", "<familyID>"},
            {"ReadBenefits", "<familyID> <PAN> <True|False: current benefits only>"},
            {"UpdateBenefits", "<familyID> <PAN> <benefitsFile> <actionCode>"},
            {"GetMagStripePAN", ""},
            {"GetCardHoldersAndCards", "<familyID>"}}

        Private ReadOnly _dataService As IClinicServicesDataModuleService

        Public Sub New(ByVal rootWorkItem As WorkItem)
            _dataService = rootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True)
        End Sub

        ''' <summary>The event arguments of a topic from its command-line values.</summary>
        Public Function Build(ByVal topic As String, ByVal args As String()) As EventArgs
            Select Case topic
                Case "CardSetup", "CardReinstate", "CardSetupOnline"
                    Return New EventArgs(Of cIncomeFamily, cFamilyClinic)(Family(args(0)), _dataService.BenefitFamily.CurrentFamilyClinic)
                Case "CardReplaceSetup"
                    Return New EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer)(Family(args(0)), _dataService.BenefitFamily.CurrentFamilyClinic, 0, CInt(args(1)))
                Case "CardReplaceSetupOnline"
                    Return New EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, String)(Family(args(0)), _dataService.BenefitFamily.CurrentFamilyClinic, 0, args(1))
                Case "HotCard"
                    Return New EventArgs(Of Boolean, Integer, DateTimeOffset, cIncomeFamily)(False, CInt(args(1)), EffectiveDate(args), Family(args(0)))
                Case "HotCardOnline"
                    Return New EventArgs(Of Boolean, String, DateTimeOffset, cIncomeFamily)(False, args(1), EffectiveDate(args), Family(args(0)))
                Case "ReadBenefitsFromCard"
                    Return New EventArgs(Of String, Boolean)(args(0), Boolean.Parse(args(1)))
                Case "WriteBenefitsToCard"
                    Return New EventArgs(Of String, List(Of Boolean), List(Of BenefitsData), cIncomeFamily, cFamilyClinic)(
                        args(1), New List(Of Boolean) From {False, False}, Benefits(args(2)), Family(args(0)), _dataService.BenefitFamily.CurrentFamilyClinic)
                Case "GetCardStatus"
                    Return New EventArgs(Of String)(args(0))
                Case "PrintJustIssuedBenefitsOnline"
                    Return New EventArgs(Of String, List(Of BenefitsData))(args(0), Benefits(args(1)))
                Case "UpdateEBA"
                    Dim incomeFamilyID As Guid = Family(args(0)).ID
                    Return New EventArgs(Of cBenefitFamily, Guid)(_dataService.BenefitFamily, incomeFamilyID)
                Case "ResendBenefits"
                    Return New EventArgs(Of Guid, Long)(Family(args(0)).ID, 0)
                Case "ReadBenefits"
                    Dim incomeFamily As cIncomeFamily = Family(args(0))
                    Return New EventArgs(Of Long, cIncomeFamily, String, Boolean)(incomeFamily.EconomicUnitNr, incomeFamily, args(1), Boolean.Parse(args(2)))
                Case "UpdateBenefits"
                    Return New EventArgs(Of Long, cBenefitFamily, String, List(Of BenefitsData), String)(
                        Family(args(0)).EconomicUnitNr, _dataService.BenefitFamily, args(1), Benefits(args(2)), args(3))
                Case "GetCardHoldersAndCards"
                    Return New EventArgs(Of Guid)(Family(args(0)).ID)
                Case Else
                    Return EventArgs.Empty
            End Select
        End Function

        ''' <summary>Loads the benefit family and returns its first economic unit.</summary>
        Private Function Family(ByVal familyID As String) As cIncomeFamily
            _dataService.GetBenefitFamilyForCardActivities(CLng(familyID))
            Return _dataService.BenefitFamily.cIncomeFamilyList(0)
        End Function

        ''' <summary>The benefits in a file of BenefitsData elements (a name in the data folder, or a path).</summary>
        Private Shared Function Benefits(ByVal fileName As String) As List(Of BenefitsData)
            Return HostData.Load(Of BenefitsData)(fileName, "BenefitsData")
        End Function

        ''' <summary>The third value when given, else now.</summary>
        Private Shared Function EffectiveDate(ByVal args As String()) As DateTimeOffset
            Return If(args.Length > 2, DateTimeOffset.Parse(args(2), Globalization.CultureInfo.InvariantCulture), DateTimeOffset.Now)
        End Function

    End Class

End Namespace
