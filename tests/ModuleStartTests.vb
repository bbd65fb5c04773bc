Imports Shell
Imports TALMEBEX.EBTCardReader
Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects
Imports Xunit

''' <summary>The shell loads the module, which builds its controller and runs it.</summary>
Public Class ModuleStartTests

    <Fact>
    Public Sub LoadBuildsTheControllerAndRunsIt()
        Dim host As New ShellHost()
        Dim root = host.Start()

        Dim moduleWorkItem = root.WorkItems.Values.OfType(Of ControlledWorkItem(Of ModuleController))().Single()
        Assert.NotNull(moduleWorkItem.Controller)
        ' Every job's topic reaches the controller.
        For Each topic As String In TopicArguments.Usage.Keys
            Assert.Equal(1, root.EventTopics(topic).SubscriptionCount)
        Next
        ' Run registered the module's entity translators.
        Dim translator = root.Services.Get(Of IEntityTranslatorService)(True)
        Assert.IsType(Of EBTMessageLogDatasetEntity)(translator.Translate(Of EBTMessageLogDatasetEntity)(New cEBTMessageLogDatasetEntity()))
    End Sub

    ''' <summary>A system parameter that is not set leaves its default, and the module starts.</summary>
    <Theory>
    <InlineData("System.RunOnlineEBTMode")>
    <InlineData("EBT.EBTDeliveryHost")>
    <InlineData("System.EBT.Online.StateUsesChangePIN")>
    Public Sub TheModuleStartsWithoutAnOptionalParameter(ByVal parameter As String)
        Using run As New JobRun(parameter)
            Assert.StartsWith("10102 ", run.Fire("CardTerminalCheck", EventArgs.Empty).Last())
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheReaderPromptDoesNothing()
        Using run As New JobRun()
            Assert.StartsWith("10101 ", run.Fire("CardTerminalCheck", EventArgs.Empty, DialogResult.Cancel).Single())
            Assert.Empty(run.Host.Published)
        End Using
    End Sub

End Class
