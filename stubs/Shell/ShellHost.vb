' Stand-in for the host shell (the smart-client shell that loads this module): the root work item
' with the services of the shell's other modules, the "ModalWindows" workspace, the module loaded
' into it, and a listener that records and prints every event the module publishes.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Host
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.WinForms
Imports TALMEBEX.CardReaderTextController.Interface.Services
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.EBTCardReader
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.ErrorLogController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.LoginController.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.SystemAdminProxyService
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.UIOutputImageController.Interface.Services
Imports TALMEBEX.UserController.Interface.Services

Namespace Shell

    ''' <summary>
    ''' The host shell's part for the module: builds the root work item, loads the module into it,
    ''' fires topics and keeps every event the module publishes.
    ''' </summary>
    Public Class ShellHost

        ''' <summary>The topics the module publishes.</summary>
        Public Shared ReadOnly PublishedTopics As String() = {
            "CardReaderTransactionSuccess", "CardStatusNumber", "ClearCardBenefits", "GetCardNumber",
            "GetCardReadBenefitList", "GetCardReadBenefits", "LoadCardBenefitsBoard", "LockMouse",
            "MagStripePANRead", "OnValidateBenefits", "OnlineCardTransactionResult", "ReplacementEUNumber",
            "Return EBTCard Number", "SaveFamilyRequest", "ShowCardBenefits", "ShowMessages",
            "Signature Collection", "StatusUpdate", "StatusUpdateWithLock", "TempRelockMouse",
            "TempUnlockMouse", "UnlockMouse"}

        Private _rootWorkItem As WorkItem
        Private ReadOnly _published As New List(Of PublishedEvent)

#Region "Properties"
        Public ReadOnly Property RootWorkItem() As WorkItem
            Get
                Return _rootWorkItem
            End Get
        End Property

        ''' <summary>The events the module has published, in order.</summary>
        Public ReadOnly Property Published() As List(Of PublishedEvent)
            Get
                Return _published
            End Get
        End Property
#End Region

#Region "Start and fire"
        ''' <summary>
        ''' Builds the root work item on this thread (which becomes the user-interface thread of
        ''' the module's subscriptions), adds the host services and the "ModalWindows" workspace,
        ''' listens to the module's topics, puts the emulator's reply files in the working
        ''' directory and loads the module.
        ''' </summary>
        Public Function Start() As WorkItem
            If SynchronizationContext.Current Is Nothing Then
                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            End If
            _rootWorkItem = New WorkItem()
            AddServices()
            _rootWorkItem.Workspaces.Add(New WindowWorkspace(), "ModalWindows")
            Dim handler As MethodInfo = GetType(TopicListener).GetMethod("OnEvent")
            For Each topic As String In PublishedTopics
                _rootWorkItem.EventTopics(topic).AddSubscription(New TopicListener(Me, topic), handler, ThreadOption.Publisher)
            Next
            CopyEmulatorFiles()
            DirectCast(_rootWorkItem.BuildNew(GetType(ModuleInitializer)), ModuleInitializer).Load()
            Return _rootWorkItem
        End Function

        ''' <summary>
        ''' Fires a topic to every work item, as the shell's other modules do. The family screen
        ''' that fires GetCardHoldersAndCards saves the open family after it, with any card the
        ''' module made hot.
        ''' </summary>
        Public Sub Fire(ByVal topic As String, ByVal e As EventArgs)
            _rootWorkItem.EventTopics(topic).Fire(Me, e, Nothing, PublicationScope.Global)
            If topic = "GetCardHoldersAndCards" Then SaveFamily()
        End Sub

        ''' <summary>Saves the family open in the clinic data module, as the family screen's save does.</summary>
        Private Sub SaveFamily()
            _rootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).SaveBenefitFamily()
        End Sub

        ''' <summary>The services of the shell's other modules, each registered as its interface.</summary>
        Private Sub AddServices()
            With _rootWorkItem.Services
                .AddNew(Of SystemParameterService, ISystemParameterService)()
                .AddNew(Of ErrorMessageService, IErrorMessageService)()
                .AddNew(Of ErrorLogService, IErrorLogService)()
                .AddNew(Of CodeService, ICodeService)()
                .AddNew(Of LoginService, ILoginService)()
                .AddNew(Of UserService, IUserService)()
                .AddNew(Of SecurityService, ISecurityService)()
                .AddNew(Of LocalAgencyService, ILocalAgencyService)()
                .AddNew(Of CardReaderTextService, ICardReaderTextService)()
                .AddNew(Of FoodRuleService, IFoodRuleService)()
                .AddNew(Of UIOutputImageService, IUIOutputImageService)()
                .AddNew(Of ClinicServicesDataModuleService, IClinicServicesDataModuleService)()
                .AddNew(Of ClinicProxyService, IClinicProxyService)()
                .AddNew(Of SystemAdminProxyService, ISystemAdminProxyService)()
                .AddNew(Of EDISService, IEDISService)()
                .AddNew(Of EBTHostService, IEBTHostService)()
                .AddNew(Of EntityTranslatorService, IEntityTranslatorService)()
            End With
            ' The clinic services module registers the translators of its family searches.
            With _rootWorkItem.Services.Get(Of IEntityTranslatorService)(True)
                .RegisterEntityTranslator(New TALMEBEX.ClinicServices.SimpleSearch.EntityTranslators.FamilySearchDatasetTranslator())
                .RegisterEntityTranslator(New TALMEBEX.ClinicServices.InvestigatorFamily.EntityTranslators.InvestigatorFamilySearchDatasetTranslator())
            End With
        End Sub

        ''' <summary>
        ''' Copies data/emulator/&lt;HOST&gt;/*.xml to the file names the module's emulator opens,
        ''' c:\MPSCWIC\&lt;HOST&gt;\&lt;Name&gt;.xml; under Mono such a name is one file in the working
        ''' directory.
        ''' </summary>
        Private Sub CopyEmulatorFiles()
            Dim emulatorFolder As String = HostData.FilePath("emulator")
            If Not Directory.Exists(emulatorFolder) Then Return
            For Each hostFolder As String In Directory.GetDirectories(emulatorFolder)
                For Each reply As String In Directory.GetFiles(hostFolder, "*.xml")
                    File.Copy(reply, "c:\MPSCWIC\" & Path.GetFileName(hostFolder) & "\" & Path.GetFileName(reply), True)
                Next
            Next
        End Sub
#End Region

#Region "Published events"
        ''' <summary>Subscribes to one topic for the shell.</summary>
        Private Class TopicListener
            Private ReadOnly _host As ShellHost
            Private ReadOnly _topic As String

            Public Sub New(ByVal host As ShellHost, ByVal topic As String)
                _host = host
                _topic = topic
            End Sub

            Public Sub OnEvent(ByVal sender As Object, ByVal e As EventArgs)
                _host._published.Add(New PublishedEvent(_topic, e))
                Console.WriteLine("Published " & _topic & Describe(e))
                ' The family module saves the loaded family when the module asks it to.
                If _topic = "SaveFamilyRequest" Then _host.SaveFamily()
            End Sub
        End Class

        ''' <summary>
        ''' The values an event carries (Data, First, Second...) as text: ": Name=value, ...", or
        ''' nothing for plain event arguments.
        ''' </summary>
        Public Shared Function Describe(ByVal e As EventArgs) As String
            Dim values As String = DescribeProperties(e, 0)
            Return If(values.Length = 0, String.Empty, ": " & values)
        End Function

        Private Shared Function DescribeProperties(ByVal value As Object, ByVal depth As Integer) As String
            Dim parts As New List(Of String)
            For Each prop As PropertyInfo In value.GetType().GetProperties()
                If prop.GetIndexParameters().Length > 0 Then Continue For
                Dim text As String
                Try
                    text = DescribeValue(prop.GetValue(value, Nothing), depth)
                Catch ex As TargetInvocationException
                    text = ex.InnerException.GetType().Name
                End Try
                parts.Add(prop.Name & "=" & text)
            Next
            Return String.Join(", ", parts)
        End Function

        ''' <summary>
        ''' A value as text: lists item by item, objects with their properties three levels deep (a
        ''' list's items at the list's level), so a benefit period shows its foods.
        ''' </summary>
        Private Shared Function DescribeValue(ByVal value As Object, ByVal depth As Integer) As String
            If value Is Nothing Then Return "Nothing"
            If TypeOf value Is String OrElse value.GetType().IsValueType Then Return value.ToString()
            If TypeOf value Is IEnumerable Then
                Return "[" & String.Join(", ", DirectCast(value, IEnumerable).Cast(Of Object)().Select(Function(item) DescribeValue(item, depth))) & "]"
            End If
            If depth > 2 Then Return value.GetType().Name
            Return value.GetType().Name & " {" & DescribeProperties(value, depth + 1) & "}"
        End Function
#End Region

    End Class

    ''' <summary>One event the module published: its topic and its arguments.</summary>
    Public Class PublishedEvent
        Public Sub New(ByVal topic As String, ByVal e As EventArgs)
            Me.Topic = topic
            Me.Args = e
        End Sub

        Public ReadOnly Property Topic() As String
        Public ReadOnly Property Args() As EventArgs
    End Class

End Namespace
