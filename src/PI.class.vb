' Turns supplier import files into the XML sections a host inter-company data exchange importer
' consumes, keyed by names such as Stocks, ExtraData and StockBC. PreProcessData picks a path from
' the stream's type and the file's extension and name: a semicolon CSV with an optional comma
' catalogue, a Photos.xml photo table, or an .xlsx price list. With no stream given, settings
' fetched through the SettingsAction event name an FTP or local source that is first read into
' memory. Prices are converted with a rate from the GetExchangeRate event and marked up by
' calculations held in the same settings.
Imports System.Windows.Forms
Imports IBSPI
Imports J2.J2EventArg
Imports J2BasePI
Imports J2

''' <summary>
''' Inter-Company Data Exchange pre-processor for Zalleto price lists, catalogues and photo links.
''' </summary>
Public Class PreProcessorPlugin
    Implements IBSPI.IInterCompanyDataExchangePreProcessor
    Implements iJ2BasePI, iJ2BaseSettingsPI

#Region "Properties"

    ''' <summary>
    ''' Raised for per-row warnings that skip an article and for the closing success message. Errors
    ''' that abort a whole run are thrown to the caller instead.
    ''' </summary>
    Public Event LogMessage As iLogMessages.LogMessageEventHandler Implements iLogMessages.LogMessage
    ''' <summary>
    ''' The handler receives the source currency from the settings and must put a boxed Decimal in
    ''' ReturnObject. Setting Cancel makes both price paths throw before any row is read. A
    ''' non-Decimal value fails at the DirectCast.
    ''' </summary>
    Public Event GetExchangeRate As ReturnObjectEventHandler Implements IInterCompanyDataExchangePreProcessor.GetExchangeRate

#Region "General Section"

    ''' <summary>
    ''' Reported through PreProcessorType. No code in this class assigns it after this initialiser.
    ''' </summary>
    Private _PreProcessorType As IBSPI.enumPreProcessorType = enumPreProcessorType.XMLImport

    Public ReadOnly Property FileDialogFilter As String Implements IInterCompanyDataExchangePreProcessor.FileDialogFilter
        Get
            ' Offers three filters. The third shows only .xlsx files whose names carry the prefix
            ' that PreProcessData later requires, so the dialog and the dispatch agree on which
            ' workbooks are accepted.
            Return ("Delimited Flat File (*.csv)|*.csv|Photo Link Table (*.xml)|*.xml|Cambium XLSX File|Cambium*.xlsx")
        End Get
    End Property

    ''' <summary>
    ''' Always reports IMPORT; the class handles inbound data only, and ExportTransaction is empty.
    ''' </summary>
    Public ReadOnly Property FileLocation As enumFileLocation Implements IInterCompanyDataExchangePreProcessor.FileLocation
        Get
            Return IBSPI.enumFileLocation.IMPORT
        End Get
    End Property

    Public ReadOnly Property PreProcessorType As enumPreProcessorType Implements IInterCompanyDataExchangePreProcessor.PreProcessorType
        Get
            Return _PreProcessorType
        End Get
    End Property

    ''' <summary>
    ''' Entry point for the host. It returns the dictionary built by exactly one of the three
    ''' private paths, or throws. The SupplierCode is passed only to the CSV path, where it fills
    ''' StkSupplier.
    ''' </summary>
    Public Function PreProcessData(oDataStream As System.IO.StreamReader, oDataStream2 As IO.StreamReader, SupplierCode As String) As System.Collections.Generic.Dictionary(Of String, XElement) Implements IInterCompanyDataExchangePreProcessor.PreProcessData
        ' With no stream given, the configured source is loaded into a MemoryStream. That stream
        ' type then routes to the CSV path, and an empty source yields an empty stream rather than
        ' Nothing.
        If oDataStream Is Nothing Then oDataStream = New IO.StreamReader(GetFTPFileContents())
        ' The catalogue is resolved the same way, so the CSV path always gets a catalogue reader
        ' when called from here, even if the catalogue file is empty.
        If oDataStream2 Is Nothing Then oDataStream2 = New IO.StreamReader(GetFTPCatalogFileContents())

        If oDataStream IsNot Nothing Then

            ' Dispatch compares upper-cased type names, so the host's own stream class is
            ' recognised by the name string "FTPDataStream" without referencing its type.
            Select Case oDataStream.BaseStream.GetType.Name.ToUpperInvariant
                Case GetType(IO.FileStream).Name.ToUpperInvariant
                    Dim fInfo As New System.IO.FileInfo(CType(oDataStream.BaseStream, IO.FileStream).Name)
                    ' Extension checks ignore case, so "PRICES.CSV" takes the CSV path like
                    ' "prices.csv".
                    If fInfo.Extension.Equals(".csv", StringComparison.InvariantCultureIgnoreCase) Then
                        Return PreProcessStockData(oDataStream, oDataStream2, SupplierCode)
                    ElseIf _
                        fInfo.Extension.Equals(".xml", StringComparison.InvariantCultureIgnoreCase) Then
                        'Photo.xml
                        'Photos\R8FG-42CIxxx.jpg
                        If fInfo.Name.Equals("Photos.xml", StringComparison.InvariantCultureIgnoreCase) Then
                            ' The folder of Photos.xml is passed on so that FilePath values
                            ' starting with ".\" resolve relative to the table itself.
                            Return PreProcessPhotoData(oDataStream, SupplierCode, fInfo.Directory)
                        Else
                            Throw New NotImplementedException(
                                "Files of extension type '{0}' must be named one of the following:".FormatWith(
                                    fInfo.Extension) & System.Environment.NewLine &
                                "'Photos.xml'")
                        End If
                    ElseIf fInfo.Extension.Equals(".xlsx", StringComparison.InvariantCultureIgnoreCase) Then
                        ' Only the name without extension is tested, and the prefix match ignores
                        ' case; any other .xlsx name is rejected with a message listing the
                        ' required pattern.
                        If fInfo.NameOnly.StartsWith("Cambium", StringComparison.InvariantCultureIgnoreCase) Then
                            Return PreProcessCambiumData(oDataStream, SupplierCode, fInfo.Directory)
                        Else
                            Throw New NotImplementedException(
                                String.Format("Files of extension type '{0}' must be named one of the following:", fInfo.Extension) & System.Environment.NewLine &
                                "'Cambium*.xlsx'")
                        End If
                    Else
                        Throw New NotImplementedException(
                            "Files of extension type '{0}' are not implemented!".FormatWith(fInfo.Extension))
                    End If
                ' In-memory and host streams carry no file name, so they are always treated as the
                ' semicolon CSV stock format.
                Case "FTPDataStream".ToUpperInvariant, GetType(IO.MemoryStream).Name.ToUpperInvariant
                    Return PreProcessStockData(oDataStream, oDataStream2, SupplierCode)
                Case Else
                    Throw New NotImplementedException(
                        "Data Streams of type '{0}' are not implemented!".FormatWith(oDataStream.BaseStream.GetType.FullName))
            End Select

        Else
            Throw New J2Errors.myAppException("No import file!")
        End If
    End Function

    ''' <summary>
    ''' Returns the configured price file as a UTF-8 MemoryStream. A directory beginning with "FTP"
    ''' is fetched with an FTP name list followed by a download; any other value is read as a local
    ''' folder. Settings are read fresh on each call.
    ''' </summary>
    Private Function GetFTPFileContents() As IO.MemoryStream
        Dim oPluginSettings As clsPluginSettings = Nothing

        ' Asks the host, through the SettingsAction event, for the stored "General" settings XML.
        ' The handler fills SettingValue on the same args object.
        Dim oArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetExistingSettings, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oArgs)
        If oArgs.SettingValue IsNot Nothing Then
            oPluginSettings = clsPluginSettings.DeserializeFromXML(oArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        Dim FTPDirectory As String = oPluginSettings.FTPDirectory
        Dim FTPFileName As String = oPluginSettings.FTPFileName
        Dim FileContents As String = ""

        If FTPDirectory.StartsWith("FTP", StringComparison.InvariantCultureIgnoreCase) = True Then
            Dim request As System.Net.WebRequest

            Dim oItems As String()

            ' Create the request object with the full path
            request = System.Net.WebRequest.Create(FTPDirectory)

            ' Set the Credentials property
            request.Credentials = New System.Net.NetworkCredential(oPluginSettings.FTPUserName, oPluginSettings.FTPCredentialsPassword)

            ' Set the request object to perform the NLST command (Name List)
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

            ' Get the FTP Server's Response Stream
            Using response As System.Net.WebResponse = request.GetResponse()
                Using responseStream As IO.Stream = response.GetResponseStream()
                    ' Read the names of all the files directly under the FTP directory.
                    oItems = New IO.StreamReader(responseStream).ReadToEnd.Split(vbCrLf)

                    ' Look for the file in the list and take over its actual name.
                    For Each Item As String In (From f As String In oItems Where f <> "." AndAlso f <> ".." Select f.Trim)
                        ' Names are trimmed before an ignore-case comparison. If no listed name
                        ' matches, FTPFileName keeps its configured spelling, and the download
                        ' below uses that spelling.
                        If Item.Equals(FTPFileName, StringComparison.InvariantCultureIgnoreCase) = True Then
                            FTPFileName = Item
                            Exit For
                        End If
                    Next
                End Using
            End Using

            ' Now that we have the actual name of the file, create a new request object.
            ' Notice that the fully path and the name of item to download, are there.
            request = System.Net.WebRequest.Create(FTPDirectory.EnsureEndsWith("/") & FTPFileName)

            ' Set our Credential property
            request.Credentials = New System.Net.NetworkCredential(oPluginSettings.FTPUserName, oPluginSettings.FTPCredentialsPassword)

            ' The second request downloads the whole file into a string before any parsing, so the
            ' full file is held in memory twice, as a string and then as bytes.
            request.Method = System.Net.WebRequestMethods.Ftp.DownloadFile

            ' Get the Response Stream of the File
            Using response As System.Net.WebResponse = request.GetResponse()
                Using responseStream As IO.Stream = response.GetResponseStream()
                    ' Read it into a String, which has the data.
                    FileContents = New IO.StreamReader(responseStream).ReadToEnd
                End Using
            End Using
        Else
            ' Non-FTP values are treated as a local or network folder, and the file name from
            ' settings is combined under it.
            Dim oFileInfo As IO.FileInfo = New IO.DirectoryInfo(FTPDirectory).CombineFile(FTPFileName)
            ' A missing local file leaves FileContents empty, so the caller gets a zero-length stream
            ' rather than an error.
            If oFileInfo.Exists Then
                Using oFStream As IO.FileStream = oFileInfo.OpenRead
                    FileContents = oFStream.ReadToEnd
                End Using
            End If
        End If

        ' Contents are re-encoded as UTF-8 bytes. The StreamReader the caller wraps around this
        ' stream decodes them back through the same encoding.
        Return New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(FileContents))
    End Function

    ''' <summary>
    ''' Same flow as GetFTPFileContents, but it fetches FTPCatalogueFileName from the same directory
    ''' and with the same credentials. It supplies the comma catalogue used for image, PDF and
    ''' description links.
    ''' </summary>
    Private Function GetFTPCatalogFileContents() As IO.MemoryStream
        Dim oPluginSettings As clsPluginSettings = Nothing

        Dim oArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetExistingSettings, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oArgs)
        If oArgs.SettingValue IsNot Nothing Then
            oPluginSettings = clsPluginSettings.DeserializeFromXML(oArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        Dim FTPDirectory As String = oPluginSettings.FTPDirectory
        Dim FTPFileName As String = oPluginSettings.FTPCatalogueFileName
        Dim FileContents As String = ""

        ' The same "FTP" prefix rule picks the network or local branch for the catalogue as for
        ' the price file.
        If FTPDirectory.StartsWith("FTP", StringComparison.InvariantCultureIgnoreCase) = True Then
            Dim request As System.Net.WebRequest

            Dim oItems As String()

            ' Create the request object with the full path
            request = System.Net.WebRequest.Create(FTPDirectory)

            ' Set the Credentials property
            request.Credentials = New System.Net.NetworkCredential(oPluginSettings.FTPUserName, oPluginSettings.FTPCredentialsPassword)

            ' Set the request object to perform the NLST command (Name List)
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

            ' Get the FTP Server's Response Stream
            Using response As System.Net.WebResponse = request.GetResponse()
                Using responseStream As IO.Stream = response.GetResponseStream()
                    ' Read the names of all the files directly under the FTP directory.
                    oItems = New IO.StreamReader(responseStream).ReadToEnd.Split(vbCrLf)

                    ' Look for the file in the list and take over its actual name.
                    For Each Item As String In (From f As String In oItems Where f <> "." AndAlso f <> ".." Select f.Trim)
                        If Item.Equals(FTPFileName, StringComparison.InvariantCultureIgnoreCase) = True Then
                            FTPFileName = Item
                            Exit For
                        End If
                    Next
                End Using
            End Using

            ' Now that we have the actual name of the file, create a new request object.
            ' Notice that the fully path and the name of item to download, are there.
            request = System.Net.WebRequest.Create(FTPDirectory.EnsureEndsWith("/") & FTPFileName)

            ' Set our Credential property
            request.Credentials = New System.Net.NetworkCredential(oPluginSettings.FTPUserName, oPluginSettings.FTPCredentialsPassword)

            request.Method = System.Net.WebRequestMethods.Ftp.DownloadFile

            ' Get the Response Stream of the File
            Using response As System.Net.WebResponse = request.GetResponse()
                Using responseStream As IO.Stream = response.GetResponseStream()
                    ' Read it into a String, which has the data.
                    FileContents = New IO.StreamReader(responseStream).ReadToEnd
                End Using
            End Using
        Else
            ' As with the price file, a missing local catalogue leaves FileContents empty, and an
            ' empty stream is returned.
            Dim oFileInfo As IO.FileInfo = New IO.DirectoryInfo(FTPDirectory).CombineFile(FTPFileName)
            If oFileInfo.Exists Then
                Using oFStream As IO.FileStream = oFileInfo.OpenRead
                    FileContents = oFStream.ReadToEnd
                End Using
            End If
        End If

        Return New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(FileContents))
    End Function

    ''' <summary>
    ''' Reads an .xlsx price list into Stocks Update rows. Each data row is priced through the
    ''' calculation named after its category column, after converting the net price by the exchange
    ''' rate. The SupplierCode and RootDir parameters are not read here.
    ''' </summary>
    Private Function PreProcessCambiumData(oDataStream As System.IO.StreamReader, SupplierCode As String, RootDir As IO.DirectoryInfo) As System.Collections.Generic.Dictionary(Of String, XElement)
        Dim oPluginSettings As clsPluginSettings = Nothing

        Dim oArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetExistingSettings, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oArgs)
        If oArgs.SettingValue IsNot Nothing Then
            oPluginSettings = clsPluginSettings.DeserializeFromXML(oArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        ' The exchange rate is fetched once before the loop and used for every row.
        Dim eArgs As New ReturnObjectEventArgs(oPluginSettings.SourceCurrency)
        RaiseEvent GetExchangeRate(Me, eArgs)
        If eArgs.Cancel = True Then Throw New Exception("Did not get Exchange Rate for '{0}'".FormatWith(oPluginSettings.SourceCurrency))

        ' ExchangeRate is a divisor: a net price in the source currency divided by it gives the
        ' local price.
        Dim ExchangeRate As Decimal = DirectCast(eArgs.ReturnObject, Decimal)
        Dim oDictionary As New Dictionary(Of String, XElement)(3)

        ' The workbook becomes a DataTable whose columns are read by position: 0 article code, 2
        ' category name, 3 net price.
        Dim oTable As DataTable = J2ImportExport.ImportXLSX(oDataStream)

        'Stocks
        Dim oStocks As New XElement("Stocks", ""), oStock As XElement, RowCount As Integer = 0
        For Each oRow As DataRow In oTable.Rows
            Try
                RowCount += 1

                ' The first five table rows are passed over as the sheet's heading area; the sixth
                ' row is the first priced.
                If RowCount < 6 Then Continue For

                ' A blank article code throws the row-skip exception, which the Catch below turns
                ' into a warning so the loop moves on to the next row.
                If oRow(0).ToString.Trim.ToUpperInvariant.IsNullOrEmpty = True Then
                    'SKIP!!!
                    Throw New CambiumException() With {
                        .LogMessage = New LogMessageEventArgs() With {.Message = "Invalid Article Number!" & System.Environment.NewLine & "Row {0} will be skipped!".FormatWith(RowCount),
                        .Severity = LogMessageEventArgs.enumSeverity.WARNING}}
                End If

                Dim NET_Price As Decimal = 0
                ' Thousands commas and dollar signs are stripped before parsing, so "$1,234.50"
                ' reads as 1234.50. Text that still fails to parse prices the row from 0.
                If Decimal.TryParse(oRow(3).ToString.Replace(",", "").Replace("$", ""), NET_Price) = False Then
                    NET_Price = 0
                End If

                Dim oSPCalc As CambiumSellingPriceCalculation = Nothing
                ' An ignore-case match on the trimmed category picks the calculation. A category
                ' with no match falls back to the first calculation whose Name is empty.
                oSPCalc = (From x As CambiumSellingPriceCalculation In oPluginSettings.CambiumCalculations Where x.Name.Equals(oRow(2).ToString.Trim, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

                If oSPCalc Is Nothing Then
                    ' A missing fallback throws a plain Exception. The Catch only handles the
                    ' row-skip type, so this ends the whole import, not just one row.
                    oSPCalc = (From x As CambiumSellingPriceCalculation In oPluginSettings.CambiumCalculations Where x.Name.IsNullOrEmpty).FirstOrDefault
                    If oSPCalc Is Nothing Then Throw New Exception("There is no Calculation set for Category '{0}'".FormatWith(oRow(2).ToString.Trim))
                End If

                ' Worked example: NET 1,234.50 at rate 1.1 gives EndUser 1122.27. DealerDiscount
                ' 20 gives CostAtSupplier 897.82, Freight 5% gives 44.89, and Landed is 1122.27 +
                ' 44.89 = 1167.16. StdCost with amount 10 and perc 25 is (897.82 + 44.89 + 10) *
                ' 1.25 = 1190.89. A zero ExchangeRate throws DivideByZeroException, which the loop
                ' does not catch.
                Dim EndUser_Price As Decimal = (NET_Price / ExchangeRate).NumRound(2)
                ' DealerDiscount is a percentage taken off the converted end-user price: 20 leaves
                ' 80% of it.
                Dim CostAtSupplier As Decimal = (EndUser_Price * (1 - (oSPCalc.DealerDiscount / 100))).NumRound(2)
                ' Freight is a percentage of CostAtSupplier, not of the end-user price.
                Dim Freight As Decimal = ((CostAtSupplier * oSPCalc.Freight) / 100).NumRound(2)
                Dim PriceLanded As Decimal = (EndUser_Price + Freight).NumRound(2)
                ' The fixed StdCost markup is added before the percentage, so the percentage
                ' applies to it as well.
                Dim StdCost As Decimal = ((CostAtSupplier + Freight + oSPCalc.StdCostMarkupAmount) * (1 + (oSPCalc.StdCostMarkupPerc / 100))).NumRound(2)

                Dim Selling1 As Decimal = 0
                Dim Selling2 As Decimal = 0
                Dim Selling3 As Decimal = 0
                Dim Selling4 As Decimal = 0

                ' Each of the four selling prices takes its base from one of the four derived
                ' values, or 0 for NULL. A value outside the enumeration throws and ends the
                ' import.
                Select Case oSPCalc.SP1CalculatedOn
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.EndUserListPrice
                        Selling1 = EndUser_Price
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.StdCost
                        Selling1 = StdCost
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.CostAtSupplier
                        Selling1 = CostAtSupplier
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.LandedRRP
                        Selling1 = PriceLanded
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.NULL
                        Selling1 = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(CambiumSellingPriceCalculation.enumCambiumPrice), oSPCalc.SP1CalculatedOn)))
                End Select
                ' Here the percentage is applied first and the fixed amount after, unlike StdCost.
                ' Example: base 100, perc 20, amount 5, freight 3 added gives 100 * 1.2 + 5 + 3 =
                ' 128.0000. Selling prices keep four decimals; the intermediates keep two.
                Selling1 = (Selling1 * (1 + (oSPCalc.SellingPrice1MarkupPerc / 100)) + oSPCalc.SellingPrice1MarkupAmount + If(oSPCalc.SellingPrice1AddFreight = True, Freight, 0)).NumRound(4)

                Select Case oSPCalc.SP2CalculatedOn
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.EndUserListPrice
                        Selling2 = EndUser_Price
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.StdCost
                        Selling2 = StdCost
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.CostAtSupplier
                        Selling2 = CostAtSupplier
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.LandedRRP
                        Selling2 = PriceLanded
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.NULL
                        Selling2 = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(CambiumSellingPriceCalculation.enumCambiumPrice), oSPCalc.SP2CalculatedOn)))
                End Select
                Selling2 = (Selling2 * (1 + (oSPCalc.SellingPrice2MarkupPerc / 100)) + oSPCalc.SellingPrice2MarkupAmount + If(oSPCalc.SellingPrice2AddFreight = True, Freight, 0)).NumRound(4)

                Select Case oSPCalc.SP3CalculatedOn
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.EndUserListPrice
                        Selling3 = EndUser_Price
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.StdCost
                        Selling3 = StdCost
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.CostAtSupplier
                        Selling3 = CostAtSupplier
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.LandedRRP
                        Selling3 = PriceLanded
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.NULL
                        Selling3 = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(CambiumSellingPriceCalculation.enumCambiumPrice), oSPCalc.SP3CalculatedOn)))
                End Select
                Selling3 = (Selling3 * (1 + (oSPCalc.SellingPrice3MarkupPerc / 100)) + oSPCalc.SellingPrice3MarkupAmount + If(oSPCalc.SellingPrice3AddFreight = True, Freight, 0)).NumRound(4)

                Select Case oSPCalc.SP4CalculatedOn
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.EndUserListPrice
                        Selling4 = EndUser_Price
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.StdCost
                        Selling4 = StdCost
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.CostAtSupplier
                        Selling4 = CostAtSupplier
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.LandedRRP
                        Selling4 = PriceLanded
                    Case CambiumSellingPriceCalculation.enumCambiumPrice.NULL
                        Selling4 = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(CambiumSellingPriceCalculation.enumCambiumPrice), oSPCalc.SP4CalculatedOn)))
                End Select
                Selling4 = (Selling4 * (1 + (oSPCalc.SellingPrice4MarkupPerc / 100)) + oSPCalc.SellingPrice4MarkupAmount + If(oSPCalc.SellingPrice4AddFreight = True, Freight, 0)).NumRound(4)

                ' Builds the comma list put in the InsertOnlyFieldList attribute. Each selling
                ' price flagged UpdateOnlyOnInsert is appended; with flags 1 and 3 set the list
                ' ends ", StkSelling1, StkSelling3".
                Dim InsertOnlyFieldList As String = "StkUnitDivisible, StkNomCOGS, StkNomIncome, StkNomAsset, StkNomWIP" & (If(oSPCalc.SellingPrice1UpdateOnlyOnInsert = True, ", StkSelling1", "")) &
                    (If(oSPCalc.SellingPrice2UpdateOnlyOnInsert = True, ", StkSelling2", "")) &
                    (If(oSPCalc.SellingPrice3UpdateOnlyOnInsert = True, ", StkSelling3", "")) &
                    (If(oSPCalc.SellingPrice4UpdateOnlyOnInsert = True, ", StkSelling4", ""))
                ' These rows are marked ImportType "Update" and carry only the code, prices and
                ' standard cost. StkCateg is named for translation although no StkCateg element is
                ' written here.
                oStock = <Row ImportType="Update" InsertOnlyFieldList=<%= InsertOnlyFieldList %> FieldsNeedingTranslation="StkCateg">
                             <StkCode><%= oRow(0).ToString.Trim.ToUpperInvariant %></StkCode>
                             <StkSelling1><%= Selling1 %></StkSelling1>
                             <StkSelling2><%= Selling2 %></StkSelling2>
                             <StkSelling3><%= Selling3 %></StkSelling3>
                             <StkSelling4><%= Selling4 %></StkSelling4>
                             <StkStdCost><%= StdCost %></StkStdCost>
                         </Row>
                ' With CalculateSPAndStdCost off, the row is sent without the four selling prices
                ' and StkStdCost.
                If oSPCalc.CalculateSPAndStdCost = False Then oStock.Elements.Where(Function(f) f.Name.LocalName.StartsWith("StkSelling") OrElse f.Name.LocalName = "StkStdCost").Remove()
                oStocks.Add(oStock)

            Catch ex As CambiumException
                ' Only the row-skip exception is caught and logged; any other exception leaves the
                ' loop and the method.
                RaiseEvent LogMessage(Me, ex.LogMessage)
            End Try
        Next

        ' Sent after the loop even when some rows were skipped with warnings.
        RaiseEvent LogMessage(Me, New LogMessageEventArgs With {.Severity = LogMessageEventArgs.enumSeverity.SUCCESS, .Message = "All records have been Pre-Processed!"})

        ' The result holds only Stocks and an empty StockBC element.
        oDictionary.Add("Stocks", oStocks)

        oDictionary.Add("StockBC", <StockBC></StockBC>)

        Return oDictionary
    End Function

    ''' <summary>
    ''' Enriches each element of Photos.xml in place with the image type, original file name and
    ''' JPEG bytes as Base64. It returns the whole loaded tree under ItemPhotos. Any missing
    ''' attribute or file aborts the run.
    ''' </summary>
    Private Function PreProcessPhotoData(oDataStream As System.IO.StreamReader, SupplierCode As String, RootDir As IO.DirectoryInfo) As System.Collections.Generic.Dictionary(Of String, XElement)
        Dim oDictionary As New Dictionary(Of String, XElement)

        ' The whole table is loaded at once. Its direct children are the rows, and each is changed
        ' in place, so the same tree is what gets returned.
        Dim oData As XElement = XElement.Load(oDataStream)
        ' Empty elements are skipped here but stay in the returned tree unchanged.
        For Each oRow As XElement In (From f As XElement In oData.Elements Where Not f.IsEmpty)
            ' A row that names its own InsertOnlyFieldList keeps it; otherwise it gets this
            ' default list of photo fields.
            If oRow.Attribute("InsertOnlyFieldList") Is Nothing Then oRow.SetAttributeValue("InsertOnlyFieldList", "IPRefCode, IPType, IPOrigFileName, IPPhoto, IPPhotoThumbnail, IPRefUID")

            ' The attribute name is matched without case, so "filepath" works too. SingleOrDefault
            ' throws if a row carries two such attributes differing only in case.
            Dim oNode As XAttribute = (From o As XAttribute In oRow.Attributes Where o.Name.LocalName.Equals("FilePath", StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault

            If oNode IsNot Nothing Then
                Dim FilePath As String = oNode.Value
                ' Only the ".\" prefix is treated as relative to the table's folder. Other paths
                ' are used as given, so a bare "Photos\a.jpg" resolves against the process's
                ' current directory.
                If FilePath.StartsWith(".\") Then FilePath = RootDir.CombineFile(FilePath).FullName
                If IO.File.Exists(FilePath) = True Then
                    oRow.Add(<IPType>S</IPType>)
                    ' The original file name is taken from the raw attribute value, not the
                    ' resolved path; for ".\Photos\A1.jpg" it is "A1.jpg".
                    oRow.Add(<IPOrigFileName><%= oNode.Value.ToFileInfo.Name %></IPOrigFileName>)
                    Using oImage = Drawing.Image.FromFile(FilePath)
                        ' Every image is re-encoded as JPEG before Base64, whatever format the
                        ' source file has. The Using block releases the file handle after each
                        ' row.
                        oRow.Add(<IPPhoto><%= oImage.ImageToBase64String(System.Drawing.Imaging.ImageFormat.Jpeg) %></IPPhoto>)
                    End Using
                Else
                    ' One missing image stops the whole table, and no partial dictionary is
                    ' returned.
                    Throw New Exception("Image file '{0}' not found!".FormatWith(FilePath))
                End If
            Else
                Throw New Exception("Attribute 'FilePath' not found!")
            End If
        Next

        ' The section key is ItemPhotos, and an empty StockBC section is added alongside it.
        oDictionary.Add("ItemPhotos", oData)

        oDictionary.Add("StockBC", <StockBC ></StockBC>)

        Return oDictionary
    End Function

    ''' <summary>
    ''' Builds stock, brand, category, group, web category and extra web data rows from a semicolon
    ''' CSV. It matches optional catalogue links by article code. Categories, groups and brands are
    ''' deduplicated across the whole file as rows are read, so codes and UIDs assigned early are
    ''' reused by later rows.
    ''' </summary>
    Private Function PreProcessStockData(oDataStream As System.IO.StreamReader, oCatalogDataStream As System.IO.StreamReader, SupplierCode As String) As System.Collections.Generic.Dictionary(Of String, XElement)
        Dim oPluginSettings As clsPluginSettings = Nothing

        Dim oArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetExistingSettings, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oArgs)
        If oArgs.SettingValue IsNot Nothing Then
            oPluginSettings = clsPluginSettings.DeserializeFromXML(oArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        ' One exchange-rate lookup serves every row; a cancelled lookup stops the run before
        ' parsing.
        Dim eArgs As New ReturnObjectEventArgs(oPluginSettings.SourceCurrency)
        RaiseEvent GetExchangeRate(Me, eArgs)
        If eArgs.Cancel = True Then Throw New Exception("Did not get Exchange Rate for '{0}'".FormatWith(oPluginSettings.SourceCurrency))

        Dim ExchangeRate As Decimal = DirectCast(eArgs.ReturnObject, Decimal)
        Dim oDictionary As New Dictionary(Of String, XElement)(3)

        ' The price file is split on ";" and read with headers; all later lookups use its column
        ' names, such as products_model and pricedealer.
        Dim dTable As DataTable = J2ImportExport.ImportFlatFile(oDataStream, FileIO.FieldType.Delimited, {";"}, True)
        Dim dCatalogTable As DataTable = Nothing
        If oCatalogDataStream IsNot Nothing Then
            ' The catalogue uses "," as its delimiter and is read with headers; rows are later
            ' found by its NAME column through DataTable.Select.
            dCatalogTable = J2ImportExport.ImportFlatFile(oCatalogDataStream, FileIO.FieldType.Delimited, {","}, True)
            Dim DV As New DataView(dCatalogTable)
            DV.Sort = ("NAME")
        End If

        ' sRow counts CSV rows for messages.
        Dim StkCategCounter As Integer = 1
        Dim StkGroupCounter As Integer = 1
        Dim LastCode1 As String = ""
        Dim LastCode2 As String = ""

        'Stocks
        Dim oStocks As New XElement("Stocks", ""), oStock As XElement
        Dim oWebCategories As New XElement("WebCategories", "")
        Dim oWebCategoryItems As New XElement("WebCategoryItems", "")
        Dim oStkCateg As New XElement("StkCateg", "")
        Dim oStkGroup As New XElement("StkGroup", "")
        Dim oBrands As New XElement("Brands", "")
        Dim oExtradata As New XElement("ExtraData", "")
        ' The count includes rows that will later be skipped.
        RaiseEvent LogMessage(Me, New LogMessageEventArgs With {.Message = "Starting Pre-Processing {0} rows.".FormatWith(dTable.Rows.Count)})
        Trace.WriteLine("Starting Pre-Processing {0} rows.".FormatWith(dTable.Rows.Count), "PI ICDE PreProcess")

        Dim sRow As Integer = 0
        ' Each row is handled in its own Try, so a row-skip warning drops only that article.
        ' Brands and categories added before the throw stay in their sections.
        For Each oRow As DataRow In dTable.Rows
            Try
                sRow += 1
                Trace.WriteLine("Processing Row #{0}.".FormatWith(sRow), "PI ICDE PreProcess")
                'SKIP!!!
                If oRow("products_model").ToString.Trim.ToUpperInvariant.IsNullOrEmpty = True Then
                    Trace.WriteLine("Invalid Article Number.", "PI ICDE PreProcess")
                    ' Articles without a code are skipped before any price parsing or category
                    ' creation.
                    Throw New ZalletoException() _
                        With {.LogMessage =
                        New LogMessageEventArgs() With {.Message = "Invalid Article Number!" & System.Environment.NewLine & "Row {0} will be skipped!".FormatWith(sRow),
                        .Severity = LogMessageEventArgs.enumSeverity.WARNING}}
                End If

                Trace.WriteLine("Processing Article: '{0}'".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant), "PI ICDE PreProcess")

                ' 9999.99 marks a price that could not be parsed. Commas become dots first, so
                ' "12,50" is read as "12.50". A genuine price of exactly 9999.99 is skipped the
                ' same way.
                Dim NET_DealerPrice As Decimal = 9999.99D
                If Decimal.TryParse(oRow("pricedealer").ToString.Replace(",", "."), NET_DealerPrice) = False Then NET_DealerPrice = 9999.99D
                ' Throwing here skips the article before brand or category rows are added for it.
                If NET_DealerPrice = 9999.99 Then
                    'SKIP!!!
                    Trace.WriteLine("Invalid Price Dealer for Article '{0}'!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant), "PI ICDE PreProcess")
                    Throw New ZalletoException() _
                        With {.LogMessage =
                        New LogMessageEventArgs() _
                            With {.Message = "Invalid Dealer Price!" & System.Environment.NewLine & "Article: {0} at Row {1} will be skipped!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant, sRow),
                            .Severity = LogMessageEventArgs.enumSeverity.WARNING}}
                End If

                ' The "Dealer" column supplies the reseller price, with the same sentinel and skip
                ' rule as the dealer price.
                Dim NET_Reseller As Decimal = 9999.99D
                If Decimal.TryParse(oRow("Dealer").ToString.Replace(",", "."), NET_Reseller) = False Then NET_Reseller = 9999.99D
                If NET_Reseller = 9999.99 Then
                    'SKIP!!!
                    Trace.WriteLine("Invalid Reseller Price for Article '{0}'!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant), "PI ICDE PreProcess")
                    Throw New ZalletoException() _
                        With {.LogMessage =
                        New LogMessageEventArgs() _
                            With {.Message = "Invalid Reseller Price!" & System.Environment.NewLine & "Article: {0} at Row {1} will be skipped!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant, sRow),
                            .Severity = LogMessageEventArgs.enumSeverity.WARNING}}
                End If

                ' The end-user price follows the same parse and sentinel rule; all three prices
                ' must parse before any rows are built.
                Dim EndUser As Decimal = 9999.99D
                If Decimal.TryParse(oRow("prezzoenduser").ToString.Replace(",", "."), EndUser) = False Then EndUser = 9999.99D
                If EndUser = 9999.99 Then
                    'SKIP!!!
                    Trace.WriteLine("Invalid End User Price for Article '{0}'!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant), "PI ICDE PreProcess")
                    Throw New ZalletoException() _
                        With {.LogMessage =
                        New LogMessageEventArgs() _
                            With {.Message = "Invalid End User Price!" & System.Environment.NewLine & "Article: {0} at Row {1} will be skipped!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant, sRow),
                            .Severity = LogMessageEventArgs.enumSeverity.WARNING}}
                End If

                ' This holds the UID of the deepest web category matched or
                ' created so far in this row. It starts empty for every row, and each new category
                ' links back to it. For example, with CatNome1 "Audio" and CatNome2 "Speakers",
                ' Speakers gets WCBacklinkUID = Audio's WCUID. A blank level leaves the value
                ' unchanged, so the next level links to the last non-blank one.
                Dim LastCategoryUID As System.Nullable(Of Guid) = Nothing
                ' Reset per row. Guid.Empty means the row has no brand, and StkBrand is then left
                ' out of its stock row.
                Dim NewBUID As Guid = Guid.Empty

                ' Brand names are cut to 40 characters before matching, so two names sharing their
                ' first 40 characters become one brand.
                Dim BrandCode As String = oRow("manufacturers_name").ToString.Trim.Left(40)
                If BrandCode.IsNullOrEmpty = False Then
                    ' Matching ignores case, so "ACME" and "Acme" share one brand row and UID. The
                    ' first spelling seen is the one stored.
                    Dim oXBrand As XElement = (From x As XElement In oBrands.<Row> Where x.<BDescription>.Value.Equals(BrandCode, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                    'Brand does not exists - added!
                    If oXBrand Is Nothing Then
                        NewBUID = Guid.NewGuid
                        Dim nBrand As XElement = <Row InsertOnlyFieldList="BDescription">
                                                     <BDescription><%= BrandCode %></BDescription>
                                                     <BUID>{<%= NewBUID.ToString %>}</BUID>
                                                 </Row>
                        oBrands.Add(nBrand)
                    Else
                        ' An existing brand reuses the UID stored in its row; the braces written
                        ' around it are accepted by Guid.Parse.
                        NewBUID = Guid.Parse(oXBrand.Descendants("BUID").SingleOrDefault.Value)
                    End If
                End If

                ' Walks the three category columns from broadest to narrowest, feeding both the
                ' web category tree and, for the first two levels, the stock category and group
                ' codes.
                For I As Integer = 1 To 3 'Product - Type - Subtype

                    Dim ColumnName As String = "CatNome{0}".FormatWith(I)
                    Dim CategoryName As String = oRow(ColumnName).ToString.Trim.Left(40)

                    ' Created for every level but added to WebCategories only when a new name is
                    ' found.
                    Dim oCode As XElement = <Row InsertOnlyFieldList="WCDescription,WCUID,WCBacklinkUID,WCStatus"></Row>
                    If CategoryName.IsNullOrEmpty = False Then
                        ' Categories are matched by description alone across all levels. A name
                        ' already seen at any level is reused, with its original backlink,
                        ' wherever it appears again.
                        Dim oXCategory As XElement = (From x As XElement In oWebCategories.Elements Where x.<WCDescription>.Value.Equals(CategoryName, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                        'Category does not exists - added!
                        If oXCategory Is Nothing Then
                            Dim NewWCUID As Guid = Guid.NewGuid
                            oCode.Add(<WCUID><%= "{" & NewWCUID.ToString & "}" %></WCUID>,
                                      <WCDescription><%= CategoryName %></WCDescription>)
                            ' The first new category in a row has no backlink and becomes a root.
                            If LastCategoryUID IsNot Nothing Then oCode.Add(<WCBacklinkUID>{<%= LastCategoryUID.ToString %>}</WCBacklinkUID>)
                            ' Reads the UID back from the element just built, so the next level
                            ' links to this one.
                            LastCategoryUID = Guid.Parse(oCode.Descendants("WCUID").SingleOrDefault.Value)
                            oWebCategories.Add(oCode)
                        Else
                            LastCategoryUID = Guid.Parse(oXCategory.Descendants("WCUID").SingleOrDefault.Value)
                        End If
                    End If

                    ' Level 1 fills the stock category code, level 2 the stock group code; level 3
                    ' only feeds the web category tree.
                    Select Case I
                        Case 1
                            If CategoryName.IsNullOrEmpty Then
                                ' A blank level gives the code "NA", so StkCateg never carries a
                                ' value from an earlier row.
                                LastCode1 = "NA"
                            Else
                                Dim oCateg As XElement = (From x As XElement In oStkCateg.<Row> Where x.<SCDesc>.Value.Equals(CategoryName, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                                If oCateg Is Nothing Then
                                    ' Codes are issued in order of first appearance, zero-padded
                                    ' to three digits: the first new category gets "001" and the
                                    ' next "002". Matching ignores case.
                                    LastCode1 = StkCategCounter.ToString("000")
                                    StkCategCounter += 1
                                    oStkCateg.Add(<Row InsertOnlyFieldList="SCDesc">
                                                      <SCCode><%= LastCode1 %></SCCode>
                                                      <SCDesc><%= CategoryName %></SCDesc>
                                                  </Row>)
                                Else
                                    LastCode1 = oCateg.<SCCode>.Value
                                End If
                            End If
                        Case 2
                            If CategoryName.IsNullOrEmpty Then
                                LastCode2 = "NA"
                            Else
                                Dim oGroup As XElement = (From x As XElement In oStkGroup.<Row> Where x.<SGDesc>.Value.Equals(CategoryName, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                                If oGroup Is Nothing Then
                                    LastCode2 = StkGroupCounter.ToString("000")
                                    StkGroupCounter += 1
                                    oStkGroup.Add(<Row InsertOnlyFieldList="SGDesc">
                                                      <SGCode><%= LastCode2 %></SGCode>
                                                      <SGDesc><%= CategoryName %></SGDesc>
                                                  </Row>)
                                Else
                                    LastCode2 = oGroup.<SGCode>.Value
                                End If
                            End If
                        ' Level 3 has no stock code; Continue For just moves to the next level,
                        ' which ends the loop.
                        Case Else
                            Continue For
                    End Select
                Next

                ' The calculation is chosen by the untruncated brand name, ignoring case, with the
                ' first empty-named calculation as the fallback.
                Dim oCalculation As SellingPriceCalculation = (From x As SellingPriceCalculation In oPluginSettings.Calculations Where x.Name.Equals(oRow("manufacturers_name").ToString.Trim, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                If oCalculation Is Nothing Then
                    oCalculation = (From x As SellingPriceCalculation In oPluginSettings.Calculations Where x.Name.IsNullOrEmpty).FirstOrDefault
                    If oCalculation Is Nothing Then
                        Trace.WriteLine("No Calculation for brand '{0}'!".FormatWith(oRow("manufacturers_name").ToString.Trim), "PI ICDE PreProcess")
                        ' A plain Exception is not caught by the row handler, so a brand with no
                        ' calculation and no fallback aborts the whole import.
                        Throw New Exception("There is not Calculation set for Brand '{0}'".FormatWith(oRow("manufacturers_name").ToString.Trim))
                    Else
                        Trace.WriteLine("Using calculation '{0}'".FormatWith(oCalculation.ToString), "PI ICDE PreProcess")
                    End If
                End If

                ' A Skip calculation drops the article silently, with only a trace line. Brand and
                ' category rows already added for it remain.
                If oCalculation.Skip = True Then
                    Trace.WriteLine("Skipping article as Calculation has Skip Flag = True", "PI ICDE PreProcess")
                    Continue For
                End If

                ' Freight is always a percentage of the converted dealer price, whatever source
                ' the prices use. Example: dealer 80, rate 0.8, freight 5 gives 100 * 0.05 = 5.00.
                Dim Freight As Decimal = ((NET_DealerPrice / ExchangeRate) * (0 + (oCalculation.Freight / 100))).NumRound(2)
                Dim StdCost As Decimal
                Dim NET_Price As Decimal = 0

                'Std Cost
                Select Case oCalculation.StdCostCalculatedOn
                    ' NET_Price is reused as a scratch variable: each Select overwrites it before
                    ' the price that follows is computed.
                    Case SellingPriceCalculation.enumZalletoPrice.Dealer
                        NET_Price = NET_DealerPrice
                    Case SellingPriceCalculation.enumZalletoPrice.Reseller
                        NET_Price = NET_Reseller
                    Case SellingPriceCalculation.enumZalletoPrice.EndUser
                        NET_Price = EndUser
                    Case SellingPriceCalculation.enumZalletoPrice.StdCost
                        ' Standard cost can take its source from any list price except itself.
                        ' Selling prices may use it, since StdCost is computed first.
                        Throw New Exception("Standard Cost cannot be calculated on itself!")
                    Case SellingPriceCalculation.enumZalletoPrice.NULL
                        NET_Price = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(SellingPriceCalculation.enumZalletoPrice), oCalculation.StdCostCalculatedOn)))
                End Select

                ' StdCost is the standard cost written to StkStdCost: ((source / rate) + amount)
                ' * (1 + perc / 100), plus Freight if StdCostAddFreight is set. Example: Dealer
                ' source 80, rate 0.8, amount 2, perc 10, freight 5.00 gives (100 + 2) * 1.1 + 5 =
                ' 117.20.
                StdCost = ((((NET_Price / ExchangeRate) + oCalculation.StdCostMarkupAmount) * (1 + (oCalculation.StdCostMarkupPerc / 100))) + If(oCalculation.StdCostAddFreight = True, Freight, 0)).NumRound(2)

                'Selling Price 1
                Select Case oCalculation.SP1CalculatedOn
                    ' Each selling price picks its source here; StdCost is allowed because it was
                    ' computed above.
                    Case SellingPriceCalculation.enumZalletoPrice.Dealer
                        NET_Price = NET_DealerPrice
                    Case SellingPriceCalculation.enumZalletoPrice.Reseller
                        NET_Price = NET_Reseller
                    Case SellingPriceCalculation.enumZalletoPrice.EndUser
                        NET_Price = EndUser
                    Case SellingPriceCalculation.enumZalletoPrice.StdCost
                        NET_Price = StdCost
                    Case SellingPriceCalculation.enumZalletoPrice.NULL
                        NET_Price = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(SellingPriceCalculation.enumZalletoPrice), oCalculation.SP1CalculatedOn)))
                End Select
                ' Source divided by the rate, plus the fixed amount, times the percentage factor,
                ' plus Freight if flagged, rounded to four places. Example: Dealer 80, rate 0.8,
                ' amount 0, perc 25, no freight gives 100 * 1.25 = 125.0000.
                Dim Selling1 As Decimal = ((((NET_Price / ExchangeRate) + oCalculation.SellingPrice1MarkupAmount)) * (1 + (oCalculation.SellingPrice1MarkupPerc / 100)) + If(oCalculation.SellingPrice1AddFreight = True, Freight, 0)).NumRound(4)

                'Selling Price 2
                Select Case oCalculation.SP2CalculatedOn
                    Case SellingPriceCalculation.enumZalletoPrice.Dealer
                        NET_Price = NET_DealerPrice
                    Case SellingPriceCalculation.enumZalletoPrice.Reseller
                        NET_Price = NET_Reseller
                    Case SellingPriceCalculation.enumZalletoPrice.EndUser
                        NET_Price = EndUser
                    Case SellingPriceCalculation.enumZalletoPrice.StdCost
                        NET_Price = StdCost
                    Case SellingPriceCalculation.enumZalletoPrice.NULL
                        NET_Price = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(SellingPriceCalculation.enumZalletoPrice), oCalculation.SP2CalculatedOn)))
                End Select
                Dim Selling2 As Decimal = ((((NET_Price / ExchangeRate) + oCalculation.SellingPrice2MarkupAmount)) * (1 + (oCalculation.SellingPrice2MarkupPerc / 100)) + If(oCalculation.SellingPrice2AddFreight = True, Freight, 0)).NumRound(4)

                'Selling Price 3
                Select Case oCalculation.SP3CalculatedOn
                    Case SellingPriceCalculation.enumZalletoPrice.Dealer
                        NET_Price = NET_DealerPrice
                    Case SellingPriceCalculation.enumZalletoPrice.Reseller
                        NET_Price = NET_Reseller
                    Case SellingPriceCalculation.enumZalletoPrice.EndUser
                        NET_Price = EndUser
                    Case SellingPriceCalculation.enumZalletoPrice.StdCost
                        NET_Price = StdCost
                    Case SellingPriceCalculation.enumZalletoPrice.NULL
                        NET_Price = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(SellingPriceCalculation.enumZalletoPrice), oCalculation.SP3CalculatedOn)))
                End Select
                Dim Selling3 As Decimal = ((((NET_Price / ExchangeRate) + oCalculation.SellingPrice3MarkupAmount)) * (1 + (oCalculation.SellingPrice3MarkupPerc / 100)) + If(oCalculation.SellingPrice3AddFreight = True, Freight, 0)).NumRound(4)

                'Selling Price 4
                Select Case oCalculation.SP4CalculatedOn
                    Case SellingPriceCalculation.enumZalletoPrice.Dealer
                        NET_Price = NET_DealerPrice
                    Case SellingPriceCalculation.enumZalletoPrice.Reseller
                        NET_Price = NET_Reseller
                    Case SellingPriceCalculation.enumZalletoPrice.EndUser
                        NET_Price = EndUser
                    Case SellingPriceCalculation.enumZalletoPrice.StdCost
                        NET_Price = StdCost
                    Case SellingPriceCalculation.enumZalletoPrice.NULL
                        NET_Price = 0
                    Case Else
                        Throw New Exception("Unknow Calculation Source: '{0}'".FormatWith([Enum].GetName(GetType(SellingPriceCalculation.enumZalletoPrice), oCalculation.SP4CalculatedOn)))
                End Select
                Dim Selling4 As Decimal = ((((NET_Price / ExchangeRate) + oCalculation.SellingPrice4MarkupAmount)) * (1 + (oCalculation.SellingPrice4MarkupPerc / 100)) + If(oCalculation.SellingPrice4AddFreight = True, Freight, 0)).NumRound(4)

                ' A zero dealer price, or one above the reseller price, zeroes all four selling
                ' prices and logs a warning. The stock row is still built below with those zeros.
                If NET_DealerPrice = 0 OrElse NET_DealerPrice > NET_Reseller Then
                    Selling1 = 0
                    Selling2 = 0
                    Selling3 = 0
                    Selling4 = 0

                    RaiseEvent LogMessage(Me, New LogMessageEventArgs() _
                            With {.Message = ("Invalid Dealer Price / Price Reseller!  Price Dealer: {0}, Price Reseller: {1}".FormatWith(NET_DealerPrice, NET_Reseller) & System.Environment.NewLine &
                                    "Article: {0} at Row {1} will be skipped!".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant, sRow)),
                                    .Severity = LogMessageEventArgs.enumSeverity.WARNING})
                End If

                Dim UnitWeight As Decimal = Nothing
                ' Commas become dots as for the prices; an unparseable weight is written as 0.
                If Decimal.TryParse(oRow("peso").ToString.Replace(",", "."), UnitWeight) = False Then UnitWeight = 0

                ' Unlike the xlsx path, StkDesc is also listed, along with any selling price
                ' flagged UpdateOnlyOnInsert.
                Dim InsertOnlyFieldList As String = "StkDesc, StkUnitDivisible, StkNomCOGS, StkNomIncome, StkNomAsset, StkNomWIP" & (If(oCalculation.SellingPrice1UpdateOnlyOnInsert = True, ", StkSelling1", "")) &
                    (If(oCalculation.SellingPrice2UpdateOnlyOnInsert = True, ", StkSelling2", "")) &
                    (If(oCalculation.SellingPrice3UpdateOnlyOnInsert = True, ", StkSelling3", "")) &
                    (If(oCalculation.SellingPrice4UpdateOnlyOnInsert = True, ", StkSelling4", ""))

#Region "Stock Section"
                ' ImportType "Auto" and FieldsNeedingTranslation on StkCateg and StkGroup; those
                ' two carry the three-digit codes issued above, or "NA".
                oStock = <Row ImportType="Auto" InsertOnlyFieldList=<%= InsertOnlyFieldList %> FieldsNeedingTranslation="StkCateg, StkGroup">
                             <StkStatus>1</StkStatus>
                             <StkCode><%= oRow("products_model").ToString.Trim.ToUpperInvariant %></StkCode>
                             <StkDesc><%= oRow("products_description").ToString.Trim.Left(40) %></StkDesc>
                             <StkSelling1><%= Selling1 %></StkSelling1>
                             <StkSelling2><%= Selling2 %></StkSelling2>
                             <StkSelling3><%= Selling3 %></StkSelling3>
                             <StkSelling4><%= Selling4 %></StkSelling4>
                             <StkStdCost><%= StdCost %></StkStdCost>
                             <StkSupplier><%= SupplierCode %></StkSupplier>
                             <StkSupStkCode><%= oRow("products_model").ToString.Trim.ToUpperInvariant %></StkSupStkCode>
                             <StkUnitWeight><%= UnitWeight %></StkUnitWeight>
                             <StkCateg><%= LastCode1 %></StkCateg>
                             <StkGroup><%= LastCode2 %></StkGroup>
                             <StkUnitDivisible>0</StkUnitDivisible>
                             <StkProtectedMargin><%= oPluginSettings.DefaultProtectedMargin / 100 %></StkProtectedMargin>
                             <StkNomCOGS><%= oPluginSettings.NominalCOGSDefault %></StkNomCOGS>
                             <StkNomIncome><%= oPluginSettings.NominalIncomeDefault %></StkNomIncome>
                             <StkNomAsset><%= oPluginSettings.NominalAssetDefault %></StkNomAsset>
                             <StkNomWIP><%= oPluginSettings.NominalWIPDefault %></StkNomWIP>
                         </Row>

                ' With CalculateSPAndStdCost off, the row is sent without the four selling prices,
                ' StkStdCost and StkProtectedMargin.
                If oCalculation.CalculateSPAndStdCost = False Then
                    ' Removal happens after the row is built, so StkProtectedMargin is also
                    ' dropped here. The xlsx path has no such element to remove.
                    oStock.Elements("StkSelling1").Remove()
                    oStock.Elements("StkSelling2").Remove()
                    oStock.Elements("StkSelling3").Remove()
                    oStock.Elements("StkSelling4").Remove()
                    oStock.Elements("StkStdCost").Remove()
                    oStock.Elements("StkProtectedMargin").Remove()
                End If

                ' The brand UID is written in braces, the same form used in the Brands section.
                If NewBUID.Equals(Guid.Empty) = False Then oStock.Add(<StkBrand><%= "{" & NewBUID.ToString & "}" %></StkBrand>)

                ' The short description is "brand:manufacturer model" cut to 30 characters; with
                ' brand "Acme" and model "X1" it is "Acme:X1".
                oStock.Add(<StkShortDesc><%= String.Concat(oRow("manufacturers_name").ToString.Trim, ":", oRow("products_manufacturers_model").ToString.Trim).Left(30) %></StkShortDesc>)

                oStocks.Add(oStock)
#End Region

#Region "Webdata Section"
                Dim oRowNode As XElement
                Dim oAttach As XElement

                'Description
                oRowNode = New XElement("Row", New XAttribute("InsertOnlyFieldList", "EDType, EDSubType, EDData"),
                                            New XElement("EDType", "6"),
                                                 New XElement("EDSubType", "0"),
                                                 New XElement("EDData", "{0} ({1})".FormatWith(oRow("products_description").ToString.Trim, oRow("products_manufacturers_model").ToString.Trim)))
                ' The reference joins "@S", the upper-cased article code and the type and subtype
                ' pair: code "ab12" gives "@SAB12|6,0".
                oRowNode.SetAttributeValue("OrigICDERefCode", "@S{0}|{1}".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant, "6,0"))
                oExtradata.Add(oRowNode)

                'Storage Date
                Dim ArrivalDate As Date = Nothing
                ' On a parse failure ArrivalDate stays Nothing, i.e. Date.MinValue, and that value is
                ' written to ArrivalDate. Only the first 10 characters are parsed, so a time part
                ' is ignored.
                Date.TryParseExact(oRow("dataarrivo").ToString.Trim.Left(10), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ArrivalDate)

                'Storage Items
                Dim ItalyMag As Decimal = 0
                Dim GermanMag As Decimal = 0
                Dim InArrivo As Decimal = 0
                Decimal.TryParse(oRow("mag_italia").ToString.Trim, ItalyMag)
                Decimal.TryParse(oRow("mag_germania").ToString.Trim, GermanMag)
                Decimal.TryParse(oRow("in_arrivo").ToString.Trim, InArrivo)
                ' The XML document is built here and later stored as text in EDData under subtype
                ' 1. Quantities that fail to parse stay 0.
                oAttach = <WebData>
                              <Manufacturer><%= oRow("manufacturers_name").ToString.Trim %></Manufacturer>
                              <ManufacturerModel><%= oRow("products_manufacturers_model").ToString.Trim %></ManufacturerModel>
                              <StoreQty>
                                  <Italia><%= ItalyMag %></Italia>
                                  <Germany><%= GermanMag %></Germany>
                              </StoreQty>
                              <Incoming><%= InArrivo %></Incoming>
                              <ArrivalDate><%= ArrivalDate %></ArrivalDate>
                              <LastUpdated><%= myGetDateTime() %></LastUpdated>
                          </WebData>

                ' This row lists only EDType and EDSubType as insert-only, so EDData is not in
                ' that list.
                oRowNode = New XElement("Row", New XAttribute("InsertOnlyFieldList", "EDType, EDSubType"),
                                               New XElement("EDType", "6"),
                                               New XElement("EDSubType", "1"),
                                               New XElement("EDData", oAttach.ToString))

                oRowNode.SetAttributeValue("OrigICDERefCode", "@S{0}|{1}".FormatWith(oRow("products_model").ToString.Trim.ToUpperInvariant, "6,1"))
                oExtradata.Add(oRowNode)
#End Region

                'Web Category Item
                If LastCategoryUID.HasValue Then
                    ' The article is linked only to the deepest category found in its row; higher
                    ' levels reach it through the backlinks.
                    oWebCategoryItems.Add(<Row>
                                              <WCIWCUID>{<%= LastCategoryUID.ToString %>}</WCIWCUID>
                                              <WCIItemType>S</WCIItemType>
                                              <WCIItemCode><%= oRow("products_model").ToString.Trim.ToUpperInvariant %></WCIItemCode>
                                          </Row>)
                End If

#Region "Photo Links"
                ' True whenever PreProcessData is the caller, since it supplies a catalogue stream
                ' even when the catalogue is empty.
                If oCatalogDataStream IsNot Nothing Then
                    ' Single quotes in the code are doubled, as DataTable.Select filter strings
                    ' require, so a code like O'NEIL still matches.
                    Dim rRows As List(Of DataRow) = dCatalogTable.Select("NAME='{0}'".FormatWith(oRow("products_model").ToString.Trim.Replace("'", "''"))).ToList
                    ' SingleOrDefault throws if an article has two catalogue rows in the same
                    ' language. That exception is not the row-skip type and ends the run.
                    Dim rENG As DataRow = (From x As DataRow In rRows Where x("LANGUAGE").ToString.Trim.Equals("Inglese (U.S.A.)", StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                    Dim rITA As DataRow = (From x As DataRow In rRows Where x("LANGUAGE").ToString.Trim.Equals("Italian", StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault
                    Dim ImageName As String = ""
                    Dim PDFLink As String = ""
                    Dim Description As String = ""
                    ' The English row is preferred; the Italian row only fills values still empty
                    ' after it.
                    If rENG IsNot Nothing Then
                        ImageName = rENG("IMAGE NAME").ToString.Trim
                        PDFLink = rENG("PDF").ToString.Trim
                        Description = CStr(rENG("DETAILED DESCRIPTION"))
                    End If
                    If rITA IsNot Nothing Then
                        ' Fallbacks apply per field, so the image can come from the English row
                        ' while the PDF comes from the Italian one.
                        If ImageName.IsNullOrEmpty Then ImageName = rITA("IMAGE NAME").ToString.Trim
                        If PDFLink.IsNullOrEmpty Then PDFLink = rITA("PDF").ToString.Trim
                        If Description.IsNullOrEmpty Then Description = CStr(rITA("DETAILED DESCRIPTION"))
                    End If

                    ' Each link row is added only when a value was found and the matching import
                    ' switch in settings is on. Subtypes 3, 4 and 5 hold image name, PDF link and
                    ' detailed description.
                    If ImageName.IsNullOrEmpty = False AndAlso oPluginSettings.ImportImageLink = True Then
                        oRowNode = New XElement("Row", New XAttribute("InsertOnlyFieldList", "EDType, EDSubType"), New XElement("EDType", "6"), New XElement("EDSubType", "3"), New XElement("EDData", ImageName))
                        oRowNode.SetAttributeValue("OrigICDERefCode", String.Format("@S{0}|6,3", oRow("products_model").ToString.Trim.ToUpperInvariant))
                        oExtradata.Add(oRowNode)
                    End If

                    If PDFLink.IsNullOrEmpty = False AndAlso oPluginSettings.ImportTechnicalDataPDFLink = True Then
                        oRowNode = New XElement("Row", New XAttribute("InsertOnlyFieldList", "EDType, EDSubType"), New XElement("EDType", "6"), New XElement("EDSubType", "4"), New XElement("EDData", PDFLink))
                        oRowNode.SetAttributeValue("OrigICDERefCode", String.Format("@S{0}|6,4", oRow("products_model").ToString.Trim.ToUpperInvariant))
                        oExtradata.Add(oRowNode)
                    End If

                    If Description.IsNullOrEmpty = False AndAlso oPluginSettings.ImportDetailedDescription = True Then
                        oRowNode = New XElement("Row", New XAttribute("InsertOnlyFieldList", "EDType, EDSubType"), New XElement("EDType", "6"), New XElement("EDSubType", "5"), New XElement("EDData", Description))
                        oRowNode.SetAttributeValue("OrigICDERefCode", String.Format("@S{0}|6,5", oRow("products_model").ToString.Trim.ToUpperInvariant))
                        oExtradata.Add(oRowNode)
                    End If
                End If
#End Region
            Catch ex As ZalletoException
                ' Per-row warnings are logged and the loop continues with the next row.
                RaiseEvent LogMessage(Me, ex.LogMessage)
            End Try
        Next

        RaiseEvent LogMessage(Me, New LogMessageEventArgs With {.Severity = LogMessageEventArgs.enumSeverity.SUCCESS, .Message = "All records have been Pre-Processed!"})

#Region "oDictionary"
        ' All sections are returned, even empty ones.
        oDictionary.Add("Stocks", oStocks)
        oDictionary.Add("WebCategories", oWebCategories)
        oDictionary.Add("WebCategoryItems", oWebCategoryItems)
        oDictionary.Add("StkCateg", oStkCateg)
        oDictionary.Add("StkGroup", oStkGroup)
        oDictionary.Add("ExtraData", oExtradata)
        oDictionary.Add("Brands", oBrands)

        ' StockBC is always an empty element, added by each of the three paths.
        oDictionary.Add("StockBC", <StockBC ></StockBC>)
#End Region

        Return oDictionary
    End Function

    ''' <summary>
    ''' Required by iJ2BasePI; the plugin does no work at initialisation.
    ''' </summary>
    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

    End Sub

    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            Return (50)
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
        Get
            Return (True)
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
        Get
            Return ("Example Software")
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
        Get
            Return ("© Example Software")
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
        Get
            Return ("Zalleto Inter-Company Data Exchange Pre-Processor")
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
        Get
            Return ("Zalleto Inter-Company Data Exchange Pre-Processor")
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
        Get
            ' Uses the assembly's file write time, so the reported date changes whenever the DLL
            ' is rebuilt or copied.
            Return (System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime)
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
        Get
            Return (System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion)
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
        Get
            Return (New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName)
        End Get
    End Property

    ''' <summary>
    ''' Lazily built menu, shared by every caller of the property below.
    ''' </summary>
    Private _ContextMenuStrip As ContextMenuStrip = Nothing
    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
        Get
            SyncLock Me
                ' The lock keeps two threads from building two menus at once. An emptied menu is
                ' replaced by a fresh one with the three actions and the separator.
                If _ContextMenuStrip Is Nothing OrElse _ContextMenuStrip.Items.Count = 0 Then
                    _ContextMenuStrip = New ContextMenuStrip
                    _ContextMenuStrip.Items.Add("Settings", Nothing, AddressOf EditSettings)
                    _ContextMenuStrip.Items.Add("-")
                    _ContextMenuStrip.Items.Add("Get Images", Nothing, AddressOf GetImages)
                    _ContextMenuStrip.Items.Add("Generate Changes Report", Nothing, AddressOf GenerateChangesReportWithPrompt)
                End If
                Return (_ContextMenuStrip)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
        Get
            Return ("Zalleto Inter-Company Data Exchange Pre-Processor")
        End Get
    End Property

    Public ReadOnly Property UID As System.Guid Implements iJ2BasePI.UID
        Get
            Return (New System.Guid("E9443C01-4071-4DAF-AE02-74D597397940"))
        End Get
    End Property

    Public ReadOnly Property Logo As System.Drawing.Image Implements iJ2BasePI.Logo
        Get
            Return (My.Resources.Zalleto)
        End Get
    End Property

    Public ReadOnly Property Name As String Implements iJ2BasePI.Name
        Get
            Return ("Zalleto Inter-Company Data Exchange Pre-Processor")
        End Get
    End Property

    ''' <summary>
    ''' The interface's export hook. Nothing is exported from this class, matching the IMPORT file
    ''' location.
    ''' </summary>
    Public Sub ExportTransaction(xmlExportData As XElement, Reference As String) Implements IInterCompanyDataExchangeProcessor.ExportTransaction

    End Sub

#End Region

#Region "Settings"

    Public Event PropertyGridSettings(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements iJ2BaseSettingsPI.PropertyGridSettings
    Public Event SettingsAction(sender As iJ2BasePI, e As J2BasePI.PluginSettingsEventArgs) Implements iJ2BaseSettingsPI.SettingsAction

    ''' <summary>
    ''' Kept for iJ2BaseSettingsPI only; no code in this class reads it.
    ''' </summary>
    Public Property enuSettingsType As App_Library.enumPluginSettingsType = App_Library.enumPluginSettingsType.NotSet Implements iJ2BaseSettingsPI.enuSettingsType

    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    ''' <summary>
    ''' Every settings read and save goes through here, so all four data methods and EditSettings
    ''' depend on the host having subscribed to SettingsAction.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        ' Checking the event's backing field lets a missing handler raise a clear error, instead
        ' of the event being ignored and SettingValue staying Nothing.
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

    ''' <summary>
    ''' Loads the stored settings, lets the host show them in a property grid, and writes them back
    ''' only when the host reports acceptance. When no settings are stored it does nothing.
    ''' </summary>
    Public Sub EditSettings() Implements iJ2BaseSettingsPI.EditSettings
        Dim oPluginSettings As clsPluginSettings = Nothing

        Dim oArgs As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetExistingSettings, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oArgs)

        If oArgs.SettingValue IsNot Nothing Then
            oPluginSettings = clsPluginSettings.DeserializeFromXML(oArgs.SettingValue)

            ' Cancel starts as True, so without a handler, or with one that leaves it unchanged,
            ' nothing is saved.
            Dim ceArgs As New System.ComponentModel.CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(oPluginSettings, ceArgs)
            ' The same args object is reused for the save, keeping its Plugin and SettingName,
            ' with the serialised XML and the SaveSettings action.
            If ceArgs.Cancel = False Then
                oArgs.SettingValue = oPluginSettings.SerializeToXML
                oArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.SaveSettings

                RaiseSettingAction(oArgs)
            End If
        End If
    End Sub

#End Region

#Region "Images"

    Private Sub GetImages()
        ' The form gets this plugin instance, so its work reaches settings through this class's
        ' SettingsAction event.
        Using frmGetImages As New frmGetImages With {.oPI = Me}
            frmGetImages.ShowDialog()
        End Using
    End Sub

#End Region

#Region "Reports"

    Private Sub GenerateChangesReportWithPrompt()
        ' The form is given this plugin and is expected to call GenerateChangesReport with the
        ' chosen stream and its own progress bar.
        Using oFORM As New frmGenerateChangesReport With {.oPI = Me}
            oFORM.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Compares the Stocks rows that an import of oDataStream (Nothing reads the configured source)
    ''' would write with the stock cards of the same StkCode in the database, and writes every new
    ''' article and changed price to a CSV file in a new CreatedFiles subfolder.
    ''' </summary>
    Friend Sub GenerateChangesReport(oDataStream As IO.StreamReader, oProgressBar As ProgressBar)
        Try
            ' Runs the normal import to get the Stocks rows, with an empty supplier code. With no
            ' stream given, both the price file and the catalogue come from the configured source.
            ' A result without a Stocks section throws KeyNotFoundException into the general
            ' handler below.
            Dim oStocks As XElement = PreProcessData(oDataStream, Nothing, "")("Stocks")
            ' Opens the host database connection used to look up each article's current stock
            ' card.
            Dim oIBSCon As IBS_DAL.IBSDataContext = IBSSettings.SettingsLibrary.GetDataConnection(True, False, "")
            Dim oLines As New List(Of String) From {"StkCode,Field,Old,New"}
            Dim Changes As Integer = 0

            ' One step per Stocks row; the bar reaches Maximum when the loop ends.
            oProgressBar.Maximum = oStocks.<Row>.Count
            For Each oRow As XElement In oStocks.<Row>
                Dim StkCode As String = oRow.<StkCode>.Value
                ' One lookup per article, matching StkCode without regard to case; the first match
                ' is used.
                Dim oStock As IBS_DAL.Stock = (From f In oIBSCon.Stocks Where StkCode.Equals(f.StkCode, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                If oStock Is Nothing Then
                    oLines.Add("{0},New Article,,".FormatWith(StkCode))
                    Changes += 1
                Else
                    ' Prices left out of the row (CalculateSPAndStdCost = False) are not compared.
                    For Each oPrice As XElement In oRow.Elements.Where(Function(f) {"StkSelling1", "StkSelling2", "StkSelling3", "StkSelling4", "StkStdCost"}.Contains(f.Name.LocalName))
                        ' CallByName reads the stock card property named like the XML element, so
                        ' the data class must expose StkSelling1 to StkSelling4 and StkStdCost.
                        Dim OldValue As Decimal = CDec(CallByName(oStock, oPrice.Name.LocalName, CallType.Get))
                        ' Decimal comparison ignores trailing zeros, so 10.5 in the database
                        ' equals 10.5000 from the import, and no line is written.
                        If OldValue <> CDec(oPrice) Then
                            ' Invariant formatting keeps decimal points as dots so the commas in
                            ' the CSV stay column separators.
                            oLines.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3}", StkCode, oPrice.Name.LocalName, OldValue, CDec(oPrice)))
                            Changes += 1
                        End If
                    Next
                End If
                oProgressBar.Value += 1
            Next

            ' Each report gets a new unique folder under CreatedFiles, so earlier reports are
            ' never overwritten.
            Dim di = oApp.AppFilesAndFolders.Folder(clsAppFilesAndFoldersNoApp.enumAppFolder.CreatedFiles, Nothing).GetUniqueSubDir()
            MakeSureDirectoryExists(di)
            IO.File.WriteAllLines(di.CombineFile("ChangesReport.csv").FullName, oLines)

            Dim oDiagMessage As New J2Dialogue.myDialogueMessage
            oDiagMessage.Buttons = J2Dialogue.DialogueButtons.OK
            oDiagMessage.Icon = J2Dialogue.DialogueIcon.Information
            ' The count includes new articles and each changed price field, so one article can add
            ' up to five.
            oDiagMessage.MessageText = $"{Changes} changes found!"
            Dim oLink = New myLinkLabel With {.Text = "Report Directory"}
            oLink.Links(0).LinkData = di.FullName
            oDiagMessage.MessageObjects.Add(oLink)
            J2Dialogue.GenDialogue(oDiagMessage)
        Catch oMyAppException As J2Errors.myAppException
            ' Application exceptions, such as "No import file!", are shown by message only,
            ' without logging.
            J2Dialogue.ErrorMsg(oMyAppException.Message, "", Nothing, J2Dialogue.DialogueIcon.Error)
        Catch oException As Exception
            ' Other failures are logged first, then a generic message is shown; the user sees the
            ' exception text only in debug mode or as a dealer.
            Dim oEventLog As EventLog = Nothing
            J2Errors.LogError(oException, oEventLog, 0)
            J2Dialogue.ErrorMsg($"Application {oApp.AppName} captured an exception while{Environment.NewLine}generating the changes report!", "", Nothing, J2Dialogue.DialogueIcon.Error)
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                J2Dialogue.ErrorMsg(oException.Message, "", Nothing, J2Dialogue.DialogueIcon.Error)
                If DebugMode() Then Debugger.Break()
            End If
        End Try
    End Sub

#End Region


#End Region

End Class
