Imports JalriRa
Imports Price = JalriRa.SellingPriceCalculation.enumZalletoPrice
Imports CambiumPrice = JalriRa.CambiumSellingPriceCalculation.enumCambiumPrice

''' <summary>The settings and the calculation rules they rest on; the plug-in's identity.</summary>
Public Class SettingsTests
    Private Shared Function MenuItem(oHost As PluginHost, Text As String) As ToolStripItem
        ' Single throws when no item, or more than one, has this text.
        Return oHost.Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = Text)
    End Function

    <Fact>
    Public Sub SettingsMenuSavesOnlyWhenTheGridIsConfirmed()
        ' Default settings, so SettingsXML is not Nothing before the menu is used.
        Dim oHost As New PluginHost(New clsPluginSettings)
        Dim Confirm As Boolean = False
        ' The handler edits the settings object passed as sender. Without Confirm it leaves
        ' e.Cancel as the plug-in set it, and the first assertion expects no save in that case.
        AddHandler oHost.Plugin.PropertyGridSettings,
            Sub(sender, e)
                CType(sender, clsPluginSettings).SourceCurrency = "USD"
                If Confirm Then e.Cancel = False
            End Sub

        Dim Before As String = oHost.SettingsXML
        MenuItem(oHost, "Settings").PerformClick()
        ' Assert.Same checks for the very same string instance, so not even an equal copy was
        ' saved.
        Assert.Same(Before, oHost.SettingsXML)

        Confirm = True
        MenuItem(oHost, "Settings").PerformClick()
        Assert.Equal("USD", oHost.Settings.SourceCurrency)

        ' A plug-in with no SettingsAction handler throws as soon as it is asked to edit settings.
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New PreProcessorPlugin().EditSettings())
        Assert.Equal("Event 'SettingsAction' is not handled!", ex.Message)
    End Sub

    <Fact>
    Public Sub StdCostCannotBeCalculatedOnItself()
        Dim oCalculation As New SellingPriceCalculation With {.StdCostCalculatedOn = Price.Reseller}
        ' Basing the standard cost on itself is rejected.
        Dim ex = Assert.Throws(Of Exception)(Sub() oCalculation.StdCostCalculatedOn = Price.StdCost)
        Assert.Equal("Standard Cost Calculation cannot be calculated on itself!", ex.Message)
        ' The rejected assignment leaves the earlier value in place.
        Assert.Equal(Price.Reseller, oCalculation.StdCostCalculatedOn)

        Dim oCambium As New CambiumSellingPriceCalculation With {.StdCostCalculatedOn = CambiumPrice.LandedRRP}
        ex = Assert.Throws(Of Exception)(Sub() oCambium.StdCostCalculatedOn = CambiumPrice.StdCost)
        Assert.Equal("Standard Cost Calculation cannot be calculated on itself!", ex.Message)
        Assert.Equal(CambiumPrice.LandedRRP, oCambium.StdCostCalculatedOn)
    End Sub

    <Fact>
    Public Sub SettingsXMLKeepsChangedValuesAndRestoresDefaults()
        Dim oSettings As New clsPluginSettings With {.FTPDirectory = "ftp://127.0.0.1/"}
        oSettings.Calculations.Add(New SellingPriceCalculation With {.Name = "Acme", .StdCostCalculatedOn = Price.EndUser, .SP3CalculatedOn = Price.Dealer, .Freight = 2})
        oSettings.CambiumCalculations.Add(New CambiumSellingPriceCalculation With {.SP1CalculatedOn = CambiumPrice.EndUserListPrice, .CalculateSPAndStdCost = False})

        Dim XML As String = oSettings.SerializeToXML
        ' SP1 is left at EndUser, which is not written into the XML, yet it comes back on reading,
        ' as the next assertion shows.
        Assert.DoesNotContain("<SP1CalculatedOn>EndUser<", XML)
        Dim oRead = clsPluginSettings.DeserializeFromXML(XML)
        Dim oCalculation = oRead.Calculations.Single
        ' Read back: the StdCost and SP3 values that were set, EndUser and Reseller for the unset
        ' SP1 and SP2, and NULL for SP4.
        Assert.Equal({Price.EndUser, Price.EndUser, Price.Reseller, Price.Dealer, Price.NULL},
                     {oCalculation.StdCostCalculatedOn, oCalculation.SP1CalculatedOn, oCalculation.SP2CalculatedOn, oCalculation.SP3CalculatedOn, oCalculation.SP4CalculatedOn})
        Assert.Equal({"Acme", "2"}, {oCalculation.Name, oCalculation.Freight.ToString})
        Dim oCambium = oRead.CambiumCalculations.Single
        ' Only SP1 was set, yet StdCost also reads as EndUserListPrice. SP2 and SP3 come back as
        ' CostAtSupplier and NULL.
        Assert.Equal({CambiumPrice.EndUserListPrice, CambiumPrice.EndUserListPrice, CambiumPrice.CostAtSupplier, CambiumPrice.NULL},
                     {oCambium.StdCostCalculatedOn, oCambium.SP1CalculatedOn, oCambium.SP2CalculatedOn, oCambium.SP3CalculatedOn})
        Assert.False(oCambium.CalculateSPAndStdCost)
        ' Freight 10 and ImportImageLink True are never set in this test, so they come from the
        ' defaults on reading.
        Assert.Equal(10D, oCambium.Freight)
        Assert.Equal("ftp://127.0.0.1/", oRead.FTPDirectory)
        Assert.True(oRead.ImportImageLink)
    End Sub

    <Fact>
    Public Sub IdentityShownInTheHostsPluginList()
        Dim oHost As New PluginHost(Nothing)
        Dim oPlugin = oHost.Plugin
        Assert.Equal("Zalleto Inter-Company Data Exchange Pre-Processor", oPlugin.Name)
        Assert.Equal(New Guid("E9443C01-4071-4DAF-AE02-74D597397940"), oPlugin.UID)
        Assert.Equal("Delimited Flat File (*.csv)|*.csv|Photo Link Table (*.xml)|*.xml|Cambium XLSX File|Cambium*.xlsx", oPlugin.FileDialogFilter)
        Assert.Equal(IBSPI.enumFileLocation.IMPORT, oPlugin.FileLocation)
        Assert.Equal(IBSPI.enumPreProcessorType.XMLImport, oPlugin.PreProcessorType)
        Assert.True(oPlugin.Logo.Width > 0)
        Assert.EndsWith("JalriRa.dll", oPlugin.DLLFile)
        ' Separators are shown as "-", so the list checks both the item texts and their order.
        Assert.Equal({"Settings", "-", "Get Images", "Generate Changes Report"}, oPlugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text)).ToArray)
    End Sub
End Class
