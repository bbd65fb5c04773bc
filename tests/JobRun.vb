Imports System.IO
Imports System.Xml.Linq
Imports Host
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.Services
Imports Shell

''' <summary>
''' One job run as the shell runs it, on a fresh copy of the data folder (the jobs write the card
''' file and the emulator reads its replies from the working directory): system parameters may be
''' set first, then the shell is started over the copy.
''' </summary>
Public Class JobRun
    Implements IDisposable

    Private ReadOnly _folder As String
    Private ReadOnly _host As New ShellHost()
    Private ReadOnly _previousDirectory As String = Environment.CurrentDirectory

    ''' <summary>Starts the shell; each parameter is "Name=CharacterValue", or "Name" alone to leave it out.</summary>
    Public Sub New(ByVal ParamArray parameters As String())
        _folder = Path.Combine(Path.GetTempPath(), "ebt-" & Guid.NewGuid().ToString("N"))
        Dim source As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(_folder, file.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        If parameters.Length > 0 Then
            Dim doc As XElement = XElement.Load(DataFile("parameters.xml"))
            For Each setting As String In parameters
                If Not setting.Contains("="c) Then
                    doc.Elements("parameter").Single(Function(p) p.@Name = setting).Remove()
                    Continue For
                End If
                Dim name As String = setting.Substring(0, setting.IndexOf("="c))
                doc.Elements("parameter").Single(Function(p) p.@Name = name).SetAttributeValue("CharacterValue", setting.Substring(name.Length + 1))
            Next
            doc.Save(DataFile("parameters.xml"))
        End If
        HostData.Folder = _folder
        Environment.SetEnvironmentVariable("EBT_HOST_DATA", _folder)
        Environment.CurrentDirectory = _folder
        _host.Start()
    End Sub

    Public ReadOnly Property Host() As ShellHost
        Get
            Return _host
        End Get
    End Property

    ''' <summary>The path of a file in this run's data folder.</summary>
    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    ''' <summary>
    ''' Fires the topic and answers its message boxes in turn (the first button where no answer is
    ''' left); returns the texts of the message boxes shown.
    ''' </summary>
    Public Function Fire(ByVal topic As String, ByVal e As EventArgs, ByVal ParamArray answers As DialogResult()) As List(Of String)
        Using boxes As New MessageBoxAnswerer(answers)
            _host.Fire(topic, e)
            Return boxes.Texts
        End Using
    End Function

    ''' <summary>The arguments of each event published on that topic.</summary>
    Public Function Published(ByVal topic As String) As List(Of EventArgs)
        Return _host.Published.Where(Function(p) p.Topic = topic).Select(Function(p) p.Args).ToList()
    End Function

    ''' <summary>The topic's event arguments as the shell builds them from its command line.</summary>
    Public Function Arguments(ByVal topic As String, ByVal ParamArray values As String()) As EventArgs
        Return New TopicArguments(_host.RootWorkItem).Build(topic, values)
    End Function

    ''' <summary>What the clinic data stand-in saved in this run.</summary>
    Public Function SavedRecords() As List(Of String)
        Return DirectCast(_host.RootWorkItem.Services.Get(Of IClinicServicesDataModuleService)(True), ClinicServicesDataModuleService).SavedRecords
    End Function

    ''' <summary>What the EBT host stand-in changed in this run.</summary>
    Public Function HostChanges() As List(Of String)
        Return DirectCast(_host.RootWorkItem.Services.Get(Of IEBTHostService)(True), EBTHostService).Changes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _previousDirectory
        HostData.Folder = Nothing
        Environment.SetEnvironmentVariable("EBT_HOST_DATA", Nothing)
        Directory.Delete(_folder, True)
    End Sub

End Class
