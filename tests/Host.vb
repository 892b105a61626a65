''' <summary>
''' The host's part: the plug-in's SettingsAction answers the stored XML and keeps what is saved.
''' </summary>
Friend Class Host
    Public ReadOnly Plugin As New PI
    Public Requests As Integer
    Public Saved As New List(Of String)

    Public Sub New(XML As String)
        AddHandler Plugin.SettingsAction, Sub(s, e)
                                              Assert.Equal("General", e.SettingName)
                                              If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.RequestSetting Then
                                                  Requests += 1
                                                  e.SettingValue = XML
                                              Else
                                                  Saved.Add(e.SettingValue)
                                              End If
                                          End Sub
    End Sub
End Class
