''' <summary>
''' Checks that a saved template folder survives a settings reload and that checkSettings then
''' returns True.
''' </summary>
Public Class SettingsTest
    <Fact>
    Public Sub TemplateFolderIsKeptAfterSave()
        EvmeLio.ELDATIAMarkupSettings.ELDATIAConfMarkUp_TemplateFolder = "/tmp/vorlagen"
        EvmeLio.ELDATIAMarkupSettings.saveSettings()
        ' Reload discards this unsaved "x" and rereads stored values, so the assertion depends on
        ' what saveSettings persisted.
        EvmeLio.My.MySettings.Default.us_TemplateFolder = "x"
        EvmeLio.My.MySettings.Default.Reload()
        Assert.Equal("/tmp/vorlagen", EvmeLio.ELDATIAMarkupSettings.ELDATIAConfMarkUp_TemplateFolder)
        Assert.True(EvmeLio.ELDATIAMarkupSettings.checkSettings())
    End Sub
End Class
