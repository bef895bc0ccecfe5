' Stand-in for the host's database access (IBS_DAL, IBSSettings): the host's database server is not
' rebuilt; the tables that the plug-in reads come from an XML data file (format in README.md).
Imports System.IO
Imports System.Xml.Serialization

Namespace IBS_DAL
    Public Class IBSDataContext
        Public Property Stocks As New List(Of Stock)
        Public Property ExtraDatas As New List(Of ExtraData)
        Public Property Brands As New List(Of Brand)
    End Class

    Public Class Stock
        Public Property StkUID As Guid
        Public Property StkCode As String
        Public Property StkShortDesc As String
        Public Property StkCreated As Date
        Public Property StkBrand As Guid
        Public Property StkSelling1 As Decimal
        Public Property StkSelling2 As Decimal
        Public Property StkSelling3 As Decimal
        Public Property StkSelling4 As Decimal
        Public Property StkStdCost As Decimal
    End Class

    Public Class ExtraData
        Public Property EDLinkUID As Guid
        Public Property EDType As Integer
        Public Property EDSubType As Integer
        Public Property EDData As String
    End Class

    Public Class Brand
        Public Property BUID As Guid
        Public Property BStatus As Integer
    End Class
End Namespace

Namespace IBSSettings
    Public Class SettingsLibrary
        ''' <summary>
        ''' Reads the data file named by the environment variable IBS_DATA_FILE, else IBSData.xml in
        ''' the working directory.
        ''' </summary>
        Public Shared Function GetDataConnection(ReadOnlyConnection As Boolean, NewConnection As Boolean, ConnectionName As String) As IBS_DAL.IBSDataContext
            Dim DataFile As String = If(Environment.GetEnvironmentVariable("IBS_DATA_FILE"), "IBSData.xml")
            Using oReader As New StreamReader(DataFile)
                Return CType(New XmlSerializer(GetType(IBS_DAL.IBSDataContext)).Deserialize(oReader), IBS_DAL.IBSDataContext)
            End Using
        End Function
    End Class
End Namespace
