Imports J2BasePI
Imports JalriRa

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the plug-in as a host does: answers SettingsAction from SettingsXML (and keeps what it
''' saves), GetExchangeRate with Rate (Nothing cancels), and collects the LogMessages.
''' </summary>
Friend Class PluginHost
    ''' <summary>
    ''' One plug-in per host. The handlers added in New wire it up the way a host would.
    ''' </summary>
    Public ReadOnly Plugin As New PreProcessorPlugin
    Public SettingsXML As String
    ''' <summary>
    ''' Typed Object so that Nothing can mean cancel. 0.8 is the rate used in the worked price
    ''' examples.
    ''' </summary>
    Public Rate As Object = 0.8D
    Public ReadOnly Messages As New List(Of LogMessageEventArgs)
    ''' <summary>
    ''' A unique temp folder for each host. It is not deleted here.
    ''' </summary>
    Public ReadOnly Folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "JalriRaTests", Guid.NewGuid.ToString))

    Public Sub New(oSettings As clsPluginSettings)
        SettingsXML = oSettings?.SerializeToXML
        AddHandler Plugin.SettingsAction,
            Sub(sender, e)
                ' Load and GetExistingSettings read SettingsXML. Any other action stores
                ' e.SettingValue, so a test can see what the plug-in saved through SettingsXML or
                ' Settings.
                If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.Load OrElse e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetExistingSettings Then
                    e.SettingValue = SettingsXML
                Else
                    SettingsXML = e.SettingValue
                End If
            End Sub
        AddHandler Plugin.GetExchangeRate,
            Sub(sender, e)
                If Rate Is Nothing Then e.Cancel = True Else e.ReturnObject = Rate
            End Sub
        AddHandler Plugin.LogMessage, Sub(sender, e) Messages.Add(e)
    End Sub

    Public ReadOnly Property Settings As clsPluginSettings
        Get
            ' Parsed from SettingsXML on every read. Changing the returned object does not change
            ' SettingsXML.
            Return clsPluginSettings.DeserializeFromXML(SettingsXML)
        End Get
    End Property

    ''' <summary>Writes a file of the test into the host's folder.</summary>
    Public Function WriteFile(Name As String, ParamArray Lines() As String) As String
        Dim FilePath As String = Path.Combine(Folder.FullName, Name)
        ' Creates any subfolders named in Name before the file is written.
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        File.WriteAllLines(FilePath, Lines)
        Return FilePath
    End Function

    ''' <summary>PreProcessData on StreamReaders over FileStreams of the files given, as the host calls it.</summary>
    Public Function Import(ParamArray Files() As String) As Dictionary(Of String, XElement)
        ' Only the first two files are passed, as price list and catalogue. With one file the
        ' catalogue reader is Nothing, and any file after the second is opened but not passed.
        Dim oReaders = Files.Select(Function(f) New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read))).ToList
        Try
            Return Plugin.PreProcessData(oReaders.ElementAtOrDefault(0), oReaders.ElementAtOrDefault(1), "SUP1")
        Finally
            ' Disposed whether PreProcessData returns or throws.
            oReaders.ForEach(Sub(r) r.Dispose())
        End Try
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port. The listener is stopped again so the
        ' server can bind to that port.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
    End Function

    Public Function Warnings() As List(Of String)
        ' The texts of WARNING messages only, in the order they were logged.
        Return Messages.Where(Function(m) m.Severity = LogMessageEventArgs.enumSeverity.WARNING).Select(Function(m) m.Message).ToList
    End Function
End Class
