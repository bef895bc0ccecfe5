' Lets the user download the stock photos for items created since a chosen date into a new folder,
' in parallel, with a progress bar and a Cancel button. Load reads the plugin's "General" settings
' through oPI to preset the start date and the image base URL, so oPI must be set before the form
' loads. The Get Images click queries stock joined to its photo records and groups the photo names
' by stock code. It then downloads each group on pool threads while a timer polls counters kept by
' a shared trace listener. A run that completes shows a summary with a link to the folder and
' saves its query time as the next start date.
Imports System.IO
Imports System.Threading
Imports IBS_DAL
Imports IBSSettings
Imports J2
Imports J2.J2Dialogue
Imports J2.J2Dialogue.modDialogues
Imports J2.J2Errors
Imports J2.J2Logs
Imports J2BasePI

Public Class frmGetImages
    Inherits myBaseForm
    ''' <summary>
    ''' Plugin whose settings event is used to load and save the "General" settings; it is
    ''' dereferenced in Load without a check.
    ''' </summary>
    Friend oPI As PreProcessorPlugin = Nothing
    ''' <summary>
    ''' Hides Done until a run completes. If the settings cannot be read, an error is shown and the
    ''' date picker and _ImagesURL keep their defaults.
    ''' </summary>
    Private Sub frmGetImages_Load(sender As Object, e As EventArgs) Handles Me.Load
        btnDone.Visible = False
        Try
            Dim oSettings As clsPluginSettings = Nothing
            Dim oPluginSettingsEventArgs As New PluginSettingsEventArgs With {
                .SettingAction = PluginSettingsEventArgs.enumSettingAction.Load,
                .Plugin = oPI,
                .SettingName = "General"}
            oPI.RaiseSettingAction(oPluginSettingsEventArgs)
            If oPluginSettingsEventArgs.SettingValue IsNot Nothing Then
                oSettings = clsPluginSettings.DeserializeFromXML(oPluginSettingsEventArgs.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
            dtpDateFrom.Value = oSettings.LastStockImageDownload
            _ImagesURL = oSettings.ImagesURL
        Catch oMyAppException As myAppException
            ErrorMsg(oMyAppException.Message, "", Nothing, DialogueIcon.Error)
        Catch oException As Exception
            Dim oEventLog As EventLog = Nothing
            LogError(oException, oEventLog, 0)
            ErrorMsg($"Application {oApp.AppName} captured an exception while{Environment.NewLine}reading plugin settings.", "", Nothing, DialogueIcon.Error)
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(oException.Message, "", Nothing, DialogueIcon.Error)
                If DebugMode() Then Debugger.Break()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Base URL each image name is appended to, as in base + "photo1.jpg".
    ''' </summary>
    Private _ImagesURL As String = Nothing
    Private _TLCounters As myTraceListenerCounterIncrement = Nothing
    ''' <summary>
    ''' Holds a reference to the Trace Listener TraceListenerCounterIncrement
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>By First accessing it as a property it will be created on the First use of it and not beforehand.
    ''' The declaration is at class level.
    ''' This Property can either be used Directly or accessed using Trace.Listeners.Item("Name")</remarks>
    Private ReadOnly Property TLCounters As myTraceListenerCounterIncrement
        Get
            ' Single throws when no counter listener is registered, or when more than one is. The
            ' click handler adds one before the first use, and Load never reads this property.
            If _TLCounters Is Nothing Then
                _TLCounters = CType((From oTL As TraceListener
                                     In Trace.Listeners.Cast(Of TraceListener)() Where TypeOf (oTL) Is myTraceListenerCounterIncrement).Single, myTraceListenerCounterIncrement)
            End If
            Return _TLCounters
        End Get
    End Property
    ''' <summary>
    ''' Called by the timer on a pool thread, so the bar is set through Invoke. The value is the
    ''' count of stock codes finished so far, on the same scale as pbImages.Maximum.
    ''' </summary>
    Private Sub UpdateProgress()
        Try
            pbImages.Invoke(Sub()
                                pbImages.Value = CInt(TLCounters.Counters.GetOrAdd("StockImages", 0D))
                                pbImages.Refresh()
                            End Sub)
        Catch ex As Exception
            'No need to do anything - The Progressbar might not have been initiialised or other errors - but we wish to continue refreshing it
        End Try
    End Sub
    ''' <summary>
    ''' Created per run and disposed after the summary, so it is Nothing outside a run.
    ''' </summary>
    Private _CTS As CancellationTokenSource = Nothing
    Private Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        ' Hide keeps the form instance, and with it oPI, alive.
        Me.Hide()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Outside a run there is nothing to cancel, so Cancel only disables itself.
        If _CTS IsNot Nothing Then _CTS.Cancel()
        btnCancel.Invoke(Sub()
                             btnCancel.Enabled = False
                         End Sub)
    End Sub
    Private Async Sub btnGetImages_Click(sender As Object, e As EventArgs) Handles btnGetImages.Click
        Dim oTimer As System.Timers.Timer = Nothing
        Try
            btnGetImages.Enabled = False
            ' The date is taken before the query, so stock created during the run is picked up by
            ' the next one.
            Dim QueryDate As Date = mod_DateTime.myGetDate()
            Dim oIBSCon As IBSDataContext = SettingsLibrary.GetDataConnection(True, False, "")
            ' Stock created on or after the picked date, joined to its type 6 / subtype 3 extra
            ' data by UID and to brands with status 1. Each matching row yields one short
            ' description and one photo name.
            Dim oFiles = (From oStk In oIBSCon.Stocks.Where(Function(f) f.StkCreated >= dtpDateFrom.Value)
                          Join oED In oIBSCon.ExtraDatas.Where(Function(f) f.EDType = 6 AndAlso f.EDSubType = 3)
                                 On oStk.StkUID Equals oED.EDLinkUID
                          Join oBrand In oIBSCon.Brands.Where(Function(f) f.BStatus = 1)
                                 On oStk.StkBrand Equals oBrand.BUID
                          Select New With {.SupStkCode = oStk.StkShortDesc, .PhotoName = oED.EDData}).ToList
            ' Groups photo names by the text between the first and second colon of the short
            ' description, so "A:X12:Red" and "A:X12:Blue" share group "X12". A description with
            ' no colon makes index (1) throw, which ends in the outer Catch.
            Dim oSupStkCodeImageNames = From f In (From f In oFiles
                                                   Group f.PhotoName By SupStkCode = f.SupStkCode.Split(":"c)(1) Into ImageNames = Group).ToList
                                        Select f.SupStkCode, f.ImageNames
            If oSupStkCodeImageNames.Any Then
                ' Every run writes into a fresh unique subfolder of the created-files folder.
                Dim di = oApp.AppFilesAndFolders.Folder(clsAppFilesAndFoldersNoApp.enumAppFolder.CreatedFiles, Nothing).GetUniqueSubDir()
                MakeSureDirectoryExists(di)
                ' One step per stock code; three codes give a maximum of 3.
                pbImages.Maximum = oSupStkCodeImageNames.Count
                If Not Trace.Listeners.Cast(Of TraceListener)().
                               Where(Function(oTL) TypeOf (oTL) Is myTraceListenerCounterIncrement).Any Then
                    Trace.Listeners.Add(New myTraceListenerCounterIncrement)
                End If
                ' The listener outlives the form, so each run starts its own counts from zero.
                TLCounters.Counters("StockImages") = 0D
                TLCounters.Counters("StockImageErrors") = 0D
                ' Polls the counters every 200 ms to refresh the bar.
                oTimer = New System.Timers.Timer(200)
                AddHandler oTimer.Elapsed, AddressOf UpdateProgress
                oTimer.Start()
                _CTS = New CancellationTokenSource
                Dim oParallelOptions As New ParallelOptions
                ' Downloads of different stock codes run at once, up to the configured degree.
                oParallelOptions.MaxDegreeOfParallelism = oApp.AppSettings.General.MaxDegreeOfParallelism
                oParallelOptions.CancellationToken = _CTS.Token
                ' The downloads run on a pool thread, so the timer can update the bar and Cancel can
                ' be pressed meanwhile. If the token is cancelled, ForEach throws
                ' OperationCanceledException after the running bodies end. That lands in the outer
                ' Catch, which skips the summary and the settings save.
                Await Task.Run(Sub() Parallel.ForEach(oSupStkCodeImageNames, oParallelOptions,
                                 Sub(oStkImages)
                                     Try
                                         ' A cancel seen inside the body is caught by this body's
                                         ' own Catch, so it is counted as an error for that stock
                                         ' code.
                                         oParallelOptions.CancellationToken.ThrowIfCancellationRequested()
                                         Dim diStkImages = di.CombineDirectory(oStkImages.SupStkCode)
                                         MakeSureDirectoryExists(diStkImages)
                                         For Each ImageName In oStkImages.ImageNames
                                             ' For HTTP errors such as not found, GetResponse
                                             ' throws. The remaining images of that stock code are
                                             ' then skipped, one error is counted, and the code is
                                             ' not counted as done.
                                             Using oResponse = System.Net.WebRequest.Create(New Uri($"{_ImagesURL}{ImageName}")).GetResponse
                                                 ' A response with no body or an unknown length is
                                                 ' skipped without counting an error.
                                                 If oResponse.ContentLength > 0 Then
                                                     If oResponse.ContentType.Equals("image/jpeg", StringComparison.CurrentCultureIgnoreCase) Then
                                                         Using oStream = oResponse.GetResponseStream()
                                                             ' FileMode.Create overwrites a same-named image in
                                                             ' the folder.
                                                             Using oFS = New FileStream(diStkImages.CombineFile(ImageName).FullName, FileMode.Create, FileAccess.Write, FileShare.None)
                                                                 Dim b(8192) As Byte
                                                                 Dim length As Integer
                                                                 Do
                                                                     length = oStream.Read(b, 0, b.Length)
                                                                     If length > 0 Then
                                                                         oFS.Write(b, 0, length)
                                                                     End If
                                                                 Loop While length > 0
                                                             End Using
                                                         End Using
                                                     Else
                                                         ' A non-JPEG reply is logged and counted as an
                                                         ' error, but the stock code can still be counted as
                                                         ' done below. So one code may add to both counters.
                                                         Trace.WriteLine($"Image '{ImageName}' for Stock Code '{oStkImages.SupStkCode}' was not found!", "Zalleto - Download Images")
                                                         Trace.WriteLine("StockImageErrors", "IncrementCounter")
                                                     End If
                                                 End If
                                             End Using
                                             oParallelOptions.CancellationToken.ThrowIfCancellationRequested()
                                         Next
                                         ' Reports one finished stock code to the counter listener
                                         ' by name, and that count drives the bar.
                                         Trace.WriteLine("StockImages", "IncrementCounter")
                                         oParallelOptions.CancellationToken.ThrowIfCancellationRequested()
                                     Catch oE As Exception
                                         Trace.WriteLine("StockImageErrors", "IncrementCounter")
                                         Trace.WriteLine(oE.GetFullErrorMessage(True), "Zalleto - Download Images")
                                     End Try
                                 End Sub))
                ' From here on, Done is visible, which keeps Get Images disabled in the Finally.
                btnCancel.Visible = False
                btnDone.Visible = True
                Dim oDiagMessage As New myDialogueMessage
                oDiagMessage.Buttons = DialogueButtons.OK
                oDiagMessage.Icon = DialogueIcon.Information
                ' The figure is the StockImages counter, which rises once per stock code whose
                ' loop finished, not once per file.
                oDiagMessage.MessageText = $"{TLCounters.Counters.GetOrAdd("StockImages", 0D)} images downloaded successfully!"
                If TLCounters.Counters.GetOrAdd("StockImageErrors", 0D) > 0 Then
                    oDiagMessage.MessageText &= $"{Environment.NewLine}{TLCounters.Counters.GetOrAdd("StockImageErrors", 0D)} download Errors"
                    oDiagMessage.Icon = DialogueIcon.Warning
                End If
                ' Carries the output folder path so the user can open the folder to zip.
                Dim oLink = New myLinkLabel With {.Text = "Directory to Zip"}
                oLink.Links(0).LinkData = di.FullName
                oDiagMessage.MessageObjects.Add(oLink)
                GenDialogue(oDiagMessage)
                ' The timer runs on until the summary dialogue returns.
                oTimer.Stop()
                Try
                    Try
                        ' Settings are read again just before saving, so only
                        ' LastStockImageDownload changes and the other stored values are kept.
                        Dim oSettings As clsPluginSettings = Nothing
                        Dim oPluginSettingsEventArgs As New PluginSettingsEventArgs With {
                            .SettingAction = PluginSettingsEventArgs.enumSettingAction.Load,
                            .Plugin = oPI,
                            .SettingName = "General"}
                        oPI.RaiseSettingAction(oPluginSettingsEventArgs)
                        If oPluginSettingsEventArgs.SettingValue IsNot Nothing Then
                            oSettings = clsPluginSettings.DeserializeFromXML(oPluginSettingsEventArgs.SettingValue)
                        Else
                            Throw New Exception("Could not get Settigns for this Plugin!")
                        End If
                        ' Storing the time taken before the query makes the next Load start the
                        ' date picker there.
                        oSettings.LastStockImageDownload = QueryDate
                        oPluginSettingsEventArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.Save
                        oPluginSettingsEventArgs.SettingValue = oSettings.SerializeToXML()
                        oPI.RaiseSettingAction(oPluginSettingsEventArgs)
                    Catch oMyAppException As myAppException
                        ErrorMsg(oMyAppException.Message, "", Nothing, DialogueIcon.Error)
                    Catch oException As Exception
                        Dim oEventLog As EventLog = Nothing
                        LogError(oException, oEventLog, 0)
                        ErrorMsg($"Application {oApp.AppName} captured an exception while{Environment.NewLine}saving plugin settings.", "", Nothing, DialogueIcon.Error)
                        If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                            ErrorMsg(oException.Message, "", Nothing, DialogueIcon.Error)
                            If DebugMode() Then Debugger.Break()
                        End If
                    End Try
                Finally
                    ' Disposed whether or not the save succeeds. Cancel sees Nothing afterwards
                    ' and only disables itself.
                    If _CTS IsNot Nothing Then
                        _CTS.Dispose()
                        _CTS = Nothing
                    End If
                End Try
            Else
                ' Nothing to download, so no folder, timer or token source is created.
                WarningMsg("No data selected!", "", Nothing, DialogueIcon.Warning)
            End If
        Catch oMyAppException As myAppException
            ErrorMsg(oMyAppException.Message, "", Nothing, DialogueIcon.Error)
        Catch oException As Exception
            Dim oEventLog As EventLog = Nothing
            LogError(oException, oEventLog, 0)
            ErrorMsg($"Application {oApp.AppName} captured an exception while{Environment.NewLine}getting Zalleto images!", "", Nothing, DialogueIcon.Error)
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(oException.Message, "", Nothing, DialogueIcon.Error)
                If DebugMode() Then Debugger.Break()
            End If
        Finally
            ' The timer is disposed on every path, including errors and cancellation, where it was
            ' never stopped.
            If oTimer IsNot Nothing Then oTimer.Dispose()
            ' A run that ended without its summary, for no data, an error or Cancel, can be
            ' started again.
            If Not btnDone.Visible Then btnGetImages.Enabled = True
        End Try
    End Sub

End Class
