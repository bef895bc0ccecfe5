Public Class SmokeTests
    <Fact>
    Public Sub Logo()
        Dim oPI As New JalriRa.PreProcessorPlugin
        Assert.NotNull(oPI.Logo)
        Dim s As New JalriRa.clsPluginSettings
        s.Calculations.Add(New JalriRa.SellingPriceCalculation With {.SP3CalculatedOn = JalriRa.SellingPriceCalculation.enumZalletoPrice.Dealer})
        Dim x = s.SerializeToXML
        Console.WriteLine(x)
        Dim s2 = JalriRa.clsPluginSettings.DeserializeFromXML(x)
        Assert.Equal(JalriRa.SellingPriceCalculation.enumZalletoPrice.Dealer, s2.Calculations(0).SP3CalculatedOn)
    End Sub
End Class
