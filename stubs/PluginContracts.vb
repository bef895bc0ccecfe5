' Stand-in for the host's plug-in contracts (J2BasePI, IBSPI, App_Library): the interfaces,
' event arguments and enums that the host and the plug-in share. Not the real libraries.
Namespace J2BasePI
    Public Class LogMessageEventArgs
        Inherits EventArgs

        Public Enum enumSeverity
            INFORMATION
            SUCCESS
            WARNING
        End Enum

        Public Property Message As String = ""
        Public Property Severity As enumSeverity = enumSeverity.INFORMATION
    End Class

    Public Interface iLogMessages
        Delegate Sub LogMessageEventHandler(sender As Object, e As LogMessageEventArgs)
        Event LogMessage As LogMessageEventHandler
    End Interface

    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            Load
            Save
            GetExistingSettings
            SaveSettings
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String = ""
        ''' <summary>The settings as XML text; Nothing when the host has none.</summary>
        Public Property SettingValue As String
    End Class

    Public Interface iJ2BasePI
        Inherits iLogMessages

        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
        ReadOnly Property Name As String
    End Interface

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings(sender As Object, e As ComponentModel.CancelEventArgs)
        Event SettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs)
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
        Sub EditSettings()
    End Interface
End Namespace

Namespace App_Library
    Public Enum enumPluginSettingsType
        NotSet
    End Enum
End Namespace

Namespace IBSPI
    Public Enum enumPreProcessorType
        XMLImport
    End Enum

    Public Enum enumFileLocation
        IMPORT
    End Enum

    Public Interface IInterCompanyDataExchangeProcessor
        Sub ExportTransaction(xmlExportData As XElement, Reference As String)
    End Interface

    Public Interface IInterCompanyDataExchangePreProcessor
        Inherits IInterCompanyDataExchangeProcessor

        Event GetExchangeRate As J2.J2EventArg.ReturnObjectEventHandler
        ReadOnly Property FileDialogFilter As String
        ReadOnly Property FileLocation As enumFileLocation
        ReadOnly Property PreProcessorType As enumPreProcessorType
        Function PreProcessData(oDataStream As IO.StreamReader, oDataStream2 As IO.StreamReader, SupplierCode As String) As Dictionary(Of String, XElement)
    End Interface
End Namespace
