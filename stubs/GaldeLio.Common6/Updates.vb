' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): a program's update preferences and the address of its update feed.
Imports System.Configuration

Namespace Updates

    ''' <summary>How often updates are looked for, from the least to the most often.</summary>
    Public Enum CheckFrequencyEnum
        Weekly
        Daily
        AppStartup
    End Enum

    ''' <summary>
    ''' The update preferences. The feed's base address is the appSettings value
    ''' "GaldeLio.UpdatesBaseUrl" of the program's App.config.
    ''' </summary>
    Public Class UpdatesSettings
        Public Const BaseUrlSetting As String = "GaldeLio.UpdatesBaseUrl"

        Public Property IsEnabled As Boolean
        Public Property CheckFrequency As CheckFrequencyEnum
        Public Property IncludeAlpha As Boolean
        Public Property IncludeBeta As Boolean

        ''' <summary>
        ''' The feed of that app: "{base}/{appId}/appcast.xml?tracks=release[,beta][,alpha]", so that the
        ''' feed lists only the included tracks.
        ''' </summary>
        Public Function GetAppCastUrl(appId As String) As String
            Dim baseUrl = ConfigurationManager.AppSettings(BaseUrlSetting)
            If String.IsNullOrWhiteSpace(baseUrl) Then Throw New ConfigurationErrorsException($"The application settings have no '{BaseUrlSetting}'.")
            Dim tracks = "release" & If(IncludeBeta, ",beta", "") & If(IncludeAlpha, ",alpha", "")
            Return $"{baseUrl.TrimEnd("/"c)}/{Uri.EscapeDataString(appId)}/appcast.xml?tracks={tracks}"
        End Function
    End Class
End Namespace
