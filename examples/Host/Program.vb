' The example host: stands in for the host ERP program that loads the plug-in. It answers the
' plug-in's events, shows what a host's plug-in list shows with the plug-in's menu, and runs imports.
'   Host.exe SETTINGS RATE                                   the window
'   Host.exe SETTINGS RATE import SUPPLIER [FILE [CATALOGUE]]  an import, its tables printed as XML
Imports J2BasePI

Module Program
    ''' <summary>
    ''' Path from the first argument; SettingsAction reads this file on Load and GetExistingSettings
    ''' and overwrites it on every other action.
    ''' </summary>
    Private _SettingsFile As String
    ''' <summary>
    ''' Kept as text and parsed again on each exchange-rate request, so a value that is not a number
    ''' only fails when the plug-in asks for a rate.
    ''' </summary>
    Private _Rate As String

    Function Main(Args() As String) As Integer
        ' Exactly two arguments open the window; more need "import" in third place and a supplier
        ' code in fourth. For example "s.xml 1.1 import" (three arguments) fails the Args.Length <
        ' 4 test and returns 2, and so does "s.xml 1.1 export ACME".
        If Args.Length < 2 OrElse (Args.Length > 2 AndAlso (Args(2) <> "import" OrElse Args.Length < 4)) Then
            Console.Error.WriteLine("Usage: Host.exe SETTINGS RATE [import SUPPLIER [FILE [CATALOGUE]]]")
            Return 2
        End If
        _SettingsFile = Args(0)
        _Rate = Args(1)

        ' The handlers are attached before the plug-in is shown or used, so its settings, rate and
        ' log events already have an answer when they are raised.
        Dim oPlugin As New JalriRa.PreProcessorPlugin
        AddHandler oPlugin.SettingsAction, AddressOf SettingsAction
        AddHandler oPlugin.GetExchangeRate, AddressOf GetExchangeRate
        ' Log lines go to standard error, so standard output carries only the printed XML tables.
        AddHandler oPlugin.LogMessage, Sub(sender, e) Console.Error.WriteLine("{0}: {1}", e.Severity, e.Message)
        AddHandler oPlugin.PropertyGridSettings, AddressOf PropertyGridSettings

        If Args.Length = 2 Then
            Application.Run(New frmHost(oPlugin))
            Return 0
        End If

        ' Arguments from the fifth on are opened for reading. ElementAtOrDefault passes Nothing
        ' for a file that was not given, so with four arguments both streams are Nothing, and
        ' files after the sixth are opened but never passed to the plug-in.
        Dim oReaders = Args.Skip(4).Select(Function(f) New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read))).ToList
        Try
            ' Each entry's value is an XElement, and writing it prints its XML.
            For Each oTable In oPlugin.PreProcessData(oReaders.ElementAtOrDefault(0), oReaders.ElementAtOrDefault(1), Args(3))
                Console.WriteLine(oTable.Value)
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        Finally
            oReaders.ForEach(Sub(r) r.Dispose())
        End Try
    End Function

    Private Sub SettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs)
        Select Case e.SettingAction
            Case PluginSettingsEventArgs.enumSettingAction.Load, PluginSettingsEventArgs.enumSettingAction.GetExistingSettings
                ' A missing file gives Nothing, which the plug-in's event arguments treat as "the
                ' host has no settings".
                e.SettingValue = If(File.Exists(_SettingsFile), File.ReadAllText(_SettingsFile), Nothing)
            Case Else
                File.WriteAllText(_SettingsFile, e.SettingValue)
        End Select
    End Sub

    Private Sub GetExchangeRate(sender As Object, e As J2.J2EventArg.ReturnObjectEventArgs)
        Dim Rate As Decimal
        ' NumberStyles.Number with the invariant culture takes "1,234.5" as 1234.5 on any machine.
        ' ReturnObject is only written, so every currency the plug-in asks about gets this same
        ' rate.
        If Decimal.TryParse(_Rate, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, Rate) Then
            e.ReturnObject = Rate
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub PropertyGridSettings(sender As Object, e As ComponentModel.CancelEventArgs)
        Using oForm As New Form With {.Text = "Settings", .Size = New Size(520, 600), .StartPosition = FormStartPosition.CenterScreen}
            Dim oOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
            Dim oCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
            Dim oButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            oButtons.Controls.AddRange({oOK, oCancel})
            ' Docking works in reverse order of the Controls collection. The Fill grid is added
            ' before the bottom panel, so the panel takes its strip first and the grid fills what
            ' is left.
            oForm.Controls.Add(New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill})
            oForm.Controls.Add(oButtons)
            oForm.AcceptButton = oOK
            oForm.CancelButton = oCancel
            ' Only OK clears e.Cancel. Closing or Cancel leaves it as the plug-in set it.
            If oForm.ShowDialog() = DialogResult.OK Then e.Cancel = False
        End Using
    End Sub
End Module

''' <summary>What a host's plug-in list shows, with the plug-in's menu as the context menu.</summary>
Class frmHost
    Inherits Form

    Public Sub New(oPlugin As JalriRa.PreProcessorPlugin)
        Text = oPlugin.Name
        Size = New Size(640, 420)
        ' The same menu is put on the form and on the list, so a right-click anywhere in the
        ' window opens it.
        ContextMenuStrip = oPlugin.ContextMenuStrip
        Dim oList As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .ContextMenuStrip = oPlugin.ContextMenuStrip}
        oList.Columns.Add("Property", 140)
        oList.Columns.Add("Value", 460)
        For Each Item In {("Name", oPlugin.Name), ("AboutFullName", oPlugin.AboutFullName), ("AboutDescription", oPlugin.AboutDescription),
                          ("AboutAuthor", oPlugin.AboutAuthor), ("AboutCopyright", oPlugin.AboutCopyright), ("AboutVersion", oPlugin.AboutVersion.ToString),
                          ("AboutDate", oPlugin.AboutDate.ToString), ("DLLFile", oPlugin.DLLFile), ("ToolTipText", oPlugin.ToolTipText),
                          ("UID", oPlugin.UID.ToString), ("FileDialogFilter", oPlugin.FileDialogFilter), ("FileLocation", oPlugin.FileLocation.ToString),
                          ("PreProcessorType", oPlugin.PreProcessorType.ToString)}
            oList.Items.Add(New ListViewItem({Item.Item1, Item.Item2}))
        Next
        Controls.Add(oList)
        ' Added after the Fill list, the logo and the label take the top and bottom edges first,
        ' and the list fills the middle.
        Controls.Add(New PictureBox With {.Image = oPlugin.Logo, .Dock = DockStyle.Top, .Height = 40, .SizeMode = PictureBoxSizeMode.Zoom})
        Controls.Add(New Label With {.Text = "Right-click for the plug-in's menu.", .Dock = DockStyle.Bottom})
    End Sub
End Class
