''' <summary>
''' Checks the plug-in against a Host that answers its settings requests with a fixed XML text. The
''' scale, group and menu values must come from that XML, and the plug-in must fetch it once however
''' many properties are read. A missing handler, or a missing answer, must throw with an exact
''' message. EditSettings must save only when the grid handler leaves Cancel false, and the plug-in
''' must report its own logo, assembly file and version.
''' </summary>
Public Class PluginTests
    <Fact> Public Sub ScaleAndGroupValuesComeFromTheHostSettingsFetchedOnce()
        Dim oSettings As New clsPluginSettings With {.TSMMainMenuName = "Deli", .ScaleSerialInCompany = 7, .ScaleSerialInGroup = 2,
            .NumberOfScalesInGroup = 3, .GroupPriceDivisor = 100, .GroupReceiptPrefix = "27", .GroupReceiptSerialLength = 5,
            .GroupReceiptBarCodeLength = 13, .SortOrder = 4, .Enabled = True}
        Dim oHost As New Host(oSettings.SerializeToXML)
        Dim oPI = oHost.Plugin
        Assert.Equal("Deli", oPI.MainMenuName)
        Assert.Equal(CByte(7), oPI.ScaleSerial)
        Assert.Equal(CByte(2), oPI.ScaleSerialInGroup)
        Assert.Equal(CByte(3), oPI.NumberOfScalesInGroup)
        Assert.Equal(100, oPI.GroupPriceDivisor)
        Assert.Equal("27", oPI.GroupReceiptPrefix)
        Assert.Equal(CByte(5), oPI.GroupReceiptSerialLength)
        Assert.Equal(CByte(13), oPI.GroupReceiptBarCodeLength)
        Assert.Equal(CByte(4), oPI.SortOrder)
        Assert.True(oPI.Enabled)
        ' Ten properties are read above, yet Requests is 1, so the plug-in must keep the settings
        ' after the first fetch.
        Assert.Equal(1, oHost.Requests)
    End Sub

    <Fact> Public Sub SettingsFailWithoutAHandlerOrAValue()
        Assert.Equal("Event 'SettingsAction' is not handled!", Assert.Throws(Of Exception)(Function() New PI().Enabled).Message)
        ' An answer of Nothing fails, unlike "", which gives defaults. The message is compared
        ' character for character with the plug-in's text.
        Assert.Equal("Could not get Settigns for this Plugin!", Assert.Throws(Of Exception)(Function() New Host(Nothing).Plugin.Enabled).Message)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub EditSettingsSavesOnlyWhenTheGridIsConfirmed(Cancel As Boolean)
        ' An empty answer starts the edit from default settings.
        Dim oHost As New Host("")
        Dim oPI = oHost.Plugin
        AddHandler oPI.PropertyGridSettings, Sub(s, e)
                                                 ' The handler receives the settings object itself as
                                                 ' sender, so this change is what gets serialized
                                                 ' when the edit is confirmed.
                                                 CType(s, clsPluginSettings).TSMMainMenuName = "Edited"
                                                 e.Cancel = Cancel
                                             End Sub
        oPI.EditSettings()
        If Cancel Then
            Assert.Empty(oHost.Saved)
        Else
            Assert.Equal("Edited", clsPluginSettings.DeserializeFromXML(Assert.Single(oHost.Saved)).TSMMainMenuName)
        End If
    End Sub

    <Fact> Public Sub IdentifiesItselfToTheHost()
        Dim oPI As New PI
        ' A width of 32 shows that the embedded logo resource was found and decoded.
        Assert.Equal(32, oPI.Logo.Width)
        Assert.Equal(GetType(PI).Assembly.Location, oPI.DLLFile)
        Assert.Equal(GetType(PI).Assembly.GetName.Version, oPI.AboutVersion)
    End Sub
End Class
