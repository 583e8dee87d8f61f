' Exposes the user-scoped template folder setting as a shared property and offers a save step and
' a message-log check; property writes stay in memory until saveSettings runs.
Imports ISH.ISHTools

Public Class ELDATIAMarkupSettings

    ''' <summary>
    ''' Browsable(False) hides this property from property grids.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DisplayName("aktiviert")>
    <System.ComponentModel.Description("Exportieren der FM-Daten nach MapGuide-SDF")>
    <System.ComponentModel.Category("Export MapGuideSDF")>
    <System.ComponentModel.TypeConverter(GetType(ISHTypeConv_Boolean))>
    Public Shared Property ELDATIAConfMarkUp_TemplateFolder() As String
        Get
            Return My.Settings.us_TemplateFolder
        End Get
        Set(ByVal value As String)
            My.Settings.us_TemplateFolder = value
        End Set
    End Property

    Public Shared Sub saveSettings()
        ' Persists every changed My.Settings value, not only the template folder.
        My.Settings.Save()
    End Sub

    Public Shared Function checkSettings() As Boolean
        ' Reads the newest message ID across all types twice; the result is False only if a
        ' message arrives between the two reads.
        Dim lastID As Long = ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.ISHAll)

        If lastID <> ISHMessaging.MessagesLastID(ISHMessaging.MsgTypes.ISHAll) Then
            Return False
        End If
        Return True
    End Function

    Private Class ISHTypeConv_Boolean : Inherits System.ComponentModel.BooleanConverter

        Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            ' Case-insensitive, so "ja" also gives True; any other text gives False.
            Return (value.ToString().ToUpper() = "JA")
        End Function

        Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' Always returns "Ja" or "Nein", whatever destinationType is requested.
            Return IIf(CBool(value), "Ja", "Nein").ToString
        End Function

    End Class
End Class
