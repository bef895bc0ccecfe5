Imports JalriRa
Imports J2BasePI
Imports Price = JalriRa.SellingPriceCalculation.enumZalletoPrice

''' <summary>The ';' stock price list with the ',' catalogue.</summary>
Public Class StockImportTests
    ''' <summary>
    ''' Fifteen ';'-separated columns. The worked numbers show the fifth column as the dealer price,
    ''' the sixth as the reseller price and the seventh as the end-user price. These are followed by
    ''' weight, three category levels, a date, two stock counts and an incoming count.
    ''' </summary>
    Private Const Header As String = "products_model;products_description;manufacturers_name;products_manufacturers_model;pricedealer;Dealer;prezzoenduser;peso;CatNome1;CatNome2;CatNome3;dataarrivo;mag_italia;mag_germania;in_arrivo"

    ''' <summary>The worked examples of PI.class.vb: Dealer 80, rate 0.8, Freight 5, amount 2, perc 10; SP1 on EndUser 150 with 20 %.</summary>
    Friend Shared Function AcmeCalculation() As SellingPriceCalculation
        ' Standard cost: 80 / 0.8 = 100, plus 2 is 102, times 1.1 is 112.20, plus freight 5 gives
        ' 117.20. SP1: 150 / 0.8 = 187.50, times 1.2 gives 225, with no freight.
        ' SellingPrice2UpdateOnlyOnInsert puts StkSelling2 in the insert-only field list.
        Return New SellingPriceCalculation With {.Name = "Acme", .Freight = 5, .StdCostCalculatedOn = Price.Dealer, .StdCostMarkupAmount = 2, .StdCostMarkupPerc = 10,
            .SP1CalculatedOn = Price.EndUser, .SellingPrice1MarkupPerc = 20, .SellingPrice1AddFreight = False, .SellingPrice2UpdateOnlyOnInsert = True}
    End Function

    Friend Shared Function NewSettings(ParamArray Calculations() As SellingPriceCalculation) As clsPluginSettings
        ' A margin of 25 comes out as 0.25 in StkProtectedMargin, and "5000" is what StkNomCOGS
        ' gets.
        Dim oSettings As New clsPluginSettings With {.DefaultProtectedMargin = 25, .NominalCOGSDefault = "5000"}
        oSettings.Calculations.AddRange(Calculations)
        Return oSettings
    End Function

    Friend Shared Function WriteStock(oHost As PluginHost, Name As String, ParamArray Rows() As String) As String
        ' The header always comes first, so rows start at the second line.
        Return oHost.WriteFile(Name, {Header}.Concat(Rows).ToArray)
    End Function

    Friend Shared Function WriteCatalogue(oHost As PluginHost, Name As String) As String
        ' Two rows for AB12, English and Italian, and none for CD34.
        Return oHost.WriteFile(Name, "NAME,LANGUAGE,IMAGE NAME,PDF,DETAILED DESCRIPTION",
                               "AB12,Inglese (U.S.A.),ab12.jpg,,Long text",
                               "AB12,Italian,ab12-it.jpg,ab12.pdf,Testo lungo")
    End Function

    Private Shared Function Import(oHost As PluginHost, ParamArray Rows() As String) As Dictionary(Of String, XElement)
        ' The order matters: the first file is read as the price list and the second as the
        ' catalogue.
        Return oHost.Import(WriteStock(oHost, "stock.csv", Rows), WriteCatalogue(oHost, "catalogue.csv"))
    End Function

    Private Shared Function StockRow(oResult As Dictionary(Of String, XElement), Code As String) As XElement
        ' Single throws unless exactly one row has this code.
        Return oResult("Stocks").<Row>.Single(Function(r) r.<StkCode>.Value = Code)
    End Function

    <Fact>
    Public Sub ImportGivesTheHostsTables()
        Dim oHost As New PluginHost(NewSettings(AcmeCalculation()))
        ' The lower-case "ab12" is looked up as "AB12", and the weight "1,5" comes out as "1.5".
        ' AB12 has three category levels (Audio, Speakers, Small), while CD34 stops at two.
        Dim oResult = Import(oHost, "ab12;Widget one;Acme;W-1;80;100;150;1,5;Audio;Speakers;Small;2026-01-15;3;4;5",
                                    "CD34;Widget two;Acme;W-2;80;100;150;2;Audio;Amps;;2026-01-15;0;0;0")

        ' The table keys come out in this fixed order.
        Assert.Equal({"Stocks", "WebCategories", "WebCategoryItems", "StkCateg", "StkGroup", "ExtraData", "Brands", "StockBC"}, oResult.Keys.ToArray)
        Dim oStock = StockRow(oResult, "AB12")
        ' (100 + 2) * 1.1 + freight 5.00 = 117.20; SP1 150 / 0.8 * 1.2 = 225; SP2 reseller 100 / 0.8 + freight = 130;
        ' SP3 and SP4 on NULL keep only the freight.
        Assert.Equal(117.2D, CDec(oStock.<StkStdCost>.Single))
        ' SP3 and SP4 are calculated on NULL, so they hold only the freight, 5.
        Assert.Equal({225D, 130D, 5D, 5D}, {1, 2, 3, 4}.Select(Function(i) CDec(oStock.Element("StkSelling" & i))).ToArray)
        Assert.Equal("StkDesc, StkUnitDivisible, StkNomCOGS, StkNomIncome, StkNomAsset, StkNomWIP, StkSelling2", oStock.@InsertOnlyFieldList)
        Assert.Equal(0.25D, CDec(oStock.<StkProtectedMargin>.Single))
        Assert.Equal("1.5", oStock.<StkUnitWeight>.Value)
        Assert.Equal("Acme:W-1", oStock.<StkShortDesc>.Value)
        Assert.Equal("SUP1", oStock.<StkSupplier>.Value)

        Dim oBrand = oResult("Brands").<Row>.Single
        Assert.Equal("Acme", oBrand.<BDescription>.Value)
        Assert.Equal(oBrand.<BUID>.Value, oStock.<StkBrand>.Value)
        Assert.Equal(oBrand.<BUID>.Value, StockRow(oResult, "CD34").<StkBrand>.Value)

        ' Codes are numbered from 001 in the order first seen. StkCateg comes from the first
        ' category level and StkGroup from the second, so Speakers is 001 and Amps is 002.
        Assert.Equal({"001|Audio"}, oResult("StkCateg").<Row>.Select(Function(r) r.<SCCode>.Value & "|" & r.<SCDesc>.Value).ToArray)
        Assert.Equal({"001|Speakers", "002|Amps"}, oResult("StkGroup").<Row>.Select(Function(r) r.<SGCode>.Value & "|" & r.<SGDesc>.Value).ToArray)
        Assert.Equal({"001", "001"}, {oStock.<StkCateg>.Value, oStock.<StkGroup>.Value})
        Assert.Equal("002", StockRow(oResult, "CD34").<StkGroup>.Value)

        ' Web categories form a tree through WCBacklinkUID, each level pointing at the one above
        ' it. An item links to its deepest non-empty level: Small for AB12, and Amps for CD34,
        ' whose third level is empty.
        Dim UID = Function(Description As String) oResult("WebCategories").<Row>.Single(Function(r) r.<WCDescription>.Value = Description)
        Assert.Empty(UID("Audio").<WCBacklinkUID>)
        Assert.Equal(UID("Audio").<WCUID>.Value, UID("Speakers").<WCBacklinkUID>.Value)
        Assert.Equal(UID("Speakers").<WCUID>.Value, UID("Small").<WCBacklinkUID>.Value)
        Assert.Equal(UID("Audio").<WCUID>.Value, UID("Amps").<WCBacklinkUID>.Value)
        Assert.Equal({"AB12|" & UID("Small").<WCUID>.Value, "CD34|" & UID("Amps").<WCUID>.Value},
                     oResult("WebCategoryItems").<Row>.Select(Function(r) r.<WCIItemCode>.Value & "|" & r.<WCIWCUID>.Value).ToArray)

        Dim oExtraData = oResult("ExtraData").<Row>.Where(Function(r) r.@OrigICDERefCode.StartsWith("@SAB12|")).ToList
        ' Five ExtraData rows for AB12. The assertions below show the first holding "Widget one
        ' (W-1)", the second holding XML of the stock counts, and the last three holding the
        ' image, the PDF and the long text.
        Assert.Equal({"@SAB12|6,0", "@SAB12|6,1", "@SAB12|6,3", "@SAB12|6,4", "@SAB12|6,5"}, oExtraData.Select(Function(r) r.@OrigICDERefCode).ToArray)
        Assert.Equal("Widget one (W-1)", oExtraData(0).<EDData>.Value)
        Dim oWebData = XElement.Parse(oExtraData(1).<EDData>.Value)
        Assert.Equal({"3", "4", "5"}, {oWebData...<Italia>.Value, oWebData...<Germany>.Value, oWebData.<Incoming>.Value})
        ' English wins, Italian fills what English left empty.
        Assert.Equal({"ab12.jpg", "ab12.pdf", "Long text"}, oExtraData.Skip(2).Select(Function(r) r.<EDData>.Value).ToArray)
        ' CD34 has no catalogue row, so it gets only the two rows built from the price list.
        Assert.Equal(2, oResult("ExtraData").<Row>.Count(Function(r) r.@OrigICDERefCode.StartsWith("@SCD34|")))
        Assert.Empty(oHost.Warnings)
    End Sub

    <Fact>
    Public Sub RowRulesSkipWarnOrZeroThePrices()
        ' The second calculation marks the brand "Gone" as skipped.
        Dim oHost As New PluginHost(NewSettings(AcmeCalculation(), New SellingPriceCalculation With {.Name = "Gone", .Skip = True}))
        Dim oResult = Import(oHost, "AB12;Bad price;Acme;W-1;abc;100;150;1;Audio;;;;;;",
                                    ";No code;Acme;W-0;80;100;150;1;Audio;;;;;;",
                                    "CD34;Dealer above reseller;Acme;W-2;120;100;150;1;Audio;;;;;;",
                                    "EF56;Skipped brand;Gone;W-3;80;100;150;1;Video;;;;;;")

        ' Only CD34 survives. AB12 has a non-numeric dealer price, the second row has no code, and
        ' EF56's brand is skipped.
        Assert.Equal({"CD34"}, oResult("Stocks").<Row>.Select(Function(r) r.<StkCode>.Value).ToArray)
        Dim oStock = StockRow(oResult, "CD34")
        ' A dealer price above the reseller price sets all four selling prices to zero.
        Assert.Equal({0D, 0D, 0D, 0D}, {1, 2, 3, 4}.Select(Function(i) CDec(oStock.Element("StkSelling" & i))).ToArray)
        ' The standard cost stays: (120 / 0.8 + 2) * 1.1 + freight 7.50.
        Assert.Equal(174.7D, CDec(oStock.<StkStdCost>.Single))
        Dim Warnings = oHost.Warnings
        ' One warning for each rejected row, in row order. The skipped brand gives no warning.
        Assert.Equal(3, Warnings.Count)
        Assert.StartsWith("Invalid Dealer Price!", Warnings(0))
        Assert.StartsWith("Invalid Article Number!", Warnings(1))
        Assert.StartsWith("Invalid Dealer Price / Price Reseller!", Warnings(2))
        ' A skipped brand still brings its brand and categories.
        Assert.Contains("Gone", oResult("Brands").<Row>.<BDescription>.Select(Function(b) b.Value))
        Assert.Contains("Video", oResult("StkCateg").<Row>.<SCDesc>.Select(Function(b) b.Value))
    End Sub

    <Fact>
    Public Sub BrandWithoutCalculationFallsBackToTheDefaultOrFails()
        ' The unnamed calculation is the fallback for brands without their own. SP1 on Dealer: 80
        ' / 0.8 = 100, plus 1 gives 101, with freight 0.
        Dim oHost As New PluginHost(NewSettings(AcmeCalculation(), New SellingPriceCalculation With {.Freight = 0, .SP1CalculatedOn = Price.Dealer, .SellingPrice1MarkupAmount = 1}))
        Dim oStock = StockRow(Import(oHost, "AB12;Other brand;Other;W-1;80;100;150;1;Audio;;;;;;"), "AB12")
        Assert.Equal(101D, CDec(oStock.<StkSelling1>.Single))

        oHost = New PluginHost(NewSettings(AcmeCalculation()))
        ' Without an unnamed calculation, an unknown brand stops the whole import.
        Dim ex = Assert.Throws(Of Exception)(Sub() Import(oHost, "AB12;Other brand;Other;W-1;80;100;150;1;Audio;;;;;;"))
        Assert.Equal("There is not Calculation set for Brand 'Other'", ex.Message)
    End Sub

    <Fact>
    Public Sub CalculationOffLeavesPricesAndMarginOut()
        Dim oCalculation = AcmeCalculation()
        oCalculation.CalculateSPAndStdCost = False
        Dim oHost As New PluginHost(NewSettings(oCalculation))
        Dim oStock = StockRow(Import(oHost, "AB12;Widget;Acme;W-1;80;100;150;1;Audio;;;;;;"), "AB12")
        ' No selling-price, standard-cost or margin elements are written, but the nominal COGS
        ' default is still set.
        Assert.Empty(oStock.Elements.Where(Function(e) e.Name.LocalName.StartsWith("StkSelling") OrElse e.Name.LocalName = "StkStdCost" OrElse e.Name.LocalName = "StkProtectedMargin"))
        Assert.Equal("5000", oStock.<StkNomCOGS>.Value)
    End Sub

    <Fact>
    Public Sub CancelledExchangeRateStopsTheImport()
        ' Rate Nothing makes the host cancel the exchange-rate request.
        Dim oHost As New PluginHost(NewSettings(AcmeCalculation())) With {.Rate = Nothing}
        Dim ex = Assert.Throws(Of Exception)(Sub() Import(oHost, "AB12;Widget;Acme;W-1;80;100;150;1;Audio;;;;;;"))
        Assert.Equal("Did not get Exchange Rate for 'EUR'", ex.Message)
    End Sub
End Class
