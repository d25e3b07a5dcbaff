Option Explicit On
Imports System.xml

Module modCmnDef
    Public gServerUrl As String
    Public gDomain As String
    Public gRootPath As String
    Public gAppPath As String
    Public gIniFilePath As String
    Public gAppName As String
    Public gAppTag As String
    Public gAppFirstReleaseVersion As String
    Public gAppStartup As String
    Public gAppStartupPg As String
    Public gUpdChkSettings As String
    Public gUpdChkSettingsStyle As String
    Public gUpdChkSettingsFile As String
    Public gUpdChkSettingsRoot As String
    Public gUpdChkSettingsName As String
    Public gUpdChkSettingsTrueFlag As String
    Public gUpdChkSettingsXPath As String
    Public gAppLastUpdate As String
    Public gAppLastUpdateChk As String
    Public gAppVersion As String
    Public gAppUdExeLastWriteTime As Date
    Public gProcessCancel As Boolean
    Public gErrMsgHash As New Hashtable
    Public gUpdChkUpdateMode As String
End Module
