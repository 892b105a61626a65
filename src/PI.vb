' Writes the scale-sold lines of a finished sale into a ScaleSales table over OLE DB, once for
' each enabled connection string, and hands scale and group settings plus descriptive details to
' the host. Settings load lazily: the first read of Settings, SortOrder or Enabled raises
' SettingsAction to ask the host for the "General" XML, then deserializes and caches it in
' _Settings. SaveTransaction walks the enabled connections, wraps each one in its own serializable
' TransactionScope when that connection supports it, and calls SaveToTable. EditSettings uses the
' same request event, lets a PropertyGridSettings handler edit a fresh copy, and sends it back as
' SaveSetting without touching _Settings.
Imports System.ComponentModel
Imports System.Linq
Imports System.Xml.Serialization
Imports IBSPI
Imports NORVORA
Imports NORVORA.J2Dialogue
Imports J2BasePI
Imports NORVORA.J2Errors
Imports NORVORA.J2Logs
Imports System.IO
Imports System.Reflection
Imports J2BasePI.App_Library
Imports System.Windows.Forms
Imports TELLERIO_DAL

Public Class PI
    Implements iDeli

    Implements iJ2BasePI, IIBSPI, iJ2BaseSettingsPI

    ''' <summary>
    ''' Returns True only when every enabled connection saved. SaveToTable catches its own
    ''' exceptions, so a failure on one connection does not stop the later ones.
    ''' </summary>
    Public Function SaveTransaction(oTransaction As Transaction2) As Boolean Implements iDeli.SaveTransaction
        Dim HasErrors As Boolean = False
        Try
            ' With no enabled connection, the myAppException thrown below is caught at the first
            ' Catch, shown to the user, and the method returns False.
            If Settings.ConnectionStrings.Where(Function(f) f.Enabled).Any Then
                For Each oConStrObject In Settings.ConnectionStrings.Where(Function(f) f.Enabled)
                    Dim HasError As Boolean = False
                    If oConStrObject.SupportsTransactionScope Then
                        ' The scope uses RequiresNew, so each connection gets its own transaction
                        ' that is independent of any ambient one. Maximum timeout and serializable
                        ' isolation apply to the whole receipt.
                        Dim oTranOpt As New Transactions.TransactionOptions With {.Timeout = Transactions.TransactionManager.MaximumTimeout, .IsolationLevel = Transactions.IsolationLevel.Serializable}

                        Using SQLTrans As New Transactions.TransactionScope(Transactions.TransactionScopeOption.RequiresNew, oTranOpt)
                            ' ScaleSerial is zero-padded to three digits, so serial 7 becomes
                            ' "007".
                            HasError = Not SaveToTable(oTransaction, oTransaction.ScaleReceiptData.ScaleSerial.ToString("D3"), oTransaction.ScaleReceiptData.ReceiptNo.Right(10), oConStrObject.GetOLEDBConnectionString())
                            ' Complete runs only after every insert succeeded. Disposing the scope
                            ' without it rolls back the rows already inserted on an enlisted
                            ' connection.
                            If Not HasError Then
                                SQLTrans.Complete()
                            End If
                        End Using
                    Else
                        ' Without a scope, each insert stands alone, so a failure partway through
                        ' leaves the earlier rows of the receipt in the table.
                        HasError = Not SaveToTable(oTransaction, oTransaction.ScaleReceiptData.ScaleSerial.ToString("D3"), oTransaction.ScaleReceiptData.ReceiptNo.Right(10), oConStrObject.GetOLEDBConnectionString())
                    End If
                    ' Errors are ORed in, so one failing connection makes the whole call return
                    ' False.
                    HasErrors = HasErrors Or HasError
                Next
            Else
                Throw New myAppException(String.Format("There is no active connection string in the Deli Plugin '{0}'!", Name) & Environment.NewLine & "Unable to save deli transaction!")
            End If
        Catch ex As myAppException
            HasErrors = True
            ' Expected errors show only their message. Other exceptions are logged first and then
            ' reported with a generic message.
            ErrorMsg(ex.Message, Name)
        Catch ex As Exception
            HasErrors = True
            LogError(ex)
            ErrorMsg(String.Format("Plugin '{0}' captured an exception while", Name) & Environment.NewLine & "trying to saving the Deli Transaction!")
        End Try
        Return Not HasErrors
    End Function

    ''' <summary>
    ''' These pass-through properties read Settings, so the first one used may trigger the lazy
    ''' settings load and throw if the host supplies nothing.
    ''' </summary>
    Public ReadOnly Property MainMenuName As String Implements iDeli.MainMenuName
        Get
            Return Settings.TSMMainMenuName
        End Get
    End Property

    Public ReadOnly Property ScaleSerial As Byte Implements iDeli.ScaleSerial
        Get
            Return Settings.ScaleSerialInCompany
        End Get
    End Property

    Public ReadOnly Property ScaleSerialInGroup As Byte Implements iDeli.ScaleSerialInGroup
        Get
            Return Settings.ScaleSerialInGroup
        End Get
    End Property

    Public ReadOnly Property NumberOfScalesInGroup As Byte Implements iDeli.NumberOfScalesInGroup
        Get
            Return Settings.NumberOfScalesInGroup
        End Get
    End Property

    Public ReadOnly Property GroupPriceDivisor As Integer Implements iDeli.GroupPriceDivisor
        Get
            Return Settings.GroupPriceDivisor
        End Get
    End Property

    Public ReadOnly Property GroupReceiptPrefix As String Implements iDeli.GroupReceiptPrefix
        Get
            Return Settings.GroupReceiptPrefix
        End Get
    End Property

    Public ReadOnly Property GroupReceiptSerialLength As Byte Implements iDeli.GroupReceiptSerialLength
        Get
            Return Settings.GroupReceiptSerialLength
        End Get
    End Property

    Public ReadOnly Property GroupReceiptBarCodeLength As Byte Implements iDeli.GroupReceiptBarCodeLength
        Get
            Return Settings.GroupReceiptBarCodeLength
        End Get
    End Property

    ''' <summary>
    ''' Opens one connection per call and inserts one row per qualifying line. It never throws:
    ''' HasErrors starts True, and only reaching the end of the Try clears it.
    ''' </summary>
    Private Function SaveToTable(oTransaction As TELLERIO_DAL.Transaction2, ScaleNo As String, Receipt As String, ConnString As String) As Boolean
        Dim HasErrors As Boolean = True
        Dim RowNo As Integer
        Try
            Using conn As New OleDb.OleDbConnection(ConnString)
                conn.Open()
                Using cmd As New OleDb.OleDbCommand
                    ' Row numbers restart at 1 for each call and count only the lines that pass
                    ' the filter, so they stay contiguous even if l.RowNo has gaps. The third
                    ' inserted line becomes "0003".
                    RowNo = 1
                    ' Keeps only lines whose item type is S, R, N or A, taken in their original
                    ' row order.
                    For Each Line In (From l In oTransaction.TransactionLines Where l.ItemObject.ItmType.EqualsAny("S"c, "R"c, "N"c, "A"c) Order By l.RowNo)
                        ' OLE DB uses positional ? markers and ignores the parameter names. The
                        ' order of the AddWithValue calls below must match the column list
                        ' exactly.
                        cmd.CommandText = "Insert Into ScaleSales
                                         (SSScaleNo, SSReceipt, SSRowNo, SSDate, SSWeight, SSAmount, SSPLU, SSTranCode, SSDocRef, SSStamp) 
                                         Values(?,?,?,?,?,?,?,?,?,?)"
                        cmd.Connection = conn
                        cmd.CommandType = CommandType.Text
                        ' The same command object is reused for every line, so the previous line's
                        ' parameters must be cleared first.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@ScaleNo", ScaleNo)
                        cmd.Parameters.AddWithValue("@Receipt", Receipt)
                        cmd.Parameters.AddWithValue("@RowNo", RowNo.ToString("D4"))
                        cmd.Parameters.AddWithValue("@TranDate", Truncate(oTransaction.TransactionHeader.THDate))
                        cmd.Parameters.AddWithValue("@Weight", Line.Qty)
                        cmd.Parameters.AddWithValue("@Amount", Line.TotValueTI)
                        ' The PLU is "@" followed by the item type and code. Type S with code 123
                        ' gives "@S123".
                        cmd.Parameters.AddWithValue("@PLU", String.Format("@{0}{1}", Line.ItemObject.ItmType, Line.ItemObject.ItmCode))
                        cmd.Parameters.AddWithValue("@TranCode", "")
                        cmd.Parameters.AddWithValue("@DocRef", "")
                        cmd.Parameters.AddWithValue("@Stamp", Truncate(myGetDateTime))
                        ' A statement that affects no rows counts as a failure. The throw skips
                        ' the remaining lines and, inside a scope, leads to rollback.
                        If cmd.ExecuteNonQuery = 0 Then
                            Throw New DataException("Insert Statement failed!")
                        End If
                        RowNo += 1
                    Next
                    conn.Close()
                End Using
            End Using
            HasErrors = False
        Catch ex As Exception
            HasErrors = True
            ' The exception is not rethrown, so the caller only sees False after this message is
            ' shown.
            ErrorMsg("Could not save to VFP Table!" & Environment.NewLine & "Make sure to install the VFPOLEDB driver!" & Environment.NewLine & ex.GetFullErrorMessage(True))
        End Try
        Return Not HasErrors
    End Function

    ''' <summary>
    ''' Rebuilds the value from its parts, which drops milliseconds and sub-second ticks.
    ''' 14:05:09.870 becomes 14:05:09.000, and the Kind of the result is Unspecified.
    ''' </summary>
    Private Function Truncate([Date] As DateTime) As Date
        Return New Date([Date].Year, [Date].Month, [Date].Day,
            [Date].Hour, [Date].Minute, [Date].Second)
    End Function

    ''' <summary>
    ''' Nothing to do here, because settings load on first use rather than at initialization.
    ''' </summary>
    Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized
    End Sub
    ''' <summary>
    ''' Reading SortOrder or Enabled forces the settings load, so the host's first query can throw
    ''' if the SettingsAction handler is missing or returns nothing.
    ''' </summary>
    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property
    Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
        Get
            GetSettings()
            Return _Settings.Enabled
        End Get
    End Property
    Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
        Get
            Return "NORVORA Software Development Team"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
        Get
            Return "© NORVORA Software"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
        Get
            Return "Saves Transaction to a Deli Table"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
        Get
            Return "Saves Transacton to a Deli Table"
        End Get
    End Property
    Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
        Get
            Return Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property
    Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
        Get
            Return Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property
    Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
        Get
            Return New FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property
    ''' <summary>
    ''' Created on first access and then reused. No items are ever added to it.
    ''' </summary>
    Private _ContextMenuStrip As ContextMenuStrip = Nothing
    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
        Get
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New ContextMenuStrip
            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
        Get
            Return "Saves Transaction to a Deli Table"
        End Get
    End Property

    ''' <summary>
    ''' A fixed identifier is parsed on every call, so it stays the same across loads.
    ''' </summary>
    Public ReadOnly Property UID As Guid Implements iJ2BasePI.UID
        Get
            Return Guid.Parse("bbf174c7-2106-4487-a6f9-d3d10c21c9b6")
        End Get
    End Property

    Public ReadOnly Property Logo As Drawing.Image Implements iJ2BasePI.Logo
        Get
            Return My.Resources.J2_Deli_Butcher
        End Get
    End Property
    Public ReadOnly Property Name As String Implements iJ2BasePI.Name
        Get
            Return "Saves Transaction to a Deli Table"
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until GetSettings succeeds, then holds the cached settings for the life of
    ''' this instance.
    ''' </summary>
    Friend _Settings As clsPluginSettings = Nothing
    Public ReadOnly Property Settings As clsPluginSettings
        Get
            GetSettings()
            Return _Settings
        End Get
    End Property

    Public Event PropertyGridSettings As CancelEventHandler Implements iJ2BaseSettingsPI.PropertyGridSettings
    Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BaseSettingsPI.SettingsAction
    Public Property enuSettingsType As enumPluginSettingsType = enumPluginSettingsType.PluginGeneralSettings Implements iJ2BaseSettingsPI.enuSettingsType
    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    ''' <summary>
    ''' SettingsActionEvent is the hidden field behind the event. If no handler is attached, any
    ''' settings access throws, so the host must subscribe before reading settings.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub


    ''' <summary>
    ''' Works on its own deserialized copy rather than the cached _Settings.
    ''' </summary>
    Public Sub EditSettings() Implements iJ2BaseSettingsPI.EditSettings
        Dim oSettings As clsPluginSettings = Nothing
        Dim Args As New PluginSettingsEventArgs
        Dim CancelArgs As CancelEventArgs
        With Args
            .SettingAction = PluginSettingsEventArgs.enumSettingAction.RequestSetting
            .Plugin = Me
            .SettingName = "General"
        End With
        RaiseSettingAction(Args)
        ' If the host returns no XML, the method silently does nothing.
        If Args.SettingValue IsNot Nothing Then
            oSettings = clsPluginSettings.DeserializeFromXML(Args.SettingValue)
            CancelArgs = New CancelEventArgs
            ' Cancel starts as True, so nothing is saved unless a PropertyGridSettings handler
            ' sets it to False. The handler receives the settings object as the sender and edits
            ' it in place.
            CancelArgs.Cancel = True
            RaiseEvent PropertyGridSettings(oSettings, CancelArgs)
            If Not CancelArgs.Cancel Then
                ' The same Args object is reused with the edited XML and the action switched to
                ' SaveSetting.
                Args.SettingValue = oSettings.SerializeToXML
                Args.SettingAction = PluginSettingsEventArgs.enumSettingAction.SaveSetting
                RaiseSettingAction(Args)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the settings only once. After a success the cached object is never reloaded, and a
    ''' missing value throws from inside whichever property getter called it.
    ''' </summary>
    Private Sub GetSettings()
        If _Settings Is Nothing Then
            Dim Args As New PluginSettingsEventArgs
            With Args
                .SettingAction = PluginSettingsEventArgs.enumSettingAction.RequestSetting
                .Plugin = Me
                .SettingName = "General"
            End With
            RaiseSettingAction(Args)
            If Args.SettingValue IsNot Nothing Then
                _Settings = clsPluginSettings.DeserializeFromXML(Args.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
        End If
    End Sub

End Class
