''' <summary>PreProcessData(Nothing, Nothing, ...) reads the price list and catalogue from the settings' FTPDirectory.</summary>
Public Class SourceTests
    ''' <summary>Settings of the Acme calculation whose source is stock.csv and catalogue.csv in Directory.</summary>
    Friend Shared Function SourceSettings(Directory As String) As String
        ' The Acme calculation with the FTP fields pointing at Directory. The user name and
        ' password are the login the FTP test below starts its server with.
        Dim oSettings = StockImportTests.NewSettings(StockImportTests.AcmeCalculation())
        oSettings.FTPDirectory = Directory
        oSettings.FTPFileName = "stock.csv"
        oSettings.FTPCatalogueFileName = "catalogue.csv"
        oSettings.FTPUserName = "zalleto"
        oSettings.FTPCredentialsPassword = "secret"
        Return oSettings.SerializeToXML
    End Function

    Private Shared Function ImportFrom(oHost As PluginHost, Directory As String) As Dictionary(Of String, XElement)
        oHost.SettingsXML = SourceSettings(Directory)
        ' With no readers passed, the plug-in fetches the price list and catalogue itself from the
        ' settings' FTPDirectory.
        Return oHost.Plugin.PreProcessData(Nothing, Nothing, "SUP1")
    End Function

    Private Shared Sub AssertImported(oResult As Dictionary(Of String, XElement))
        Dim oStock = oResult("Stocks").<Row>.Single
        Assert.Equal("AB12", oStock.<StkCode>.Value)
        ' 80 / 0.8 = 100, plus 2 is 102, times 1.1 is 112.2, plus freight 5 gives 117.2.
        Assert.Equal(117.2D, CDec(oStock.<StkStdCost>.Single))
        ' The English catalogue row's image name.
        Assert.Equal("ab12.jpg", oResult("ExtraData").<Row>.Single(Function(r) r.@OrigICDERefCode = "@SAB12|6,3").<EDData>.Value)
    End Sub

    Private Shared Sub WriteSource(oHost As PluginHost, StockName As String)
        StockImportTests.WriteStock(oHost, StockName, "AB12;Widget one;Acme;W-1;80;100;150;1;Audio;;;;;;")
        StockImportTests.WriteCatalogue(oHost, "catalogue.csv")
    End Sub

    <Fact>
    Public Sub LocalFolder()
        Dim oHost As New PluginHost(Nothing)
        WriteSource(oHost, "stock.csv")
        AssertImported(ImportFrom(oHost, oHost.Folder.FullName))
    End Sub

    <Fact>
    Public Sub FTPServerWithTheServersSpellingOfTheName()
        Dim oHost As New PluginHost(Nothing)
        ' Written as "Stock.CSV" while the settings ask for "stock.csv", so the import must match
        ' the name without regard to case.
        WriteSource(oHost, "Stock.CSV")
        Dim Port As Integer = PluginHost.FreePort
        ' The pyftpdlib server serves the host folder with the same login as SourceSettings.
        ' Standard error is redirected so the loop below can wait for it to start.
        Using oServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {Port} -u zalleto -P secret -d ""{oHost.Folder.FullName}""") With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                ' The server says it has started on standard error.
                Do Until oServer.StandardError.ReadLine().Contains("starting FTP server")
                Loop
                AssertImported(ImportFrom(oHost, $"ftp://127.0.0.1:{Port}/"))
            Finally
                ' Kill runs in Finally, so the server process ends even when an assertion fails.
                oServer.Kill()
            End Try
        End Using
    End Sub
End Class
