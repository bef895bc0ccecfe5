Imports JalriRa
Imports MiniExcelLibs
Imports CambiumPrice = JalriRa.CambiumSellingPriceCalculation.enumCambiumPrice

''' <summary>Photos.xml, Cambium*.xlsx and the file dispatch.</summary>
Public Class FileImportTests
    ''' <summary>The source folder is the test's own: the catalogue that PreProcessData reads from it is absent.</summary>
    Private Shared Function NewHost(ParamArray Calculations() As CambiumSellingPriceCalculation) As PluginHost
        ' CambiumCalculations is the only list that gets calculations. The serialized XML becomes
        ' the settings the host hands to the plug-in, and 1.1 is the rate that the worked prices
        ' below use.
        Dim oHost As New PluginHost(Nothing)
        Dim oSettings As New clsPluginSettings With {.FTPDirectory = oHost.Folder.FullName, .FTPCatalogueFileName = "none.csv"}
        oSettings.CambiumCalculations.AddRange(Calculations)
        oHost.SettingsXML = oSettings.SerializeToXML
        oHost.Rate = 1.1D
        Return oHost
    End Function

    ''' <summary>
    ''' Name may include a sub folder, which is created first. The 4×3 size is checked again after
    ''' the picture has been encoded into the import result.
    ''' </summary>
    Private Shared Function WriteJpeg(oHost As PluginHost, Name As String) As String
        Dim FilePath As String = Path.Combine(oHost.Folder.FullName, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        Using oBitmap As New Bitmap(4, 3)
            oBitmap.Save(FilePath, Imaging.ImageFormat.Jpeg)
        End Using
        Return FilePath
    End Function

    <Fact>
    Public Sub PhotosGiveItemPhotos()
        Dim oHost = NewHost()
        WriteJpeg(oHost, "Photos/A1.jpg")
        Dim FullPath As String = WriteJpeg(oHost, "elsewhere/B2.jpg")
        ' There are three rows: a ".\" path relative to the source folder, a lowercase "filepath"
        ' attribute with an absolute path and its own InsertOnlyFieldList, and an empty row. The
        ' second row still yields B2.jpg, so the attribute name matches whatever its case.
        Dim oResult = oHost.Import(oHost.WriteFile("Photos.xml", "<ItemPhotos>",
                                                    "<Row FilePath="".\Photos\A1.jpg""><IPRefCode>AB12</IPRefCode></Row>",
                                                    $"<Row filepath=""{FullPath}"" InsertOnlyFieldList=""IPPhoto""><IPRefCode>CD34</IPRefCode></Row>",
                                                    "<Row />", "</ItemPhotos>"))
        ' The tables come back in this order, photos first, then StockBC.
        Assert.Equal({"ItemPhotos", "StockBC"}, oResult.Keys.ToArray)
        Dim oRows = oResult("ItemPhotos").Elements.ToList
        Assert.Equal({"S", "S"}, oRows.Take(2).Select(Function(r) r.<IPType>.Value).ToArray)
        Assert.Equal({"A1.jpg", "B2.jpg"}, oRows.Take(2).Select(Function(r) r.<IPOrigFileName>.Value).ToArray)
        ' The first row, which has no list, gets the full field list. The second keeps the
        ' "IPPhoto" it was given.
        Assert.Equal({"IPRefCode, IPType, IPOrigFileName, IPPhoto, IPPhotoThumbnail, IPRefUID", "IPPhoto"}, oRows.Take(2).Select(Function(r) r.@InsertOnlyFieldList).ToArray)
        ' IPPhoto holds the image as base64, and decoding it gives back a 4×3 JPEG.
        Using oImage = Image.FromStream(New MemoryStream(Convert.FromBase64String(oRows(0).<IPPhoto>.Value)))
            Assert.Equal(Imaging.ImageFormat.Jpeg, oImage.RawFormat)
            Assert.Equal(New Size(4, 3), oImage.Size)
        End Using
        ' The empty row stays in the table as an empty element with no attributes.
        Assert.True(oRows(2).IsEmpty)
        Assert.Empty(oRows(2).Attributes)
    End Sub

    <Fact>
    Public Sub PhotoRowsNeedAnImageFile()
        Dim oHost = NewHost()
        ' Assert.Throws(Of Exception) needs exactly that type, so a derived exception would fail
        ' the test. The message shows the relative path resolved against the source folder.
        Dim ex = Assert.Throws(Of Exception)(Sub() oHost.Import(oHost.WriteFile("Photos.xml", "<ItemPhotos><Row FilePath="".\Photos\none.jpg"">x</Row></ItemPhotos>")))
        Assert.Equal($"Image file '{Path.Combine(oHost.Folder.FullName, "Photos", "none.jpg")}' not found!", ex.Message)
        ex = Assert.Throws(Of Exception)(Sub() oHost.Import(oHost.WriteFile("Photos.xml", "<ItemPhotos><Row Path=""x.jpg"">x</Row></ItemPhotos>")))
        Assert.Equal("Attribute 'FilePath' not found!", ex.Message)
    End Sub

    ''' <summary>
    ''' Five heading rows come first and printHeader is False, so the first data row sits at sheet
    ''' row 6 in columns A to D.
    ''' </summary>
    Private Shared Function WriteWorkbook(oHost As PluginHost, Name As String, ParamArray Rows()() As String) As String
        Dim FilePath As String = Path.Combine(oHost.Folder.FullName, Name)
        Dim oSheet = Enumerable.Range(1, 5).Select(Function(i) New String() {"Heading " & i, "", "", ""}).Concat(Rows).
            Select(Function(r) CType(New Dictionary(Of String, Object) From {{"A", r(0)}, {"B", r(1)}, {"C", r(2)}, {"D", r(3)}}, IDictionary(Of String, Object)))
        MiniExcel.SaveAs(FilePath, oSheet.ToList, printHeader:=False)
        Return FilePath
    End Function

    ''' <summary>The worked example of PI.class.vb: NET 1,234.50 at rate 1.1, discount 20, freight 5, amount 10, perc 25.</summary>
    Private Shared Function RouterCalculation() As CambiumSellingPriceCalculation
        Return New CambiumSellingPriceCalculation With {.Name = "Routers", .DealerDiscount = 20, .Freight = 5, .StdCostMarkupAmount = 10, .StdCostMarkupPerc = 25,
            .SellingPrice1MarkupPerc = 10, .SellingPrice1MarkupAmount = 5, .SellingPrice2UpdateOnlyOnInsert = True}
    End Function

    <Fact>
    Public Sub CambiumPriceListGivesStocks()
        ' The dollar sign and thousands separator in "$1,234.50" are accepted. The switch row,
        ' priced on the end-user list price at freight 0, turns 110 at rate 1.1 into 100.
        Dim oHost = NewHost(RouterCalculation(), New CambiumSellingPriceCalculation With {.Freight = 0, .SP1CalculatedOn = CambiumPrice.EndUserListPrice})
        Dim oResult = oHost.Import(WriteWorkbook(oHost, "Cambium-prices.xlsx", {"r1-a", "Router", "routers", "$1,234.50"}, {"", "Blank", "Routers", "10"},
                                                 {"sw-9", "Switch", "Switches", "110"}))
        Assert.Equal({"Stocks", "StockBC"}, oResult.Keys.ToArray)
        Dim oRows = oResult("Stocks").<Row>.ToList
        ' Lowercase article numbers come out in upper case.
        Assert.Equal({"R1-A", "SW-9"}, oRows.Select(Function(r) r.<StkCode>.Value).ToArray)
        ' SP1 on Landed 1167.16: * 1.1 + 5 + freight 44.89; SP2 on the discounted 897.82 + freight; SP3, SP4 on NULL + freight.
        Assert.Equal({1333.766D, 942.71D, 44.89D, 44.89D, 1190.89D}, {"StkSelling1", "StkSelling2", "StkSelling3", "StkSelling4", "StkStdCost"}.Select(Function(f) CDec(oRows(0).Element(f))).ToArray)
        ' StkSelling2 is in the list because this calculation sets
        ' SellingPrice2UpdateOnlyOnInsert.
        Assert.Equal("StkUnitDivisible, StkNomCOGS, StkNomIncome, StkNomAsset, StkNomWIP, StkSelling2", oRows(0).@InsertOnlyFieldList)
        Assert.Equal(100D, CDec(oRows(1).<StkSelling1>.Single))
        ' The blank article number is on sheet row 7 (five headings, then r1-a on row 6). It is
        ' skipped with a warning and the import goes on.
        Assert.Equal("Invalid Article Number!" & Environment.NewLine & "Row 7 will be skipped!", oHost.Warnings.Single)
    End Sub

    <Fact>
    Public Sub CambiumCalculationRules()
        Dim oCalculation = RouterCalculation()
        oCalculation.CalculateSPAndStdCost = False
        Dim oHost = NewHost(oCalculation)
        Dim oRow = oHost.Import(WriteWorkbook(oHost, "Cambium.xlsx", {"r1-a", "Router", "Routers", "1234.50"}))("Stocks").<Row>.Single
        ' With CalculateSPAndStdCost off, the row carries only the code: no prices, costs or
        ' insert-only list.
        Assert.Equal({"StkCode"}, oRow.Elements.Select(Function(e) e.Name.LocalName).ToArray)

        Dim ex = Assert.Throws(Of Exception)(Sub() oHost.Import(WriteWorkbook(oHost, "Cambium-2.xlsx", {"sw-9", "Switch", "Switches", "110"})))
        ' A category with no calculation stops the whole import with a plain Exception instead of
        ' skipping the row.
        Assert.Equal("There is no Calculation set for Category 'Switches'", ex.Message)
    End Sub

    <Fact>
    Public Sub OtherFilesAreRefusedWithTheNamingRule()
        Dim oHost = NewHost()
        ' This imports a file with the given name and returns the NotImplementedException message.
        ' The outcome depends on the extension first and then on the name: ".txt" is not handled
        ' at all, ".xml" must be exactly Photos.xml, and ".xlsx" must match Cambium*.xlsx.
        Dim Refused = Function(Name As String) Assert.Throws(Of NotImplementedException)(Function() oHost.Import(oHost.WriteFile(Name, "x"))).Message
        Assert.Equal("Files of extension type '.txt' are not implemented!", Refused("prices.txt"))
        Assert.Equal("Files of extension type '.xml' must be named one of the following:" & Environment.NewLine & "'Photos.xml'", Refused("Photo.xml"))
        Assert.Equal("Files of extension type '.xlsx' must be named one of the following:" & Environment.NewLine & "'Cambium*.xlsx'", Refused("prices.xlsx"))
    End Sub
End Class
