''' <summary>
''' Holds process-wide state as public module fields, so any code in the project can read or
''' overwrite them with no locking or ordering enforced here. Only the cancel flag, the three server
''' strings and the empty error-message Hashtable get values at declaration. Every other String
''' field starts as Nothing, and the DateTime field starts at DateTime.MinValue, until some code
''' assigns them, so readers must handle those defaults. The server URL, domain and root path are
''' separate literals, so editing one leaves the others unchanged and they can drift out of step.
''' The Hashtable is untyped, so lookups return Object and need a cast.
''' </summary>
Module modCmnDef

    '********************************************************************************
    '* デバッグメッセージ表示
    '********************************************************************************

    '初期設定中止 (デバッグ用)
    Public gProcessCancel As Boolean = False

    '********************************************************************************
    '* APPフォルダパス
    '********************************************************************************
    Public gAppPath As String

    '********************************************************************************
    '* サーバー関連定数
    '********************************************************************************

    'サーバーURL
    Public gServerUrl As String = "http://203.0.113.10/WebUpdater/WebUpdater.asmx/"

    'ドメイン
    Public gDomain As String = "203.0.113.10"

    'サーバールートパス
    Public gRootPath As String = "/WebUpdater.asmx/"

    'APP.iniファイルパス
    Public gIniFilePath As String


    '********************************************************************************
    '* エラーメッセージ配列
    '********************************************************************************

    ''' <summary>
    ''' エラーメッセージ配列
    ''' </summary>
    Public gErrMsgHash As New Hashtable


    '********************************************************************************
    '* App.iniからの読込項目
    '********************************************************************************

    'APPEXE名称
    Public gAppName As String

    'APPタグ名称
    Public gAppTag As String

    '初回リリース時のバージョン
    Public gAppFirstReleaseVersion As String

    'アプリケーション　スタートアッププログラム
    Public gAppStartup As String
    'アプリケーション　スタートアッププログラムパス
    Public gAppStartupPg As String

    'バージョン情報検索元設定
    Public gUpdChkSettings As String
    'バージョン情報検索スタイル
    Public gUpdChkSettingsStyle As String
    '判定ファイル:FILE選択時
    Public gUpdChkSettingsFile As String
    '検索ﾙｰﾄXML:XML選択時
    Public gUpdChkSettingsRoot As String
    '検索ﾙｰﾄXML_TrueFlag::ファイル/Name
    Public gUpdChkSettingsTrueFlag As String
    '検索ﾙｰﾄXML_XPath
    Public gUpdChkSettingsXPath As String
    '検索ﾙｰﾄXML_TrueFlag::[TrueFlag]属性オプション指定 
    Public gUpdChkSettingsName As String

    'バージョン情報検索パラメータ更新チェックの方法
    Public gUpdChkUpdateMode As String

    'AppUd.exe更新日時
    Public gAppUdExeLastWriteTime As DateTime


    'APPバージョン
    Public gAppVersion As String

    'APP最終更新日時
    Public gAppLastUpdate As String

    'APP最終更新チェック日時
    Public gAppLastUpdateChk As String

End Module
