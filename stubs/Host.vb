' Stand-in for the host program's plug-in interfaces (IBSPI, J2BasePI), which the host
' hands to every plug-in and which can't be had here. Only what the plug-in uses.
Namespace IBSPI
    Public Interface IIBSPI
    End Interface

    Public Interface iDeli
        Function SaveTransaction(oTransaction As TELLERIO_DAL.Transaction2) As Boolean
        ReadOnly Property MainMenuName As String
        ReadOnly Property ScaleSerial As Byte
        ReadOnly Property ScaleSerialInGroup As Byte
        ReadOnly Property NumberOfScalesInGroup As Byte
        ReadOnly Property GroupPriceDivisor As Integer
        ReadOnly Property GroupReceiptPrefix As String
        ReadOnly Property GroupReceiptSerialLength As Byte
        ReadOnly Property GroupReceiptBarCodeLength As Byte
    End Interface
End Namespace

Namespace J2BasePI
    Public Interface iJ2BasePI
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
        ReadOnly Property ContextMenuStrip As Windows.Forms.ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Drawing.Image
        ReadOnly Property Name As String
    End Interface

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings As CancelEventHandler
        Event SettingsAction As PluginSettingsEventHandler
        Property enuSettingsType As enumPluginSettingsType
        Property GetSuffixName As String
        Sub EditSettings()
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(sender As Object, e As PluginSettingsEventArgs)

    Public Class PluginSettingsEventArgs
        Inherits EventArgs
        Public Enum enumSettingAction
            RequestSetting
            SaveSetting
        End Enum
        Public Property SettingAction As enumSettingAction
        Public Property Plugin As Object
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class

    Public Enum enumPluginSettingsType
        PluginGeneralSettings
    End Enum
End Namespace

Namespace J2BasePI.App_Library
    ''' <summary>A connection the plug-in writes to, kept in its settings XML.</summary>
    Public Class BaseConnectionString
        Public Property ConnectionString As String
        Public Property Enabled As Boolean
        Public Property SupportsTransactionScope As Boolean
        Public Function GetOLEDBConnectionString() As String
            Return ConnectionString
        End Function
    End Class
End Namespace
