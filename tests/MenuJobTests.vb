Imports System.Net
Imports System.Xml.Serialization
Imports IBS_DAL
Imports JalriRa

''' <summary>Get Images and Generate Changes Report, started from the plug-in's menu as a user starts them.</summary>
Public Class MenuJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own host and
    ''' a fresh temp folder. The host starts with no settings, so each test writes its settings
    ''' before clicking a menu item.
    ''' </summary>
    Private ReadOnly _Host As New PluginHost(Nothing)
    ''' <summary>
    ''' Read when the instance is built, before the constructor changes the working directory, so
    ''' Dispose can put the old one back.
    ''' </summary>
    Private ReadOnly _OldDirectory As String = Environment.CurrentDirectory
    ''' <summary>
    ''' UID of the only brand WriteDatabase adds. Card uses it unless it is given another brand, so
    ''' a card with a fresh Guid points at a brand that is not in the data file.
    ''' </summary>
    Private ReadOnly _Acme As Guid = Guid.NewGuid
    ''' <summary>
    ''' RunMenu's timer adds one entry for each message dialogue it closes. OnForm callbacks check
    ''' it to tell that a dialogue has already been shown in this run.
    ''' </summary>
    Private ReadOnly _Dialogues As New List(Of String)

    Public Sub New()
        ' CreatedFiles lies under the working directory.
        Environment.CurrentDirectory = _Host.Folder.FullName
    End Sub

    ''' <summary>
    ''' Restores the directory saved in _OldDirectory, so the change made in New lasts only for one
    ''' test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _OldDirectory
    End Sub

    ''' <summary>Writes the host's database data file.</summary>
    Private Sub WriteDatabase(ParamArray Stocks() As Stock)
        ' The whole data context is built in memory and written as XML, not stored in a database.
        Dim oData As New IBSDataContext
        oData.Stocks.AddRange(Stocks)
        oData.Brands.Add(New Brand With {.BUID = _Acme, .BStatus = 1})
        For Each oStock In Stocks
            ' Every '+'-separated part after the first becomes an ExtraData row linked by StkUID.
            ' For example, "X1+a1.jpg+a2.jpg" gives rows "a1.jpg" and "a2.jpg", while a plain code
            ' such as "AB12" gives none.
            For Each Image As String In oStock.StkCode.Split("+"c).Skip(1)
                oData.ExtraDatas.Add(New ExtraData With {.EDLinkUID = oStock.StkUID, .EDType = 6, .EDSubType = 3, .EDData = Image})
            Next
        Next
        Dim DataFile As String = Path.Combine(_Host.Folder.FullName, "IBSData.xml")
        Using oWriter As New StreamWriter(DataFile)
            Call New XmlSerializer(GetType(IBSDataContext)).Serialize(oWriter, oData)
        End Using
        ' An environment variable is process-wide, so the last WriteDatabase call in a test
        ' decides which file is named.
        Environment.SetEnvironmentVariable("IBS_DATA_FILE", DataFile)
    End Sub

    ''' <summary>A stock card; for Get Images, the image names follow the code after '+'.</summary>
    Private Function Card(Code As String, Created As Date, Optional Brand As Guid? = Nothing, Optional Prices() As Decimal = Nothing) As Stock
        ' The order is SP1 to SP4, then standard cost. For example, {200, 130, 5, 5, 100} gives
        ' StkSelling1 200 and StkStdCost 100. Fewer than five prices makes the Prices(4) read
        ' below throw.
        Prices = If(Prices, {0D, 0D, 0D, 0D, 0D})
        ' The short description is "Acme:" plus the code before the first '+', so "X1+a1.jpg"
        ' gives "Acme:X1".
        Return New Stock With {.StkUID = Guid.NewGuid, .StkCode = Code, .StkShortDesc = "Acme:" & Code.Split("+"c)(0), .StkCreated = Created, .StkBrand = If(Brand, _Acme),
                               .StkSelling1 = Prices(0), .StkSelling2 = Prices(1), .StkSelling3 = Prices(2), .StkSelling4 = Prices(3), .StkStdCost = Prices(4)}
    End Function

    ''' <summary>
    ''' Clicks the menu item; while its form is open and no message dialogue is, OnForm gets it from
    ''' the message loop, and each message dialogue is closed and kept as its texts and link.
    ''' </summary>
    Private Function RunMenu(Item As String, OnForm As Action(Of Form)) As List(Of String)
        ' Cleared first, so the _Dialogues.Any checks in OnForm see only this run's dialogues.
        _Dialogues.Clear()
        ' Stops later ticks from posting a second OnForm call while the previous one is still
        ' queued or running.
        Dim Busy As Boolean = False
        ' A Windows Forms timer only ticks while a message loop runs on this thread. Its handler
        ' can therefore act only while the click at the end has something shown.
        Using oTimer As New Timer With {.Interval = 50}
            AddHandler oTimer.Tick,
                Sub()
                    ' Only visible forms count. Forms that are hidden or already closed are
                    ' skipped.
                    Dim oForms = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList
                    ' Any visible form that is not a J2.myBaseForm is treated as a message
                    ' dialogue. Dialogues are handled before the plug-in's own form gets an OnForm
                    ' call.
                    Dim oDialogue = oForms.FirstOrDefault(Function(f) Not TypeOf f Is J2.myBaseForm)
                    If oDialogue IsNot Nothing Then
                        ' Texts are collected depth-first through Descendants. A LinkLabel gives
                        ' its first link's LinkData instead of its text, which is how a folder
                        ' path ends up after the '|' in the expected strings.
                        Dim oTexts = Descendants(oDialogue).Select(Function(c) If(TypeOf c Is LinkLabel, CStr(CType(c, LinkLabel).Links(0).LinkData), c.Text))
                        ' Empty texts and the "OK" caption are dropped, and the rest are joined
                        ' with '|', giving for example "3 changes found!|" followed by the report
                        ' folder.
                        _Dialogues.Add(String.Join("|", oTexts.Where(Function(t) t <> "" AndAlso t <> "OK")))
                        ' Setting DialogResult on a form shown modally closes it, so the code
                        ' waiting on that dialogue carries on.
                        oDialogue.DialogResult = DialogResult.OK
                    ElseIf oForms.Any AndAlso Not Busy Then
                        Busy = True
                        ' OnForm is posted to the form's message queue instead of being run inside
                        ' the tick. A callback that clicks buttons or opens further forms
                        ' therefore runs outside the handler. Busy is cleared only after OnForm
                        ' returns.
                        oForms(0).BeginInvoke(Sub()
                                                  OnForm(oForms(0))
                                                  Busy = False
                                              End Sub)
                    End If
                End Sub
            ' Started before the click, because the click on the next line is what shows the forms
            ' the ticks must drive.
            oTimer.Start()
            ' Single throws unless exactly one menu item has this text.
            _Host.Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = Item).PerformClick()
        End Using
        ' Returns a copy, so a later RunMenu that clears _Dialogues does not change a result
        ' already returned.
        Return _Dialogues.ToList
    End Function

    Private Shared Function Descendants(oControl As Control) As IEnumerable(Of Control)
        ' Pre-order and recursive: each child comes before its own descendants, in Controls order.
        Return oControl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    Private Shared Function Find(Of T As Control)(oForm As Form, Name As String) As T
        ' Searches all nested controls. Single throws when the name is missing or appears twice,
        ' and CType throws when the control is not of type T.
        Return CType(oForm.Controls.Find(Name, True).Single, T)
    End Function

    ''' <summary>
    ''' Answers requests on a background task until it is stopped. A name ending ".jpg" that does
    ''' not start with "missing" is served as JPEG, a ".gif" is served as GIF, and anything else
    ''' gets 404. Every answer, including a 404, has the ASCII body "image " plus the name, so
    ''' "a2.jpg" gives "image a2.jpg".
    ''' </summary>
    Private Shared Function ImageServer(Port As Integer, Optional Delay As Integer = 0) As HttpListener
        Dim oServer As New HttpListener
        oServer.Prefixes.Add($"http://127.0.0.1:{Port}/")
        oServer.Start()
        Task.Run(Sub()
                     While oServer.IsListening
                         Dim oContext = oServer.GetContext
                         ' Delay holds back each answer, so a test can act while downloads are
                         ' still running.
                         Threading.Thread.Sleep(Delay)
                         Dim Name As String = oContext.Request.Url.AbsolutePath.TrimStart("/"c)
                         If Name.EndsWith(".jpg") AndAlso Not Name.StartsWith("missing") Then
                             oContext.Response.ContentType = "image/jpeg"
                         ElseIf Name.EndsWith(".gif") Then
                             oContext.Response.ContentType = "image/gif"
                         Else
                             oContext.Response.StatusCode = 404
                         End If
                         Dim Body() As Byte = Text.Encoding.ASCII.GetBytes("image " & Name)
                         oContext.Response.ContentLength64 = Body.Length
                         oContext.Response.OutputStream.Write(Body, 0, Body.Length)
                         oContext.Response.Close()
                     End While
                 End Sub)
        Return oServer
    End Function

    Private Sub WriteSettings(LastDownload As Date, Port As Integer)
        ' Only the last-download date and the images URL are set; every other setting keeps its
        ' class default. The XML goes straight into the host, so the plug-in's next settings load
        ' sees it.
        _Host.SettingsXML = New clsPluginSettings With {.LastStockImageDownload = LastDownload, .ImagesURL = $"http://127.0.0.1:{Port}/"}.SerializeToXML
    End Sub

    <Fact>
    Public Sub GetImagesDownloadsThoseOfNewStockPerCode()
        ' FreePort only picks a port that is free at this moment; the image server opens it a few
        ' lines below.
        Dim Port As Integer = PluginHost.FreePort
        ' Only the first three cards are Acme stock created after the stored last-download date.
        ' OLD is older and NOBRAND has a brand missing from the file, so neither gets a folder.
        ' Y2's missing.jpg gets a 404, and Z3's pic.gif is served but, as the assertions expect,
        ' still counts as the second error.
        WriteDatabase(Card("X1+a1.jpg+a2.jpg", #2026-03-01#), Card("Y2+missing.jpg", #2026-03-02#), Card("Z3+pic.gif", #2026-03-02#),
                      Card("OLD+old.jpg", #2026-01-01#), Card("NOBRAND+nb.jpg", #2026-03-01#, Guid.NewGuid))
        WriteSettings(#2026-02-01#, Port)
        Dim oServer = ImageServer(Port)
        Dim OnForm = Sub(oForm As Form)
                         ' OnForm is called again and again, so the buttons show the stage. An
                         ' enabled btnGetImages means the form is idle, and a visible btnDone
                         ' means the run has finished.
                         If Find(Of Button)(oForm, "btnGetImages").Enabled Then
                             ' The date picker opens on the stored last-download date.
                             Assert.Equal(#2026-02-01#, Find(Of DateTimePicker)(oForm, "dtpDateFrom").Value.Date)
                             Find(Of Button)(oForm, "btnGetImages").PerformClick()
                         ElseIf Find(Of Button)(oForm, "btnDone").Visible Then
                             ' The maximum is 3, one for each selected stock (X1, Y2 and Z3), not
                             ' the 4 image names.
                             Assert.Equal(3, Find(Of ProgressBar)(oForm, "pbImages").Maximum)
                             Find(Of Button)(oForm, "btnDone").PerformClick()
                         End If
                     End Sub
        Dim Dialogues = RunMenu("Get Images", OnForm)

        ' Single: the run creates exactly one folder under CreatedFiles, and the stock folders sit
        ' inside it.
        Dim oFolder = New DirectoryInfo(Path.Combine(_Host.Folder.FullName, "CreatedFiles")).GetDirectories.Single
        Assert.Equal("2 images downloaded successfully!" & Environment.NewLine & "2 download Errors|" & oFolder.FullName, Dialogues.Single)
        Assert.Equal({"X1", "Y2", "Z3"}, oFolder.GetDirectories.Select(Function(d) d.Name).OrderBy(Function(n) n).ToArray)
        ' Only the two JPEGs that were served are saved. The folders for Y2 and Z3 are left empty.
        Assert.Equal({"a1.jpg", "a2.jpg"}, oFolder.GetFiles("*", SearchOption.AllDirectories).Select(Function(f) f.Name).OrderBy(Function(n) n).ToArray)
        Assert.Equal("image a2.jpg", File.ReadAllText(Path.Combine(oFolder.FullName, "X1", "a2.jpg")))
        ' After a run with downloads, the plug-in saves today as the last download. The host keeps
        ' that save in SettingsXML.
        Assert.Equal(Date.Today, _Host.Settings.LastStockImageDownload)

        ' A second run in the same session counts its own downloads only.
        WriteSettings(#2026-02-01#, Port)
        ' Still 2 and 2, not 4 and 4, so the counts start again for each run. StartsWith is used
        ' because the folder of the second run is a different one.
        Assert.StartsWith("2 images downloaded successfully!" & Environment.NewLine & "2 download Errors|", RunMenu("Get Images", OnForm).Single)
        oServer.Stop()
    End Sub

    <Fact>
    Public Sub GetImagesCanBeCancelledDuringTheRun()
        Dim Port As Integer = PluginHost.FreePort
        ' Eight cards with one JPEG each. With a 300 ms delay per answer, the run lasts long
        ' enough for OnForm to reach btnCancel.
        WriteDatabase(Enumerable.Range(1, 8).Select(Function(i) Card($"C{i}+c{i}.jpg", #2026-03-01#)).ToArray)
        WriteSettings(#2026-02-01#, Port)
        Dim oServer = ImageServer(Port, 300)
        Dim Dialogues = RunMenu("Get Images",
            Sub(oForm)
                ' Once the error dialogue has been recorded, closing the form lets the click in
                ' RunMenu return.
                If _Dialogues.Any Then
                    oForm.Close()
                ElseIf Find(Of Button)(oForm, "btnGetImages").Enabled Then
                    Find(Of Button)(oForm, "btnGetImages").PerformClick()
                ElseIf Find(Of Button)(oForm, "btnCancel").Visible AndAlso Find(Of Button)(oForm, "btnCancel").Enabled Then
                    Find(Of Button)(oForm, "btnCancel").PerformClick()
                End If
            End Sub)
        oServer.Stop()

        ' The cancelled run ends in the error handler: no summary, and the date stays.
        Assert.Equal("Application Host captured an exception while" & Environment.NewLine & "getting Zalleto images!", Dialogues.Single)
        ' Between none and four of the eight images are saved before the cancel takes effect.
        Assert.InRange(New DirectoryInfo(Path.Combine(_Host.Folder.FullName, "CreatedFiles")).GetDirectories.Single.GetFiles("*", SearchOption.AllDirectories).Length, 0, 4)
        Assert.Equal(#2026-02-01#, _Host.Settings.LastStockImageDownload)
    End Sub

    <Fact>
    Public Sub GetImagesWithNoNewStockDownloadsNothing()
        WriteDatabase(Card("X1+a1.jpg", #2026-03-01#))
        ' The stored date is later than the only card's creation date, so no stock qualifies. No
        ' server is started, and port 1 only fills the URL.
        WriteSettings(#2026-04-01#, 1)
        Dim Dialogues = RunMenu("Get Images",
            Sub(oForm)
                ' Closes the form after the "No data selected!" dialogue. Until then, it keeps
                ' clicking btnGetImages.
                If _Dialogues.Any Then oForm.Close() Else Find(Of Button)(oForm, "btnGetImages").PerformClick()
            End Sub)
        Assert.Equal({"No data selected!"}, Dialogues)
        ' Passes when CreatedFiles is missing or has no subfolders.
        Assert.False(Directory.Exists(Path.Combine(_Host.Folder.FullName, "CreatedFiles")) AndAlso Directory.GetDirectories(Path.Combine(_Host.Folder.FullName, "CreatedFiles")).Any)
        Assert.Equal(#2026-04-01#, _Host.Settings.LastStockImageDownload)
    End Sub

    <Fact>
    Public Sub ChangesReportListsNewArticlesAndChangedPrices()
        ' Acme calculation settings whose FTPDirectory is the host folder, so the report reads
        ' stock.csv and catalogue.csv from there.
        _Host.SettingsXML = SourceTests.SourceSettings(_Host.Folder.FullName)
        StockImportTests.WriteStock(_Host, "stock.csv", "AB12;Changed;Acme;W-1;80;100;150;1;Audio;;;;;;", "CD34;Same;Acme;W-2;80;100;150;1;Audio;;;;;;",
                                    "EF56;New;Acme;W-3;80;100;150;1;Audio;;;;;;")
        StockImportTests.WriteCatalogue(_Host, "catalogue.csv")
        ' The import prices each row at SP1 225, SP2 130, SP3 5, SP4 5 and standard cost 117.20.
        ' AB12 is stored with 200 and 100, giving two changes. CD34 matches every price, giving
        ' none. EF56 is not stored, giving "New Article". That makes 3 changes.
        WriteDatabase(Card("AB12", Date.Today, Prices:={200D, 130D, 5D, 5D, 100D}), Card("CD34", Date.Today, Prices:={225D, 130D, 5D, 5D, 117.2D}))

        Dim Progress As String = ""
        Dim OnForm = Sub(oForm As Form)
                         Find(Of Button)(oForm, "btnGenerateChangesReport").PerformClick()
                         Dim oBar = Find(Of ProgressBar)(oForm, "pbReportProgress")
                         ' Read after PerformClick has returned; the assertion expects the value
                         ' to have reached its maximum by then.
                         Progress = $"{oBar.Value}/{oBar.Maximum}"
                     End Sub
        Dim Dialogues = RunMenu("Generate Changes Report", OnForm)

        Dim oReport = New DirectoryInfo(Path.Combine(_Host.Folder.FullName, "CreatedFiles")).GetDirectories.Single.GetFiles.Single
        ' Old values are written as stored ("200") and new ones with two decimals ("225.00"). A
        ' new article leaves both Old and New empty.
        Assert.Equal({"StkCode,Field,Old,New", "AB12,StkSelling1,200,225.00", "AB12,StkStdCost,100,117.20", "EF56,New Article,,"}, File.ReadAllLines(oReport.FullName))
        Assert.Equal("3 changes found!|" & oReport.DirectoryName, Dialogues.Single)
        Assert.Equal("3/3", Progress)

        ' Without the host's settings answer the error is shown, not thrown.
        _Host.SettingsXML = Nothing
        Dialogues = RunMenu("Generate Changes Report", OnForm)
        Assert.Equal("Application Host captured an exception while" & Environment.NewLine & "generating the changes report!", Dialogues.Single)
    End Sub
End Class
