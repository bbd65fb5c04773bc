Imports Microsoft.Practices.CompositeUI.EventBroker

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Partial Public Class ModuleController
	Inherits TALMEBEX.Infrastructure.Interface.WorkItemController
	Implements IDisposable

	''' <summary>
	''' The Get Card Read Benefits response message returns the benefits read from the card.
	''' </summary>
	''' <remarks>
	''' <list type="bullet">
	''' <item><description>EventPublication = GetCardReadBenefits</description></item>
	''' <item><description>PublicationScope = Global</description></item>
	''' </list>
	''' </remarks>
	<EventPublication("GetCardReadBenefits", PublicationScope.Global)>
	Public Event GetCardReadBenefits As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of EDISDataDefinitions.BenefitsData))

	<EventPublication("GetCardReadBenefitList", PublicationScope.Global)>
	Public Event GetCardReadBenefitList As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of List(Of EDISDataDefinitions.BenefitsData)))

	<EventPublication("Signature Collection", PublicationScope.Global)>
	Public Event CollectSignature As EventHandler(Of System.EventArgs)

	<EventPublication("Return EBTCard Number", PublicationScope.Global)>
	Public Event ReturnCardNumber As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of String))
	<EventPublication("ReplacementEUNumber", PublicationScope.Global)>
	Public Event GetReplacementEUNumber As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of String))
	<EventPublication("SaveFamilyRequest", PublicationScope.Global)>
	Public Event SaveFamilyRequest As EventHandler(Of System.EventArgs)

	'Added lock and unlock mouse events so we can disable all monitor mice while
	' still allowing the pin pad mouse to move.  We don't want customers
	' touching the monitor during EBT card processing.
	<EventPublication("LockMouse", PublicationScope.Global)>
	Public Event OnLockMouse As EventHandler(Of System.EventArgs)
	<EventPublication("UnlockMouse", PublicationScope.Global)>
	Public Event OnUnLockMouse As EventHandler(Of System.EventArgs)
	<EventPublication("TempUnlockMouse", PublicationScope.Global)>
	Public Event OnTempUnLockMouse As EventHandler(Of System.EventArgs)
	<EventPublication("TempRelockMouse", PublicationScope.Global)>
	Public Event OnTempReLockMouse As EventHandler(Of System.EventArgs)

	<EventPublication("CardStatusNumber", PublicationScope.Global)>
	Public Event OnCardStatusNumber As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Integer))
	<EventPublication("MagStripePANRead", PublicationScope.Global)>
	Public Event OnMagStripePANRead As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Decimal))

	<EventPublication("ShowMessages", PublicationScope.Global)>
	Public Event SendMessages As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of TALMEBEX.ErrorMessageController.Interface.BusinessEntities.cErrorMessage)))

	'dts0100000034 - added to support Certify Client Benefits
	<EventPublication("OnValidateBenefits", PublicationScope.Global)>
	Public Event ValidateBenefits As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cBenefitFamilyDatasetEntity, Decimal, String))


	Public Overrides Sub Run()

		Me.RegisterEntityTranslators()
		Me.AddServices()

		Me.ExtendMenu()
		Me.ExtendToolStrip()
		Me.AddViews()

		' The user ID is read once at startup and kept for the life of the controller.
		Me._userID = Me.GetUserID()

		'get system online parameter to determine useEmulator or MPICS2 
		Dim sysCharVal As cSystemParameter = Me._sysParamService.GetSystemParameter("System.RunOnlineEBTMode")

		' Emulator mode is the default. Only a RunOnlineEBTMode value of exactly "PROD" keeps
		' the online path; a missing parameter or a blank or whitespace value counts as not "PROD".
		If (Not String.IsNullOrWhiteSpace(sysCharVal?.CharacterValue)) Then
			If (sysCharVal.CharacterValue <> "PROD") Then
				Me._useEmulator = True
			End If
		Else
			Me._useEmulator = True
		End If

		' These defaults stay in force when the matching parameter is not found: 3 retries, an
		' empty web service address and no delivery host.
		Me._retryCount = 3
		Me._urlParam = String.Empty
		Me._emulatorSubDir = String.Empty

		If Me._sysParamService.GetSystemParameter("EBT.EBTMessageTimeoutRetries") IsNot Nothing Then
			Me._retryCount = Me._sysParamService.GetSystemParameter("EBT.EBTMessageTimeoutRetries").IntegerValue.Value
		End If

		If Me._sysParamService.GetSystemParameter("System.EBT.Online.WebService") IsNot Nothing Then
			Me._urlParam = Me._sysParamService.GetSystemParameter("System.EBT.Online.WebService").CharacterValue.Trim
		End If

		If Me._sysParamService.GetSystemParameter("EBT.EBTDeliveryHost") IsNot Nothing Then
			Me._emulatorSubDir = Me._sysParamService.GetSystemParameter("EBT.EBTDeliveryHost").CharacterValue.Trim.ToUpper
		End If

		Me._canChangePIN = False
		' PIN change is allowed only when the parameter is exactly "Yes". Any other value,
		' such as "No" or "yes", or no parameter at all, leaves it False.
		If (Me._sysParamService.GetSystemParameter("System.EBT.Online.StateUsesChangePIN")?.CharacterValue = "Yes") Then
			Me._canChangePIN = True
		End If

		' A failed PIN pad interop construction does not stop startup. The service is left as
		' Nothing, so every later use must check for Nothing first.
		Try
			Me._pinPadsvc = New BB.Core.Libraries.Services.Interop
		Catch ex As Exception
			Me._pinPadsvc = Nothing
		End Try

	End Sub

	Private Sub AddServices()

	End Sub

	Private Sub ExtendMenu()

	End Sub


	Private Sub ExtendToolStrip()

	End Sub


	Private Sub AddViews()
	End Sub

	''' <summary>
	''' Nothing happens while no EDIS instance is held. A dunsel terminal has its reference
	''' dropped before the service is asked to reinitialize, so the old instance is not reused.
	''' </summary>
	Private Sub CheckForEDISReset()
		If (Not Me._edis Is Nothing) Then
			If (Me._edis.IsTerminalDunsel()) Then
				Me._edis = Nothing

				Me._edisService.InitializeEDIS(True)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns True only for a card that exists and is not active. A Nothing card returns
	''' False, so no hot card notice is raised for it.
	''' </summary>
	Private Function CheckForInactiveHotCard(ByVal card As cEBTCard) As Boolean
		Dim result As Boolean = False 'Assume we dont need to notify devices to Hot Card

		If (Not card Is Nothing) Then
			If Not (card.IsAnActiveCard) Then
				result = True
			End If
		End If

		Return result

	End Function

End Class
