Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' The plug-in's settings, kept by the host as XML text and edited in the host's property grid.
''' </summary>
Public Class clsPluginSettings

    ''' <summary>
    ''' XmlSerializer leaves out any member whose value equals its DefaultValue. When the element is
    ''' missing, deserializing keeps the initializer. Each DefaultValue therefore matches its
    ''' initializer; if they differed, a value left at the default would change after a save and
    ''' load.
    ''' </summary>
    <Description("A local folder, or an FTP address (ftp://...) holding the price list and the catalogue."),
     DefaultValue("")>
    Public Property FTPDirectory As String = ""

    <Description("File name of the stock price list (';' delimited)."),
     DefaultValue("")>
    Public Property FTPFileName As String = ""

    <Description("File name of the catalogue (',' delimited)."),
     DefaultValue("")>
    Public Property FTPCatalogueFileName As String = ""

    <Description("FTP user name."),
     DefaultValue("")>
    Public Property FTPUserName As String = ""

    ''' <summary>
    ''' PasswordPropertyText only masks the value in the property grid. SerializeToXML writes it
    ''' like any other string element.
    ''' </summary>
    <Description("FTP password."),
     DefaultValue(""),
     PasswordPropertyText(True)>
    Public Property FTPCredentialsPassword As String = ""

    <Description("Currency of the supplier's prices, handed to the host for the exchange rate."),
     DefaultValue("EUR")>
    Public Property SourceCurrency As String = "EUR"

    ''' <summary>
    ''' This has no DefaultValue, so it is always written. Deserializing adds the stored items to
    ''' the list this initializer creates, and settings XML without the element leaves the list
    ''' empty.
    ''' </summary>
    <Description("Selling price calculations of the stock price list, one per brand.")>
    Public Property Calculations As New List(Of SellingPriceCalculation)

    <Description("Selling price calculations of the Cambium price list, one per category.")>
    Public Property CambiumCalculations As New List(Of CambiumSellingPriceCalculation)

    ''' <summary>
    ''' The type-and-text form makes the default a Decimal 0, the same type as the property, rather
    ''' than the Integer that DefaultValue(0) would hold.
    ''' </summary>
    <Description("Protected Margin percentage of the stock cards."),
     DefaultValue(GetType(Decimal), "0")>
    Public Property DefaultProtectedMargin As Decimal = 0

    <Description("Cost of Goods Sold nominal account of the stock cards."),
     DefaultValue("")>
    Public Property NominalCOGSDefault As String = ""

    <Description("Income nominal account of the stock cards."),
     DefaultValue("")>
    Public Property NominalIncomeDefault As String = ""

    <Description("Asset nominal account of the stock cards."),
     DefaultValue("")>
    Public Property NominalAssetDefault As String = ""

    <Description("Work in Progress nominal account of the stock cards."),
     DefaultValue("")>
    Public Property NominalWIPDefault As String = ""

    <Description("Import the catalogue's image name."),
     DefaultValue(True)>
    Public Property ImportImageLink As Boolean = True

    <Description("Import the catalogue's technical data PDF link."),
     DefaultValue(True)>
    Public Property ImportTechnicalDataPDFLink As Boolean = True

    <Description("Import the catalogue's detailed description."),
     DefaultValue(True)>
    Public Property ImportDetailedDescription As Boolean = True

    ''' <summary>
    ''' With no DefaultValue this is always written. It starts at the smallest date a DateTimePicker
    ''' accepts, so the value can always be shown in one.
    ''' </summary>
    <Description("Get Images takes stock created on or after this date.")>
    Public Property LastStockImageDownload As Date = DateTimePicker.MinimumDateTime

    <Description("Address that Get Images downloads the stock images from; the image name is appended."),
     DefaultValue("https://www.zalleto-italia.it/sito/images/items/")>
    Public Property ImagesURL As String = "https://www.zalleto-italia.it/sito/images/items/"

    ''' <summary>
    ''' Elements that are missing keep the initializer values above, and XML that does not fit this
    ''' class makes XmlSerializer throw InvalidOperationException. StringReader throws on Nothing,
    ''' so a caller has to handle the host's "no settings" case before calling.
    ''' </summary>
    Public Shared Function DeserializeFromXML(XML As String) As clsPluginSettings
        Using oReader As New IO.StringReader(XML)
            Return CType(New XmlSerializer(GetType(clsPluginSettings)).Deserialize(oReader), clsPluginSettings)
        End Using
    End Function

    ''' <summary>
    ''' This is the inverse of DeserializeFromXML. Because the text comes from a StringWriter, its
    ''' XML declaration names UTF-16.
    ''' </summary>
    Public Function SerializeToXML() As String
        Using oWriter As New IO.StringWriter
            Dim oSerializer As New XmlSerializer(GetType(clsPluginSettings))
            oSerializer.Serialize(oWriter, Me)
            Return oWriter.ToString
        End Using
    End Function

End Class
