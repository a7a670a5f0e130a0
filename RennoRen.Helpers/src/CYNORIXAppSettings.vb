Imports System.Configuration
Imports System.Collections.Specialized

''' <summary>
''' Läser enskilda inställningar från ett inställningsobjekt: en ApplicationSettingsBase
''' (My.Settings) eller en NameValueCollection (ConfigurationManager.AppSettings).
''' </summary>
Public Class CYNORIXAppSettings

    ''' <summary>
    ''' Läser inställningen sKey till value (String, Long, Boolean eller enum). Saknas
    ''' inställningen, eller är den tom, lämnas value som det är.
    ''' </summary>
    Public Shared Sub GetAppSetting(Of T)(ByRef value As T, ByVal appSettings As Object, ByVal sKey As String)
        Dim oSetting As Object = Nothing
        If TypeOf appSettings Is ApplicationSettingsBase Then
            If DirectCast(appSettings, ApplicationSettingsBase).Properties(sKey) IsNot Nothing Then
                oSetting = DirectCast(appSettings, ApplicationSettingsBase)(sKey)
            End If
        ElseIf TypeOf appSettings Is NameValueCollection Then
            oSetting = DirectCast(appSettings, NameValueCollection)(sKey)
        End If
        If oSetting Is Nothing OrElse String.IsNullOrEmpty(oSetting.ToString) Then Return
        If GetType(T).IsEnum Then
            value = CType([Enum].Parse(GetType(T), oSetting.ToString, True), T)
        Else
            value = CTypeDynamic(Of T)(oSetting)
        End If
    End Sub

End Class
