Option Explicit On
Imports System
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Threading

''' <summary>
''' Runs the whole updater from Main. Settings flow from AppUdIni.xml and the optional AppUdEnc.bin
''' into module-level globals. UpdateMyApp may replace the updater and exit; otherwise startDownLoad
''' or startDownLoad_Diff fetch server lists and files while driving frmUpdater's progress bars. The
''' stages hand per-file state to one another through typFile arrays, and YtLog.txt plus the form's
''' log box record each step.
''' </summary>
Module modMain
    ''' <summary>
    ''' StartProcForWait sets this False and p_Exited sets it True; StartExecProgramForWait polls
    ''' it. It is the only signal that a launched program has finished.
    ''' </summary>
    Private chkShellProcessExited As Boolean = False

    'システムスタートアップのメイン関数
    Sub Main()
        'iniファイル読み込み用オブジェクト
        Dim xDoc As XmlDocument = New XmlDocument()
        ' gAppPath anchors every local file used here: the settings XML, the encrypted settings,
        ' the log and the program launched at the end.
        gAppPath = System.Windows.Forms.Application.StartupPath
        gIniFilePath = Path.Combine(gAppPath, "AppUdIni.xml")

        ' AddLogText only appends, so deleting the previous log makes each run start with an empty
        ' file.
        If File.Exists(Path.Combine(gAppPath, "YtLog.txt")) = True Then
            File.Delete(Path.Combine(gAppPath, "YtLog.txt"))
        End If

        ' 設定ファイルを探す
        If File.Exists(gIniFilePath) = False Then
            ' Without the settings XML nothing else can be read, so Main stops before any network
            ' call and without launching the application.
            MsgBox( _
                "アップデート設定ファイルがありません。処理を中断します。", MsgBoxStyle.Information, "アップデート")
            Exit Sub
        End If


        '暗号化した設定ファイルがあれば読み込む
        '暗号化した設定ファイルの読み込み
        Dim strEncPath As String = Path.Combine(gAppPath, "AppUdEnc.bin")
        ' Stays empty when AppUdEnc.bin is absent, in which case gServerUrl, gDomain and gRootPath
        ' are not assigned here at all.
        Dim strEncData As String = ""
        If File.Exists(strEncPath) = True Then
            strEncData = DecryptFileStringUTF8(strEncPath, "ENCRYPTION_PASSWORD_PLACEHOLDER")

            Dim encDataLines() As String = Split(strEncData, vbCrLf)
            For Each encDataLine As String In encDataLines
                ' Split on "=" cuts at every equals sign, so only the text between the first and
                ' second "=" becomes the value, e.g. "RootPath=a=b" yields "a". Keys other than
                ' the three named ones are ignored.
                Dim nameValue() As String = Split(encDataLine, "=")
                If nameValue(0) = "ServerURL" Then
                    gServerUrl = nameValue(1)
                ElseIf nameValue(0) = "Domain" Then
                    gDomain = nameValue(1)
                ElseIf nameValue(0) = "RootPath" Then
                    gRootPath = nameValue(1)
                End If
            Next
        End If

        ' 設定ファイルからデータを取得する
        '' アプリケーションデータを設定する
        xDoc.Load(gIniFilePath)
        ' setGlobalIniData turns a missing element into "", so an absent setting reads as empty
        ' instead of throwing.
        gAppName = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/AppName"))
        gAppTag = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/AppTag"))
        gAppFirstReleaseVersion = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/AppFirstReleaseVersion"))
        gAppStartup = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/AppStartup"))
        gAppStartupPg = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/AppStartupPg"))

        ' アップデート条件があれば取得する
        gUpdChkSettings = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettings"))
        ' These settings matter only when UpdChkSettings is exactly "TRUE". They name a flag file,
        ' its format ("INI" or "XML"), where the flag sits inside it, and the value that permits
        ' an update.
        gUpdChkSettingsStyle = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettingsStyle"))
        gUpdChkSettingsFile = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettingsFile"))
        gUpdChkSettingsRoot = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettingsRoot"))
        gUpdChkSettingsName = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettingsName"))
        gUpdChkSettingsTrueFlag = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettingsTrueFlag"))
        gUpdChkSettingsXPath = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkSettingsXPath"))

        ' An empty AppVersion marks a first run and is replaced with AppFirstReleaseVersion before
        ' any version comparison happens.
        gAppVersion = setGlobalIniData(xDoc.SelectSingleNode("//UpdateSetting/AppVersion"))

        ' 最終更新日時
        gAppLastUpdate = setGlobalIniData(xDoc.SelectSingleNode("//UpdateSetting/AppLastUpdate"))
        ' 最終更新チェック日時
        gAppLastUpdateChk = setGlobalIniData(xDoc.SelectSingleNode("//UpdateSetting/AppLastUpdateChk"))

        ' アップデートモード
        gUpdChkUpdateMode = setGlobalIniData(xDoc.SelectSingleNode("//InitialSetting/UpdChkUpdateMode"))

        ' 自身のオリジナルアップデータの更新日時を取得
        gAppUdExeLastWriteTime = getMyAppLastWriteTime()

        '' エラーメッセージを設定する
        readErrorMsgHash(xDoc)

        ' アプリケーションバージョンが初回であれば初期バージョンに設定する
        If gAppVersion = "" Then
            ' ここでは一旦初回アップデート処理を行う為、初期バージョンをiniファイルに保存し、グローバル変数にも設定する
            xDoc.SelectSingleNode("//UpdateSetting/AppVersion").InnerText = gAppFirstReleaseVersion
            ' Saving the first-release version means later runs no longer see an empty AppVersion.
            ' The global is set as well so this run compares against the same value.
            xDoc.Save(gIniFilePath)
            gAppVersion = gAppFirstReleaseVersion
        End If
        ' The document is released here; startDownLoad and startDownLoad_Diff reload the XML from
        ' disk before writing results back.
        xDoc = Nothing

        ' アップデートフラグに対するファイルをチェック
        If gUpdChkSettings = "TRUE" Then
            ' The flag file path is relative to the startup folder. When the file is missing, the
            ' update runs anyway.
            Dim strUpdateFlagFile As String = Path.Combine(System.Windows.Forms.Application.StartupPath, gUpdChkSettingsFile)
            Dim strUpdateFlag As String = ""
            If File.Exists(strUpdateFlagFile) = True Then
                If gUpdChkSettingsStyle = "INI" Then
                    strUpdateFlag = GetIniFileData(strUpdateFlagFile, gUpdChkSettingsRoot, gUpdChkSettingsName)
                    ' UCase makes the comparison case-insensitive, e.g. a TrueFlag of "yes"
                    ' matches "YES". On a mismatch the update is skipped, but the application is
                    ' still launched at Process_End.
                    If UCase(gUpdChkSettingsTrueFlag) = UCase(strUpdateFlag) Then
                    Else
                        GoTo Process_End
                    End If
                ElseIf gUpdChkSettingsStyle = "XML" Then
                    Dim xmlupdateDoc As XmlDocument = New XmlDocument
                    ' An exception while loading the XML flag file or evaluating the XPath is
                    ' caught and ignored. No jump happens then, so the update proceeds as if the
                    ' flag had matched.
                    Try
                        ''iniファイルを読み込む
                        xmlupdateDoc.Load(strUpdateFlagFile)
                        strUpdateFlag = setGlobalIniData(xmlupdateDoc.SelectSingleNode(gUpdChkSettingsXPath))
                        If UCase(gUpdChkSettingsTrueFlag) = UCase(strUpdateFlag) Then
                        Else
                            GoTo Process_End
                        End If
                    Catch ex As Exception
                    Finally
                        xmlupdateDoc = Nothing
                        GC.Collect()
                    End Try
                End If
            Else
                'ファイルがなければアップデート実行
            End If
        End If

        ' UpdateMyApp returns True only after it has started AppUdRestart.exe and called
        ' Application.Exit. Main then stops without showing the form or launching the application.
        If UpdateMyApp() = True Then
            Exit Sub
        End If

        ' 更新画面の生成と処理の開始
        frmUpdater.Show()
        frmUpdater.txtFunction.Text = "サーバーへ接続しています"
        frmUpdater.pgProcess.Value = 0
        frmUpdater.pgFile.Value = 0
        frmUpdater.pgByte.Value = 0
        frmUpdater.txtFunction.Update()
        ' DoEvents lets the form paint before chkServerConnect blocks on the network request.
        System.Windows.Forms.Application.DoEvents()

        ' On failure, the message shown is entry "000001" in gErrMsgHash, which readErrorMsgHash
        ' filled from the ErrorMessage elements' No attributes. Control then goes straight to the
        ' launch step.
        If chkServerConnect() = False Then
            MsgBox( _
                gErrMsgHash("000001").ToString(), MsgBoxStyle.Exclamation, "アップデート")
            GoTo Process_End
        End If
        ' startDownLoad and startDownLoad_Diff poll gProcessCancel between steps, so it is cleared
        ' just before either one starts.
        gProcessCancel = False

        Dim chkUpd As Boolean = True
        ' Only the exact string "DIFF" selects the version-by-version path. Any other value,
        ' including an empty one, uses the full-list download.
        If gUpdChkUpdateMode = "DIFF" Then
            chkUpd = startDownLoad_Diff()
        Else
            chkUpd = startDownLoad()

        End If

' This point is reached after a finished update, a flag mismatch or a failed server check.
' AppStartup is tested with ToUpper, so "true" and "True" count as well, unlike the exact "TRUE"
' test for UpdChkSettings.
Process_End:
        ' アップデート実行時自動起動設定されていればアプリケーション実行
        If gAppStartup.ToUpper = "TRUE" Then
            Dim commandLine As String = ""
            For Each arg As String In My.Application.CommandLineArgs
                If commandLine <> "" Then
                    commandLine = commandLine & " "
                End If
                ' Each argument this updater received is wrapped in double quotes and passed on.
                ' For example, arguments a and b c become the tail ` "a" "b c"`, including the
                ' leading space added afterwards.
                commandLine = commandLine & """" & arg & """"
            Next
            If commandLine <> "" Then
                commandLine = " " & commandLine
            End If
            Dim executeFileName As String = Path.Combine(gAppPath, gAppStartupPg)

            If File.Exists(executeFileName) = True Then
                ' With Wait set to False, Shell returns at once, so the updater ends without
                ' waiting for the application. The quotes keep a path with spaces intact.
                Shell("""" & executeFileName & """" & commandLine, AppWinStyle.NormalFocus, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each ErrorMessage element's text is stored under its No attribute, with the literal two
    ''' characters \n turned into CRLF. An element lacking No raises a NullReferenceException while
    ''' the settings load.
    ''' </summary>
    Private Sub readErrorMsgHash(ByVal xDoc As XmlDocument)
        ' レスポンスのサーバーエラー文言定義を取得する
        Dim errMsgArray = xDoc.SelectNodes("//InitialSetting/ErrorMessage")
        Dim errMsg As String
        For Each nodeMsg As XmlNode In errMsgArray
            errMsg = nodeMsg.InnerText
            errMsg = Replace(errMsg, "\n", vbCrLf)
            gErrMsgHash(nodeMsg.Attributes("No").InnerText) = errMsg
        Next
    End Sub

    ' XmlNodeがあればInnerTextを返し、なければ""を返す
    Private Function setGlobalIniData(ByVal xNode As XmlNode) As String
        ' Lets callers pass SelectSingleNode results straight in. No match gives "", and a match
        ' gives InnerText, which for an element includes the text of all its descendants.
        Dim strRtn As String = ""
        If xNode Is Nothing Then
            strRtn = ""
        Else
            strRtn = xNode.InnerText
        End If
        Return strRtn
    End Function

    ''' <summary>
    ''' Calls the HelloWorld operation. An empty reply, or one starting with ERROR: or EXCEPT:,
    ''' counts as no connection; any other text counts as connected, whatever it says.
    ''' </summary>
    Private Function chkServerConnect() As Boolean
        Dim rtnFlg As Boolean = True
        Dim ResCode As String

        '呼び出し
        ResCode = WebReqMultiPtnConn("HelloWorld", "", "")
        '正常終了時は"OK"
        '異常終了時は"ERROR"
        '例外発生時は"EXCEPT"
        '接続失敗時は""

        If ResCode = "" Then
            rtnFlg = False
        Else
            ' Mid(s, 1, Len(prefix)) takes the first characters of the reply, so "ERROR: timeout"
            ' matches, while a shorter reply such as "ERR" cannot match.
            If Mid(ResCode, 1, Len("ERROR:")) = "ERROR:" Then
                '"ERROR:"
                rtnFlg = False

            ElseIf Mid(ResCode, 1, Len("EXCEPT:")) = "EXCEPT:" Then
                '"EXCEPT:"
                rtnFlg = False

            Else
                '""
            End If
        End If
        Return rtnFlg
    End Function

    ' Web通信設定
    Private Function startDownLoad() As Boolean
        ' Full update. It fetches the newest version info and the complete file list, then runs
        ' the numbered stages in order: decide per file, download, back up, copy into place,
        ' restore timestamps, clean up, and record the version. Each stage reads typFile fields
        ' set by earlier ones, so the order cannot change. It returns False if a download or copy
        ' failed, which keeps the stored version so the next run tries again.
        Dim xDoc As XmlDocument = New XmlDocument()
        Dim returnFlg As Boolean = True
        Dim VerInfo() As String
        Dim newVersion As String
        Dim newLastUpdate As String
        ' Sign of chkVersion(server, local): positive means the server version is newer.
        Dim chkVer As Integer
        Dim chkLastUpdate As Integer
        Dim chkUrlLink As Boolean
        Dim UrlLink As String

        Dim AppDstData As String
        Dim arrayDst() As typDst
        Dim xmlReadNodes As System.Xml.XmlNodeList
        Dim xmlReadNode As System.Xml.XmlNode
        Dim arryFile() As typFile

        Dim chkUseSplitLimit As Boolean = False
        Dim chkSplitLimit As Integer = 0

        frmUpdater.btnCancel.Enabled = True

        frmUpdater.txtFilename.Text = ""
        frmUpdater.txtFunction.Update()

        frmUpdater.pgProcess.Minimum = 0
        ' Maximum 11 equals the number of pgProcess increments made across the stages of this
        ' function.
        frmUpdater.pgProcess.Maximum = 11
        frmUpdater.pgProcess.Value = 0
        frmUpdater.pgFile.Minimum = 0
        frmUpdater.pgFile.Maximum = 100
        frmUpdater.pgFile.Value = 0
        frmUpdater.pgByte.Minimum = 0
        frmUpdater.pgByte.Maximum = 100
        frmUpdater.pgByte.Value = 0

        '------------------------------------------------------------------------------------------
        ' 【８．１ アップデートリスト取得】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "アップデートリスト取得"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        AddLogText("------------------------------------------------------------", False)
        AddLogText("アップデートリスト取得")
        ' An empty result covers a failed request as well as an ERROR: or EXCEPT: reply. It ends
        ' this pass with False and no changes.
        AppDstData = getUpdateProjectDataVer2(gAppTag, gAppFirstReleaseVersion)
        System.Windows.Forms.Application.DoEvents()
        If AppDstData = "" Then
            AddLogText("アップデートリストの取得に失敗しました")
            returnFlg = False
            GoTo Process_End
        Else
            ' The reply is :::-separated. Field 0 is the server version and field 1 its release
            ' date; optional fields 2 and 3 are "LinkOpen" and a URL. For example, "1.2:::D" gives
            ' version 1.2, date D and no link.
            VerInfo = Split(AppDstData, ":::")
            newVersion = VerInfo(0)
            newLastUpdate = VerInfo(1)
            chkVer = chkVersion(newVersion, gAppVersion)
            chkLastUpdate = chkReleaseDate(newLastUpdate, gAppLastUpdate)
            chkUrlLink = False
            UrlLink = ""
            ' A link is taken only when field 2 is exactly "LinkOpen". It is opened at Process_End
            ' even when the version check finds nothing to update.
            If VerInfo.Length > 2 Then
                If VerInfo(2) = "LinkOpen" Then
                    chkUrlLink = True
                    UrlLink = VerInfo(3)
                Else
                End If
            End If

            ' A server version older than the local one ends with success and no changes. An equal
            ' version continues only when the server date is strictly later. chkReleaseDate
            ' returns 0 when either date is empty, so an empty date also stops here.
            If chkVer < 0 Then
                '現在のバージョンより低いバージョンのアップデート設定の為、処理を中断する
                returnFlg = True
                AddLogText("最新バージョンなので更新する必要はありません")
                GoTo Process_End
            ElseIf chkVer = 0 Then
                '同一バージョンの場合は、アップデートリストの更新日を前回アップデート日と比較し、前回比アップデートがあれば処理を続ける
                '更新日時がない場合にも処理を続ける

                If chkLastUpdate <= 0 Then
                    '現在のバージョンより低い日時のアップデート設定の為、処理を中断する
                    ' 更新が同一日時の為、処理を中断する
                    returnFlg = True
                    AddLogText("最新バージョンなので更新する必要はありません")
                    GoTo Process_End
                End If
            End If
        End If
        ' Cancel_Exit skips the XML write-back, so a cancelled run keeps the old version in the
        ' settings file.
        If gProcessCancel = True Then
            GoTo Cancel_Exit
        End If

        '------------------------------------------------------------------------------------------
        ' 【８．２ 保存先情報取得】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "保存先リスト取得"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        ' chgHtmlEnc restores &lt; and &gt; so the escaped reply can be parsed. LoadXml throws if
        ' the result is still not well-formed XML.
        AppDstData = chgHtmlEnc(getUpdateXmlData(gAppTag, gAppFirstReleaseVersion))
        System.Windows.Forms.Application.DoEvents()
        arrayDst = Nothing
        xDoc.LoadXml(AppDstData)
        xmlReadNodes = xDoc.SelectNodes("//InstallPathReg/Data")
        If (xmlReadNodes Is Nothing) Then
            '更新情報が不正である為、処理を中断する
            returnFlg = False
            AddLogText("保存先情報が不正な為、更新できません")
            GoTo Process_End
        Else
            ' The array grows one slot per Data element. An empty DstNo in slot 0 marks it as
            ' unused, so the first element fills slot 0 and each later one first extends the array
            ' with ReDim Preserve. With no Data elements, one blank entry remains.
            ReDim arrayDst(0)
            arrayDst(0).DstNo = ""
            For Each xmlReadNode In xmlReadNodes
                System.Windows.Forms.Application.DoEvents()
                If gProcessCancel = True Then
                    GoTo Cancel_Exit
                End If

                If arrayDst(0).DstNo = "" Then
                Else
                    ReDim Preserve arrayDst(UBound(arrayDst) + 1)
                End If
                ' Every Data element must carry No, Path and PathType. A missing attribute throws
                ' a NullReferenceException that leaves startDownLoad.
                arrayDst(UBound(arrayDst)).DstNo = xmlReadNode.Attributes("No").InnerText
                arrayDst(UBound(arrayDst)).DstPath = xmlReadNode.Attributes("Path").InnerText
                arrayDst(UBound(arrayDst)).DstType = xmlReadNode.Attributes("PathType").InnerText
                ' PathType decides DstLocalPath. "0" looks the path up through getRegistoryStr,
                ' "1" expands bracketed folder tokens, and "2" keeps DstPath unchanged. Any other
                ' type leaves DstLocalPath unassigned, and an unassigned string compares equal to
                ' "" in VB.
                If arrayDst(UBound(arrayDst)).DstType = "0" Then
                    arrayDst(UBound(arrayDst)).DstLocalPath = getRegistoryStr(arrayDst(UBound(arrayDst)).DstPath)
                ElseIf arrayDst(UBound(arrayDst)).DstType = "1" Then
                    arrayDst(UBound(arrayDst)).DstLocalPath = arrayDst(UBound(arrayDst)).DstPath
                    With arrayDst(UBound(arrayDst))
                        ' Each token is replaced with an Environment.GetFolderPath result, e.g.
                        ' "[ProgramFilesFolder]\App" becomes the Program Files path followed by
                        ' \App. Replace is case-sensitive here, so "[desktop]" stays literal.
                        .DstLocalPath = Replace(.DstLocalPath, "[SystemFolder]", System.Environment.GetFolderPath(Environment.SpecialFolder.System))
                        .DstLocalPath = Replace(.DstLocalPath, "[WindowsFolder]", System.Environment.GetFolderPath(Environment.SpecialFolder.Windows))
                        .DstLocalPath = Replace(.DstLocalPath, "[ProgramFilesFolder]", System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
                        .DstLocalPath = Replace(.DstLocalPath, "[ApplicationData]", System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
                        .DstLocalPath = Replace(.DstLocalPath, "[LocalApplicationData]", System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
                        .DstLocalPath = Replace(.DstLocalPath, "[Desktop]", System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
                        .DstLocalPath = Replace(.DstLocalPath, "[MyDocuments]", System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
                    End With
                ElseIf arrayDst(UBound(arrayDst)).DstType = "2" Then
                    arrayDst(UBound(arrayDst)).DstLocalPath = arrayDst(UBound(arrayDst)).DstPath
                End If
            Next

            ' Splitができるかどうか・・・ 
            xmlReadNode = xDoc.SelectSingleNode("//FileListHedder/UseSplitLimit")
            If xmlReadNode Is Nothing Then
            Else
                ' Assigning InnerText to a Boolean uses VB string conversion. "True", "False" and
                ' numeric text convert; any other text throws InvalidCastException.
                chkUseSplitLimit = xmlReadNode.InnerText
            End If
            xmlReadNode = xDoc.SelectSingleNode("//FileListHedder/SplitLimit")
            If xmlReadNode Is Nothing Then
            Else
                chkSplitLimit = xmlReadNode.InnerText
            End If
            ' Chunked downloads need a limit of at least 1024. A smaller or absent SplitLimit
            ' turns them off, e.g. a SplitLimit of 512 forces every file into a single request.
            If chkSplitLimit < 1024 Then
                chkUseSplitLimit = False
            End If

        End If

        '------------------------------------------------------------------------------------------
        ' 【８．３ 更新ファイルリスト取得】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "更新ファイルリスト取得"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        arryFile = Nothing
        ' The file list comes from the same parsed reply as the destinations. Each Data element
        ' becomes one typFile whose working fields are reset, so later stages can tell what
        ' happened to it.
        xmlReadNodes = xDoc.SelectNodes("//FileListBody/Data")
        If (xmlReadNodes Is Nothing) Then
            '更新情報が不正である為、処理を中断する
            returnFlg = False
            AddLogText("ファイル情報が不正な為、更新できません")
            GoTo Process_End
        Else
            ReDim arryFile(0)
            arryFile(0).vFilename = ""
            ' pgFile.Maximum is the file count. Each per-file stage resets Value to 0 and adds one
            ' per entry.
            frmUpdater.pgFile.Maximum = xmlReadNodes.Count
            frmUpdater.pgFile.Value = 0
            For Each xmlReadNode In xmlReadNodes
                System.Windows.Forms.Application.DoEvents()
                If gProcessCancel = True Then
                    GoTo Cancel_Exit
                End If
                frmUpdater.pgFile.Value += 1
                If arryFile(0).vFilename = "" Then
                Else
                    ReDim Preserve arryFile(UBound(arryFile) + 1)
                End If

                arryFile(UBound(arryFile)).vFilename = xmlReadNode.Attributes("Filename").InnerText
                frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFile(UBound(arryFile)).vFilename
                frmUpdater.txtFilename.Update()
                arryFile(UBound(arryFile)).vPath = xmlReadNode.Attributes("Path").InnerText
                arryFile(UBound(arryFile)).vCreationTime = xmlReadNode.Attributes("CreationTime").InnerText
                arryFile(UBound(arryFile)).vLastWriteTime = xmlReadNode.Attributes("LastWriteTime").InnerText
                arryFile(UBound(arryFile)).vOverwrite = xmlReadNode.Attributes("Overwrite").InnerText
                arryFile(UBound(arryFile)).vRegist = xmlReadNode.Attributes("Regist").InnerText
                arryFile(UBound(arryFile)).vSize = xmlReadNode.Attributes("Size").InnerText
                arryFile(UBound(arryFile)).vVersion = xmlReadNode.Attributes("Version").InnerText
                arryFile(UBound(arryFile)).vDstNo = xmlReadNode.Attributes("DstNo").InnerText
                ' vLocalCheck starts at -1, meaning undecided. The check stage sets 0 (keep
                ' local), 1 (overwrite), 2 (new file or run-only destination) or 99 (no
                ' destination), and every later stage skips -1, 99 and 0.
                arryFile(UBound(arryFile)).vLocalCheck = -1
                arryFile(UBound(arryFile)).vCopyFilePath = ""
                arryFile(UBound(arryFile)).vTmpBackupOk = False
                arryFile(UBound(arryFile)).vTmpBackupPath = ""
                arryFile(UBound(arryFile)).vTmpDownloadOk = False
                arryFile(UBound(arryFile)).vTmpDownloadPath = ""
                arryFile(UBound(arryFile)).vUpdateOk = False
            Next
        End If

        '------------------------------------------------------------------------------------------
        ' 【８．４ 一時ファイル作成（アップデートデータフォルダ、アップデートバックアップフォルダ、アップデート一時格納フォルダ作成）】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "一時フォルダ取得"
        frmUpdater.pgProcess.Value += 1
        ' The working folders sit in AppUdData under the user's local application data.
        ' DownloadData, BackupData and DownloadTemp are wiped and recreated so nothing from an
        ' earlier run is reused.
        Dim strUserProfilePath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim strTempUpdateDataPath As String = Path.Combine(strUserProfilePath, "AppUdData")
        Dim strTempUpdateDownloadPath As String
        Dim strTempUpdateBackupPath As String
        Dim strTempUpdateTempPath As String
        If Directory.Exists(strTempUpdateDataPath) = False Then
            Directory.CreateDirectory(strTempUpdateDataPath)
        End If
        strTempUpdateDownloadPath = Path.Combine(strTempUpdateDataPath, "DownloadData")
        If Directory.Exists(strTempUpdateDownloadPath) = True Then
            Directory.Delete(strTempUpdateDownloadPath, True)
        End If
        Directory.CreateDirectory(strTempUpdateDownloadPath)
        strTempUpdateBackupPath = Path.Combine(strTempUpdateDataPath, "BackupData")
        If Directory.Exists(strTempUpdateBackupPath) = True Then
            Directory.Delete(strTempUpdateBackupPath, True)
        End If
        Directory.CreateDirectory(strTempUpdateBackupPath)
        strTempUpdateTempPath = Path.Combine(strTempUpdateDataPath, "DownloadTemp")
        If Directory.Exists(strTempUpdateTempPath) = True Then
            Directory.Delete(strTempUpdateTempPath, True)
        End If
        Directory.CreateDirectory(strTempUpdateTempPath)

        '------------------------------------------------------------------------------------------
        ' 【８．５ 更新ファイルチェック】
        '------------------------------------------------------------------------------------------
        If gProcessCancel = True Then
            GoTo Cancel_Exit
        End If
        frmUpdater.txtFunction.Text = "更新ファイルチェック"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        Dim localLastWriteTime As String = ""
        frmUpdater.pgFile.Value = 0
        ' Decides each file's vLocalCheck by comparing the server entry with whatever exists at
        ' its destination path.
        For iLoopCount = 0 To UBound(arryFile)
            System.Windows.Forms.Application.DoEvents()
            If gProcessCancel = True Then
                GoTo Cancel_Exit
            End If

            frmUpdater.pgFile.Value += 1
            frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFile(iLoopCount).vFilename
            frmUpdater.txtFilename.Update()
            ' Files bound for a type "2" destination get 2 without looking at disk, so they are
            ' always downloaded.
            If getDstType4DstNo(arrayDst, arryFile(iLoopCount).vDstNo) = "2" Then
                arryFile(iLoopCount).vLocalCheck = 2
            Else
                'ローカル保存先確認
                arryFile(iLoopCount).vCopyFilePath = getFileRootPath(arryFile(iLoopCount).vDstNo, arrayDst)
                ' getFileRootPath takes an Integer, so vDstNo is converted and a non-numeric value
                ' throws. An empty result means no destination matched, and the file gets 99.
                If arryFile(iLoopCount).vCopyFilePath = "" Then
                    'ローカル保存先が無い
                    arryFile(iLoopCount).vLocalCheck = 99
                Else
                    ' Joins the destination root, the relative vPath and the file name, e.g. root
                    ' C:\App, path bin and name a.dll give C:\App\bin\a.dll. Path.Combine drops
                    ' the root if vPath is itself rooted.
                    arryFile(iLoopCount).vCopyFilePath = Path.Combine(arryFile(iLoopCount).vCopyFilePath, arryFile(iLoopCount).vPath)
                    arryFile(iLoopCount).vCopyFilePath = Path.Combine(arryFile(iLoopCount).vCopyFilePath, arryFile(iLoopCount).vFilename)
                    ' A file missing on disk gets 2 whatever its Overwrite value. For an existing
                    ' file, vOverwrite is compared with numbers, so VB converts the text: "0"
                    ' always overwrites, "1" never does, any other number falls through to the
                    ' date test, and non-numeric text throws.
                    AddLogText("更新ファイルチェック:" & arryFile(iLoopCount).vFilename)

                    'ローカル保存先がある
                    If System.IO.File.Exists(arryFile(iLoopCount).vCopyFilePath) = False Then
                        arryFile(iLoopCount).vLocalCheck = 2
                    Else
                        ' ファイルが存在する
                        If arryFile(iLoopCount).vOverwrite = 0 Then
                            ' 無条件上書き
                            arryFile(iLoopCount).vLocalCheck = 1
                        ElseIf arryFile(iLoopCount).vOverwrite = 1 Then
                            ' 無条件で上書きしない
                            arryFile(iLoopCount).vLocalCheck = 0
                        Else
                            ' ファイルと比較し新しいものであれば上書きする
                            Dim fi As New System.IO.FileInfo(arryFile(iLoopCount).vCopyFilePath)
                            ' The format drops fractions of a second, so a local file written at
                            ' 10:00:00.7 compares equal to a server time of 10:00:00.
                            localLastWriteTime = Format(fi.LastWriteTime, "yyyy/MM/dd HH:mm:ss")
                            ' A strictly later server write time schedules an overwrite. If only
                            ' the server creation time is later, the empty branch leaves
                            ' vLocalCheck at -1, and every later stage skips the file; otherwise 0
                            ' keeps the local copy.
                            If chkReleaseDate(arryFile(iLoopCount).vLastWriteTime, localLastWriteTime) > 0 Then
                                arryFile(iLoopCount).vLocalCheck = 1
                            ElseIf chkReleaseDate(arryFile(iLoopCount).vCreationTime, localLastWriteTime) > 0 Then
                                ' タイムスタンプの更新処理があるので作成日時もチェックする必要があるため以下の条件式は改訂
                            Else
                                arryFile(iLoopCount).vLocalCheck = 0
                            End If
                        End If
                    End If
                End If
            End If
        Next iLoopCount

        '------------------------------------------------------------------------------------------
        ' 【８．６ ファイルダウンロード】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "ファイルダウンロード"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        frmUpdater.pgFile.Value = 0
        Dim strTempFilename As String
        Dim strTempTargetFilename As String
        ' Every download lands first in this one temp file and is then copied to its own path.
        ' Deleting the temp file after each file keeps chunked downloads, which append, from
        ' adding to the previous file's bytes.
        strTempTargetFilename = Path.Combine(strTempUpdateTempPath, "DownloadData.tmp")
        If File.Exists(strTempTargetFilename) Then
            File.Delete(strTempTargetFilename)
        End If
        For iLoopCount = 0 To UBound(arryFile)
            System.Windows.Forms.Application.DoEvents()
            If gProcessCancel = True Then
                GoTo Cancel_Exit
            End If
            frmUpdater.pgFile.Value += 1
            frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFile(iLoopCount).vFilename
            frmUpdater.txtFilename.Update()
            ' An Integer compared with False matches 0, so this skips keep-local entries along
            ' with undecided (-1) and no-destination (99) ones.
            If arryFile(iLoopCount).vLocalCheck = -1 Then
                Continue For
            ElseIf arryFile(iLoopCount).vLocalCheck = 99 Then
                Continue For
            ElseIf arryFile(iLoopCount).vLocalCheck = False Then
                Continue For
            End If
            AddLogText("ダウンロード:" & arryFile(iLoopCount).vFilename)
            ' The server path is DstNo\vPath\vFilename, and the same relative path is mirrored
            ' under DownloadData; e.g. DstNo 1, path bin and name a.dll request 1\bin\a.dll.
            strTempFilename = Path.Combine(arryFile(iLoopCount).vDstNo, arryFile(iLoopCount).vPath)
            strTempFilename = Path.Combine(strTempFilename, arryFile(iLoopCount).vFilename)
            arryFile(iLoopCount).vTmpDownloadPath = Path.Combine(strTempUpdateDownloadPath, strTempFilename)
            ' Only files of at least SplitLimit bytes are fetched in chunks. vSize is text
            ' converted to a number for the comparison, e.g. size "5000" with a limit of 2048
            ' downloads in three chunks.
            If chkUseSplitLimit = True Then
                ' Split可能である場合
                If arryFile(iLoopCount).vSize < chkSplitLimit Then
                    ' Split指定サイズより小さいので通常ダウンロード
                    arryFile(iLoopCount).vTmpDownloadOk = WebFileDownload(gAppTag, gAppFirstReleaseVersion, strTempFilename, strTempTargetFilename)
                Else
                    ' Split指定サイズより大きいのでSplitダウンロード
                    arryFile(iLoopCount).vTmpDownloadOk = WebFileDownloadSept(gAppTag, gAppFirstReleaseVersion, strTempFilename, strTempTargetFilename, arryFile(iLoopCount).vSize, chkSplitLimit)
                End If
            Else
                ' Split不可能である場合
                arryFile(iLoopCount).vTmpDownloadOk = WebFileDownload(gAppTag, gAppFirstReleaseVersion, strTempFilename, strTempTargetFilename)
            End If
            If arryFile(iLoopCount).vTmpDownloadOk = True Then
                ' ダウンロード成功の場合 / ネット処理用の一時ファイルをダウンロード用格納先にコピー
                chkAndCreateDirectory(System.IO.Path.GetDirectoryName(arryFile(iLoopCount).vTmpDownloadPath))
                ' File.Copy is called without overwrite. DownloadData was recreated empty, so it
                ' throws only when two entries map to the same relative path.
                System.IO.File.Copy(strTempTargetFilename, arryFile(iLoopCount).vTmpDownloadPath)
            End If
            If File.Exists(strTempTargetFilename) Then
                File.Delete(strTempTargetFilename)
            End If
            If arryFile(iLoopCount).vTmpDownloadOk = True Then
                AddLogText("保存しました:" & System.IO.Path.GetFileName(arryFile(iLoopCount).vTmpDownloadPath))
            Else
                AddLogText("ダウンロードに失敗しました:" & arryFile(iLoopCount).vFilename)
                ' One failed download makes the pass return False, which keeps the stored version.
                ' The other files still go through the later stages.
                returnFlg = False
            End If
        Next iLoopCount

        '------------------------------------------------------------------------------------------
        ' 【８．７ オリジナルファイルのバックアップ】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "バックアップ"
        frmUpdater.pgProcess.Value += 1
        frmUpdater.pgFile.Value = 0
        For iLoopCount = 0 To UBound(arryFile)
            System.Windows.Forms.Application.DoEvents()
            If gProcessCancel = True Then
                GoTo Cancel_Exit
            End If
            frmUpdater.pgFile.Value += 1
            frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFile(iLoopCount).vFilename
            frmUpdater.txtFilename.Update()
            ' A run-only destination has no local original, so nothing is backed up for it.
            If getDstType4DstNo(arrayDst, arryFile(iLoopCount).vDstNo) = "2" Then
                arryFile(iLoopCount).vTmpBackupOk = False
            Else
                If arryFile(iLoopCount).vLocalCheck = -1 Then
                    Continue For
                ElseIf arryFile(iLoopCount).vLocalCheck = 99 Then
                    Continue For
                ElseIf arryFile(iLoopCount).vLocalCheck = False Then
                    Continue For
                ElseIf arryFile(iLoopCount).vTmpDownloadOk = False Then
                    'ファイルダウンロード失敗の場合
                    Continue For
                Else
                    ' Only files reaching here with check 1 exist locally and are backed up; new
                    ' files (check 2) have nothing to keep. Backups get unique random names, and a
                    ' failed copy is logged without stopping the update.
                    If arryFile(iLoopCount).vLocalCheck <> 2 Then
                        ''オリジナルファイルのバックアップを実施
                        arryFile(iLoopCount).vTmpBackupPath = getNotExistsTmpFilename(strTempUpdateBackupPath)
                        Try
                            AddLogText("オリジナルファイルのバックアップ:" & arryFile(iLoopCount).vCopyFilePath & " => " & arryFile(iLoopCount).vTmpBackupPath)
                            File.Copy(arryFile(iLoopCount).vCopyFilePath, arryFile(iLoopCount).vTmpBackupPath, True)
                            arryFile(iLoopCount).vTmpBackupOk = True
                        Catch ex As Exception
                            AddLogText("オリジナルファイルのバックアップに失敗しました:" & arryFile(iLoopCount).vCopyFilePath & " => " & arryFile(iLoopCount).vTmpBackupPath)
                            arryFile(iLoopCount).vTmpBackupOk = False
                        End Try
                    End If
                End If
            End If
        Next iLoopCount

        '------------------------------------------------------------------------------------------
        ' 【８．８ オリジナル保存先保存】
        '------------------------------------------------------------------------------------------
        frmUpdater.btnCancel.Enabled = False
        ' Cancel is disabled from here on, and the remaining stages do not poll gProcessCancel, so
        ' once files start being replaced the pass runs to completion.
        frmUpdater.txtFunction.Text = "ファイル更新"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        frmUpdater.pgFile.Value = 0
        For iLoopCount = 0 To UBound(arryFile)
            System.Windows.Forms.Application.DoEvents()
            frmUpdater.pgFile.Value += 1
            frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFile(iLoopCount).vFilename
            frmUpdater.txtFilename.Update()
            ' For a run-only destination, the file is executed only if its DstLocalPath equals the
            ' file name, ignoring case, and its download succeeded. It runs from its DownloadData
            ' copy, and this loop waits until the program exits.
            If getDstType4DstNo(arrayDst, arryFile(iLoopCount).vDstNo) = "2" Then
                If UCase(getDstLocalPath4DstNo(arrayDst, arryFile(iLoopCount).vDstNo)) = UCase(arryFile(iLoopCount).vFilename) And arryFile(iLoopCount).vTmpDownloadOk = True Then
                    ' 同一ファイルである場合は実行するだけ・・・
                    AddLogText("プログラムの実行:" & arryFile(iLoopCount).vFilename)
                    frmUpdater.btnCancel.Enabled = False
                    arryFile(iLoopCount).vUpdateOk = StartExecProgramForWait(arryFile(iLoopCount).vTmpDownloadPath)
                    frmUpdater.btnCancel.Enabled = True
                End If
            Else
                If arryFile(iLoopCount).vLocalCheck = -1 Then
                    Continue For
                ElseIf arryFile(iLoopCount).vLocalCheck = 99 Then
                    Continue For
                ElseIf arryFile(iLoopCount).vLocalCheck = False Then
                    Continue For
                ElseIf arryFile(iLoopCount).vTmpDownloadOk = False Then
                    'ファイルダウンロード失敗の場合
                    Continue For
                Else
                    ''ローカル保存先にダウンロードしたファイルをコピー
                    Try
                        AddLogText("オリジナルファイルの更新:" & arryFile(iLoopCount).vTmpDownloadPath & " => " & arryFile(iLoopCount).vCopyFilePath)
                        chkAndCreateDirectory(System.IO.Path.GetDirectoryName(arryFile(iLoopCount).vCopyFilePath))
                        ' Missing folders are created first, then the destination is overwritten
                        ' with the downloaded copy. A failure is logged, leaves vUpdateOk False
                        ' and makes the pass return False.
                        File.Copy(arryFile(iLoopCount).vTmpDownloadPath, arryFile(iLoopCount).vCopyFilePath, True)
                        arryFile(iLoopCount).vUpdateOk = True
                    Catch ex As Exception
                        AddLogText("オリジナルファイルのバックアップに失敗しました(" & ex.Message & "):" & arryFile(iLoopCount).vTmpDownloadPath & " => " & arryFile(iLoopCount).vCopyFilePath)
                        arryFile(iLoopCount).vUpdateOk = False
                        returnFlg = False
                    End Try
                End If
            End If
        Next iLoopCount

        '------------------------------------------------------------------------------------------
        ' 【８．９ オリジナル保存先日付変更保存】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "タイムスタンプ設定"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        frmUpdater.pgFile.Value = 0
        ' Only files copied successfully in the previous stage get the server's creation and write
        ' times. The date test in the check stage then sees them as current on the next run.
        For iLoopCount = 0 To UBound(arryFile)
            System.Windows.Forms.Application.DoEvents()
            frmUpdater.pgFile.Value += 1
            frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFile(iLoopCount).vFilename
            frmUpdater.txtFilename.Update()

            If getDstType4DstNo(arrayDst, arryFile(iLoopCount).vDstNo) = "2" Then
                Continue For
            ElseIf arryFile(iLoopCount).vLocalCheck = -1 Then
                Continue For
            ElseIf arryFile(iLoopCount).vLocalCheck = 99 Then
                Continue For
            ElseIf arryFile(iLoopCount).vLocalCheck = False Then
                Continue For
            ElseIf arryFile(iLoopCount).vTmpDownloadOk = False Then
                'ファイルダウンロード失敗の場合
                Continue For
            ElseIf arryFile(iLoopCount).vUpdateOk = False Then
                Continue For
            Else
                Try
                    AddLogText("ファイルの作成日付:" & arryFile(iLoopCount).vCreationTime)
                    ' CDate reads the server text using the current culture. A value it cannot
                    ' convert is caught and logged, and setting the write time is still attempted.
                    System.IO.File.SetCreationTime(arryFile(iLoopCount).vCopyFilePath, CDate(arryFile(iLoopCount).vCreationTime))
                Catch ex As Exception
                    AddLogText("ファイル作成日時の変更に失敗しました(" & ex.Message & ")  ファイル:" & arryFile(iLoopCount).vCopyFilePath & "  タイムスタンプ:" & arryFile(iLoopCount).vCreationTime)
                End Try
                Try
                    AddLogText("ファイルの更新日付:" & arryFile(iLoopCount).vLastWriteTime)
                    System.IO.File.SetLastWriteTime(arryFile(iLoopCount).vCopyFilePath, CDate(arryFile(iLoopCount).vLastWriteTime))
                Catch ex As Exception
                    AddLogText("ファイル更新日時の変更に失敗しました(" & ex.Message & ")  ファイル:" & arryFile(iLoopCount).vCopyFilePath & "  タイムスタンプ:" & arryFile(iLoopCount).vLastWriteTime)
                End Try
            End If
        Next iLoopCount

        '------------------------------------------------------------------------------------------
        ' 【８．１１ 一時データ削除（アップデートデータフォルダ、アップデートバックアップフォルダの削除）】
        '------------------------------------------------------------------------------------------
        frmUpdater.pgFile.Value = 0
        frmUpdater.txtFilename.Text = ""
        frmUpdater.txtFilename.Update()
        frmUpdater.txtFunction.Text = "一時ファイル削除"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        ' DownloadData and BackupData are removed. DownloadTemp stays, but its temp file was
        ' already deleted after each download.
        If Directory.Exists(strTempUpdateDownloadPath) = True Then
            Directory.Delete(strTempUpdateDownloadPath, True)
        End If
        If Directory.Exists(strTempUpdateBackupPath) = True Then
            Directory.Delete(strTempUpdateBackupPath, True)
        End If

        '------------------------------------------------------------------------------------------
        ' 【８．１２ iniファイルにオリジナルアップデータバージョンの書き込み】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "設定更新"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        ' 設定ファイルからデータを取得する
        ''iniファイルを読み込む
        xDoc.Load(gIniFilePath)
        ' 失敗したファイルがあれば、次回もう一度更新するようにバージョンを残す
        If returnFlg = True Then
            ' The XML is reloaded from disk because Main released its copy. The new version and
            ' date are written only when no download or copy failed; the last-check time is
            ' stamped either way.
            xDoc.SelectSingleNode("//UpdateSetting/AppVersion").InnerText = newVersion
            xDoc.SelectSingleNode("//UpdateSetting/AppLastUpdate").InnerText = newLastUpdate
        End If
        xDoc.SelectSingleNode("//UpdateSetting/AppLastUpdateChk").InnerText = Format(Now(), "yyyy/MM/dd HH:mm:ss")
        xDoc.Save(gIniFilePath)
        AddLogText("アップデート終了")

        frmUpdater.txtFunction.Text = "設定更新"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value = 0
        frmUpdater.pgFile.Value = 0
        frmUpdater.pgByte.Value = 0

        frmUpdater.txtFilename.Text = ""
        frmUpdater.txtFilename.Update()
        frmUpdater.txtFunction.Text = "30秒後に自動終了します..."
        frmUpdater.txtFunction.Update()
        ' The countdown makes 301 passes of 100 ms, about 30 seconds, and ends early once
        ' gProcessCancel becomes True. CInt rounds halves to even, so both i = 15 and i = 25 show
        ' 28 seconds.
        frmUpdater.pgProcess.Maximum = 300
        frmUpdater.pgProcess.Value = 300
        frmUpdater.btnCancel.Enabled = True
        frmUpdater.btnCancel.Text = "終了する"
        For iLoopCount = 0 To 300
            ' 0.1秒sleep
            Thread.Sleep(100)
            frmUpdater.pgProcess.Value = iLoopCount
            frmUpdater.txtFunction.Text = (30 - CInt(iLoopCount / 10)).ToString() & "秒後に自動終了します..."
            frmUpdater.txtFunction.Update()
            System.Windows.Forms.Application.DoEvents()
            If gProcessCancel = True Then
                Exit For
            End If
        Next


Process_End:
        ' Reached after a finished update and after the early exits, but not after a cancel. A
        ' LinkOpen reply therefore opens its URL even when nothing was updated, and opening it
        ' forces the result to True.
        If chkUrlLink = True Then
            returnFlg = True
            AddLogText("最新バージョンでURLリンクがあるのでブラウザを起動します")
            OpenUrlLink(UrlLink)
        End If
Exit_End:
        AddLogText("------------------------------------------------------------", False)
        AddLogText("", False)
        AddLogText("", False)
        ' Assigning to the function name sets the return value. Exit Function keeps execution from
        ' falling into Cancel_Exit.
        startDownLoad = returnFlg

        '終了処理
        xDoc = Nothing
        System.GC.Collect()
        Exit Function

Cancel_Exit:
        ' Cancel_Exit logs and rejoins Exit_End, skipping both the XML write and the link. The
        ' function returns whatever returnFlg held when the cancel was seen.
        AddLogText("キャンセルボタンが押された為処理を中断しました")
        GoTo Exit_End

    End Function

    Private Function startDownLoad_Diff() As Boolean
        ' Version-by-version update. It walks the server's version history and, for every version
        ' newer than the local one, fetches that version's destination and file lists and runs the
        ' same stages as startDownLoad. Versions are handled in history order, and each is judged
        ' against the version at the start, since gAppVersion is not advanced in between. The
        ' settings file is updated once at the end.
        Dim xDoc As XmlDocument = New XmlDocument()
        Dim returnFlg As Boolean = True
        Dim VerInfo() As String
        Dim newVersion As String
        Dim newLastUpdate As String
        Dim chkVer As Integer
        Dim chkLastUpdate As Integer
        Dim chkUrlLink As Boolean
        Dim UrlLink As String

        Dim AppDstData As String
        Dim xmlReadNodes As System.Xml.XmlNodeList
        Dim xmlReadNode As System.Xml.XmlNode

        Dim chkUseSplitLimit As Boolean = False
        Dim chkSplitLimit As Integer = 0

        frmUpdater.btnCancel.Enabled = True

        frmUpdater.txtFilename.Text = ""
        frmUpdater.txtFunction.Update()

        frmUpdater.pgProcess.Minimum = 0
        frmUpdater.pgProcess.Maximum = 11
        frmUpdater.pgProcess.Value = 0
        frmUpdater.pgFile.Minimum = 0
        frmUpdater.pgFile.Maximum = 100
        frmUpdater.pgFile.Value = 0
        frmUpdater.pgByte.Minimum = 0
        frmUpdater.pgByte.Maximum = 100
        frmUpdater.pgByte.Value = 0

        '------------------------------------------------------------------------------------------
        ' 【８．１ アップデートリスト取得】
        '------------------------------------------------------------------------------------------
        frmUpdater.txtFunction.Text = "アップデートリスト取得"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value += 1
        AddLogText("------------------------------------------------------------", False)
        AddLogText("アップデートリスト取得")
        AppDstData = getUpdateProjectDataVer2(gAppTag, gAppVersion)
        System.Windows.Forms.Application.DoEvents()
        If AppDstData = "" Then
            AddLogText("アップデートリストの取得に失敗しました")
            returnFlg = False
            GoTo Process_End
        Else
            VerInfo = Split(AppDstData, ":::")
            newVersion = VerInfo(0)
            newLastUpdate = VerInfo(1)
            chkVer = chkVersion(newVersion, gAppVersion)
            chkLastUpdate = chkReleaseDate(newLastUpdate, gAppLastUpdate)
            chkUrlLink = False
            UrlLink = ""
            If VerInfo.Length > 2 Then
                If VerInfo(2) = "LinkOpen" Then
                    chkUrlLink = True
                    UrlLink = VerInfo(3)
                Else
                End If
            End If

            ' The up-to-date tests match startDownLoad: an older server version, or an equal one
            ' without a strictly later date, ends here with success.
            If chkVer < 0 Then
                '現在のバージョンより低いバージョンのアップデート設定の為、処理を中断する
                returnFlg = True
                AddLogText("最新バージョンなので更新する必要はありません")
                GoTo Process_End
            ElseIf chkVer = 0 Then
                '同一バージョンの場合は、アップデートリストの更新日を前回アップデート日と比較し、前回比アップデートがあれば処理を続ける
                '更新日時がない場合にも処理を続ける

                If chkLastUpdate <= 0 Then
                    '現在のバージョンより低い日時のアップデート設定の為、処理を中断する
                    ' 更新が同一日時の為、処理を中断する
                    returnFlg = True
                    AddLogText("最新バージョンなので更新する必要はありません")
                    GoTo Process_End
                End If
            End If
        End If

        If gProcessCancel = True Then
            GoTo Cancel_Exit
        End If

        ' 自身のバージョンに一致するものを取得する
        Dim HistVer As String = getUpdateProjectDataVerHistory(gAppTag)
        ' The history reply is a :::-separated list of version strings, processed in the order it
        ' arrives.
        Dim VerTbl As String() = Split(HistVer, ":::")
        For verIdx As Integer = 0 To UBound(VerTbl)
            frmUpdater.pgProcess.Value = 0
            System.Windows.Forms.Application.DoEvents()

            Dim TgtVersion As String = VerTbl(verIdx)
            Dim TgtChkVer As Integer = chkVersion(TgtVersion, gAppVersion)
            ' Versions at or below the local one are skipped, e.g. local 1.2 with a history of
            ' 1.1, 1.2, 1.3 and 1.4 processes 1.3 and then 1.4.
            If TgtChkVer <= 0 Then
                Continue For
            End If

            frmUpdater.pgProcess.Maximum = 11
            ' The bar restarts at 1 for each version, and the ten increments in this loop body
            ' bring it to 11.
            frmUpdater.pgProcess.Value = 1
            frmUpdater.pgFile.Value = 0
            frmUpdater.pgByte.Value = 0

            '------------------------------------------------------------------------------------------
            ' 【８．２ 保存先情報取得】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "保存先リスト取得"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            Dim AppDstDataDiff As String = chgHtmlEnc(getUpdateXmlData2(gAppTag, TgtVersion))
            ' An empty or ERROR: reply skips this version and marks the run failed. The stored
            ' version is then not advanced, so the next run starts from the same point.
            If AppDstDataDiff = "" Or Mid(AppDstDataDiff, 1, Len("ERROR:")) = "ERROR:" Then
                AddLogText("指定保存先情報が無いのでスキップします")
                returnFlg = False
                Continue For
            End If
            System.Windows.Forms.Application.DoEvents()
            ' The destination and file arrays are declared inside the loop, so each version starts
            ' with fresh lists.
            Dim arrayDstListDiff() As typDst = Nothing
            xDoc.LoadXml(AppDstDataDiff)
            xmlReadNodes = xDoc.SelectNodes("//InstallPathReg/Data")
            If (xmlReadNodes Is Nothing) Then
                '更新情報が不正である為、この版をスキップする
                returnFlg = False
                AddLogText("指定保存先情報が無いのでスキップします")
                Continue For
            Else
                ReDim arrayDstListDiff(0)
                arrayDstListDiff(0).DstNo = ""
                For Each xmlReadNode In xmlReadNodes
                    System.Windows.Forms.Application.DoEvents()
                    If gProcessCancel = True Then
                        GoTo Cancel_Exit
                    End If

                    If arrayDstListDiff(0).DstNo = "" Then
                    Else
                        ReDim Preserve arrayDstListDiff(UBound(arrayDstListDiff) + 1)
                    End If
                    arrayDstListDiff(UBound(arrayDstListDiff)).DstNo = xmlReadNode.Attributes("No").InnerText
                    arrayDstListDiff(UBound(arrayDstListDiff)).DstPath = xmlReadNode.Attributes("Path").InnerText
                    arrayDstListDiff(UBound(arrayDstListDiff)).DstType = xmlReadNode.Attributes("PathType").InnerText
                    If arrayDstListDiff(UBound(arrayDstListDiff)).DstType = "0" Then
                        arrayDstListDiff(UBound(arrayDstListDiff)).DstLocalPath = getRegistoryStr(arrayDstListDiff(UBound(arrayDstListDiff)).DstPath)
                    ElseIf arrayDstListDiff(UBound(arrayDstListDiff)).DstType = "1" Then
                        arrayDstListDiff(UBound(arrayDstListDiff)).DstLocalPath = arrayDstListDiff(UBound(arrayDstListDiff)).DstPath
                        With arrayDstListDiff(UBound(arrayDstListDiff))
                            .DstLocalPath = Replace(.DstLocalPath, "[SystemFolder]", System.Environment.GetFolderPath(Environment.SpecialFolder.System))
                            .DstLocalPath = Replace(.DstLocalPath, "[WindowsFolder]", System.Environment.GetFolderPath(Environment.SpecialFolder.Windows))
                            .DstLocalPath = Replace(.DstLocalPath, "[ProgramFilesFolder]", System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
                            .DstLocalPath = Replace(.DstLocalPath, "[ApplicationData]", System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
                            .DstLocalPath = Replace(.DstLocalPath, "[LocalApplicationData]", System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
                            .DstLocalPath = Replace(.DstLocalPath, "[Desktop]", System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
                            .DstLocalPath = Replace(.DstLocalPath, "[MyDocuments]", System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
                        End With
                    ElseIf arrayDstListDiff(UBound(arrayDstListDiff)).DstType = "2" Then
                        arrayDstListDiff(UBound(arrayDstListDiff)).DstLocalPath = arrayDstListDiff(UBound(arrayDstListDiff)).DstPath
                    End If
                Next

                ' Splitができるかどうか・・・ 
                xmlReadNode = xDoc.SelectSingleNode("//FileListHedder/UseSplitLimit")
                If xmlReadNode Is Nothing Then
                Else
                    ' chkUseSplitLimit and chkSplitLimit live outside the loop. A version whose
                    ' reply lacks these elements keeps the previous version's values, apart from
                    ' the reset when the limit is below 1024.
                    chkUseSplitLimit = xmlReadNode.InnerText
                End If
                xmlReadNode = xDoc.SelectSingleNode("//FileListHedder/SplitLimit")
                If xmlReadNode Is Nothing Then
                Else
                    chkSplitLimit = xmlReadNode.InnerText
                End If
                If chkSplitLimit < 1024 Then
                    chkUseSplitLimit = False
                End If

            End If

            '------------------------------------------------------------------------------------------
            ' 【８．３ 更新ファイルリスト取得】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "更新ファイルリスト取得"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            Dim arryFileListDiff() As typFile = Nothing
            xmlReadNodes = xDoc.SelectNodes("//FileListBody/Data")
            If (xmlReadNodes Is Nothing) Then
                '更新情報が不正である為、この版をスキップする
                returnFlg = False
                AddLogText("指定保存先情報が無いのでスキップします")
                Continue For
            Else
                ReDim arryFileListDiff(0)
                arryFileListDiff(0).vFilename = ""
                frmUpdater.pgFile.Maximum = xmlReadNodes.Count
                frmUpdater.pgFile.Value = 0
                For Each xmlReadNode In xmlReadNodes
                    System.Windows.Forms.Application.DoEvents()
                    If gProcessCancel = True Then
                        GoTo Cancel_Exit
                    End If
                    frmUpdater.pgFile.Value += 1
                    If arryFileListDiff(0).vFilename = "" Then
                    Else
                        ReDim Preserve arryFileListDiff(UBound(arryFileListDiff) + 1)
                    End If

                    arryFileListDiff(UBound(arryFileListDiff)).vFilename = xmlReadNode.Attributes("Filename").InnerText
                    frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFileListDiff(UBound(arryFileListDiff)).vFilename
                    frmUpdater.txtFilename.Update()
                    arryFileListDiff(UBound(arryFileListDiff)).vPath = xmlReadNode.Attributes("Path").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vCreationTime = xmlReadNode.Attributes("CreationTime").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vLastWriteTime = xmlReadNode.Attributes("LastWriteTime").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vOverwrite = xmlReadNode.Attributes("Overwrite").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vRegist = xmlReadNode.Attributes("Regist").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vSize = xmlReadNode.Attributes("Size").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vVersion = xmlReadNode.Attributes("Version").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vDstNo = xmlReadNode.Attributes("DstNo").InnerText
                    arryFileListDiff(UBound(arryFileListDiff)).vLocalCheck = -1
                    arryFileListDiff(UBound(arryFileListDiff)).vCopyFilePath = ""
                    arryFileListDiff(UBound(arryFileListDiff)).vTmpBackupOk = False
                    arryFileListDiff(UBound(arryFileListDiff)).vTmpBackupPath = ""
                    arryFileListDiff(UBound(arryFileListDiff)).vTmpDownloadOk = False
                    arryFileListDiff(UBound(arryFileListDiff)).vTmpDownloadPath = ""
                    arryFileListDiff(UBound(arryFileListDiff)).vUpdateOk = False
                    ' vHistVersion ties each file to the version being processed. The download
                    ' stage passes it as the version argument for that file.
                    arryFileListDiff(UBound(arryFileListDiff)).vHistVersion = TgtVersion
                Next
            End If

            '------------------------------------------------------------------------------------------
            ' 【８．４ 一時ファイル作成（アップデートデータフォルダ、アップデートバックアップフォルダ、アップデート一時格納フォルダ作成）】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "一時フォルダ取得"
            frmUpdater.pgProcess.Value += 1
            ' The working folders are wiped and recreated for every version, so nothing downloaded
            ' for one version carries over to the next.
            Dim strUserProfilePath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim strTempUpdateDataPath As String = Path.Combine(strUserProfilePath, "AppUdData")
            Dim strTempUpdateDownloadPath As String
            Dim strTempUpdateBackupPath As String
            Dim strTempUpdateTempPath As String
            If Directory.Exists(strTempUpdateDataPath) = False Then
                Directory.CreateDirectory(strTempUpdateDataPath)
            End If
            strTempUpdateDownloadPath = Path.Combine(strTempUpdateDataPath, "DownloadData")
            If Directory.Exists(strTempUpdateDownloadPath) = True Then
                Directory.Delete(strTempUpdateDownloadPath, True)
            End If
            Directory.CreateDirectory(strTempUpdateDownloadPath)
            strTempUpdateBackupPath = Path.Combine(strTempUpdateDataPath, "BackupData")
            If Directory.Exists(strTempUpdateBackupPath) = True Then
                Directory.Delete(strTempUpdateBackupPath, True)
            End If
            Directory.CreateDirectory(strTempUpdateBackupPath)
            strTempUpdateTempPath = Path.Combine(strTempUpdateDataPath, "DownloadTemp")
            If Directory.Exists(strTempUpdateTempPath) = True Then
                Directory.Delete(strTempUpdateTempPath, True)
            End If
            Directory.CreateDirectory(strTempUpdateTempPath)

            '------------------------------------------------------------------------------------------
            ' 【８．５ 更新ファイルチェック】
            '------------------------------------------------------------------------------------------
            If gProcessCancel = True Then
                GoTo Cancel_Exit
            End If
            frmUpdater.txtFunction.Text = "更新ファイルチェック"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            Dim localLastWriteTime As String = ""
            frmUpdater.pgFile.Value = 0
            For iLoopCount = 0 To UBound(arryFileListDiff)
                System.Windows.Forms.Application.DoEvents()
                If gProcessCancel = True Then
                    GoTo Cancel_Exit
                End If

                frmUpdater.pgFile.Value += 1
                frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFileListDiff(iLoopCount).vFilename
                frmUpdater.txtFilename.Update()
                ' Same per-file decision as startDownLoad, looked up against this version's
                ' destinations.
                If getDstType4DstNo(arrayDstListDiff, arryFileListDiff(iLoopCount).vDstNo) = "2" Then
                    arryFileListDiff(iLoopCount).vLocalCheck = 2
                Else
                    'ローカル保存先確認
                    arryFileListDiff(iLoopCount).vCopyFilePath = getFileRootPath(arryFileListDiff(iLoopCount).vDstNo, arrayDstListDiff)
                    If arryFileListDiff(iLoopCount).vCopyFilePath = "" Then
                        'ローカル保存先が無い
                        arryFileListDiff(iLoopCount).vLocalCheck = 99
                    Else
                        arryFileListDiff(iLoopCount).vCopyFilePath = Path.Combine(arryFileListDiff(iLoopCount).vCopyFilePath, arryFileListDiff(iLoopCount).vPath)
                        arryFileListDiff(iLoopCount).vCopyFilePath = Path.Combine(arryFileListDiff(iLoopCount).vCopyFilePath, arryFileListDiff(iLoopCount).vFilename)
                        AddLogText("更新ファイルチェック:" & arryFileListDiff(iLoopCount).vFilename)

                        'ローカル保存先がある
                        If System.IO.File.Exists(arryFileListDiff(iLoopCount).vCopyFilePath) = False Then
                            arryFileListDiff(iLoopCount).vLocalCheck = 2
                        Else
                            ' ファイルが存在する
                            If arryFileListDiff(iLoopCount).vOverwrite = 0 Then
                                ' 無条件上書き
                                arryFileListDiff(iLoopCount).vLocalCheck = 1
                            ElseIf arryFileListDiff(iLoopCount).vOverwrite = 1 Then
                                ' 無条件で上書きしない
                                arryFileListDiff(iLoopCount).vLocalCheck = 0
                            Else
                                ' ファイルと比較し新しいものであれば上書きする
                                Dim fi As New System.IO.FileInfo(arryFileListDiff(iLoopCount).vCopyFilePath)
                                localLastWriteTime = Format(fi.LastWriteTime, "yyyy/MM/dd HH:mm:ss")
                                ' As in startDownLoad, a later server creation time alone leaves
                                ' vLocalCheck at -1, so the later stages skip the file.
                                If chkReleaseDate(arryFileListDiff(iLoopCount).vLastWriteTime, localLastWriteTime) > 0 Then
                                    arryFileListDiff(iLoopCount).vLocalCheck = 1
                                ElseIf chkReleaseDate(arryFileListDiff(iLoopCount).vCreationTime, localLastWriteTime) > 0 Then
                                    ' タイムスタンプの更新処理があるので作成日時もチェックする必要があるため以下の条件式は改訂
                                Else
                                    arryFileListDiff(iLoopCount).vLocalCheck = 0
                                End If
                            End If
                        End If
                    End If
                End If
            Next iLoopCount

            '------------------------------------------------------------------------------------------
            ' 【８．６ ファイルダウンロード】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "ファイルダウンロード"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            frmUpdater.pgFile.Value = 0
            Dim strTempFilename As String
            Dim strTempTargetFilename As String
            strTempTargetFilename = Path.Combine(strTempUpdateTempPath, "DownloadData.tmp")
            If File.Exists(strTempTargetFilename) Then
                File.Delete(strTempTargetFilename)
            End If
            For iLoopCount = 0 To UBound(arryFileListDiff)
                System.Windows.Forms.Application.DoEvents()
                If gProcessCancel = True Then
                    GoTo Cancel_Exit
                End If
                frmUpdater.pgFile.Value += 1
                frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFileListDiff(iLoopCount).vFilename
                frmUpdater.txtFilename.Update()
                If arryFileListDiff(iLoopCount).vLocalCheck = -1 Then
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vLocalCheck = 99 Then
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vLocalCheck = False Then
                    Continue For
                End If
                AddLogText("ダウンロード:" & arryFileListDiff(iLoopCount).vFilename)
                strTempFilename = Path.Combine(arryFileListDiff(iLoopCount).vDstNo, arryFileListDiff(iLoopCount).vPath)
                strTempFilename = Path.Combine(strTempFilename, arryFileListDiff(iLoopCount).vFilename)
                arryFileListDiff(iLoopCount).vTmpDownloadPath = Path.Combine(strTempUpdateDownloadPath, strTempFilename)
                ' Non-chunked requests use WebFileDownloadDiffMode, which adds vAppVersion to the
                ' request; chunked ones go through WebFileDownloadSept.
                If chkUseSplitLimit = True Then
                    ' Split可能である場合
                    If arryFileListDiff(iLoopCount).vSize < chkSplitLimit Then
                        ' Split指定サイズより小さいので通常ダウンロード
                        arryFileListDiff(iLoopCount).vTmpDownloadOk = WebFileDownloadDiffMode(gAppTag, arryFileListDiff(iLoopCount).vHistVersion, strTempFilename, strTempTargetFilename)
                    Else
                        ' Split指定サイズより大きいのでSplitダウンロード
                        arryFileListDiff(iLoopCount).vTmpDownloadOk = WebFileDownloadSept(gAppTag, arryFileListDiff(iLoopCount).vHistVersion, strTempFilename, strTempTargetFilename, arryFileListDiff(iLoopCount).vSize, chkSplitLimit)
                    End If
                Else
                    ' Split不可能である場合
                    arryFileListDiff(iLoopCount).vTmpDownloadOk = WebFileDownloadDiffMode(gAppTag, arryFileListDiff(iLoopCount).vHistVersion, strTempFilename, strTempTargetFilename)
                End If
                ' The shared temp file is copied to its mirrored path and then deleted, so the
                ' next file in this version starts without it.
                If arryFileListDiff(iLoopCount).vTmpDownloadOk = True Then
                    ' ダウンロード成功の場合 / ネット処理用の一時ファイルをダウンロード用格納先にコピー
                    chkAndCreateDirectory(System.IO.Path.GetDirectoryName(arryFileListDiff(iLoopCount).vTmpDownloadPath))
                    System.IO.File.Copy(strTempTargetFilename, arryFileListDiff(iLoopCount).vTmpDownloadPath)
                End If
                If File.Exists(strTempTargetFilename) Then
                    File.Delete(strTempTargetFilename)
                End If
                If arryFileListDiff(iLoopCount).vTmpDownloadOk = True Then
                    AddLogText("保存しました:" & System.IO.Path.GetFileName(arryFileListDiff(iLoopCount).vTmpDownloadPath))
                Else
                    AddLogText("ダウンロードに失敗しました:" & arryFileListDiff(iLoopCount).vFilename)
                    returnFlg = False
                End If
            Next iLoopCount

            '------------------------------------------------------------------------------------------
            ' 【８．７ オリジナルファイルのバックアップ】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "バックアップ"
            frmUpdater.pgProcess.Value += 1
            frmUpdater.pgFile.Value = 0
            For iLoopCount = 0 To UBound(arryFileListDiff)
                System.Windows.Forms.Application.DoEvents()
                If gProcessCancel = True Then
                    GoTo Cancel_Exit
                End If
                frmUpdater.pgFile.Value += 1
                frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFileListDiff(iLoopCount).vFilename
                frmUpdater.txtFilename.Update()
                If getDstType4DstNo(arrayDstListDiff, arryFileListDiff(iLoopCount).vDstNo) = "2" Then
                    arryFileListDiff(iLoopCount).vTmpBackupOk = False
                Else
                    If arryFileListDiff(iLoopCount).vLocalCheck = -1 Then
                        Continue For
                    ElseIf arryFileListDiff(iLoopCount).vLocalCheck = 99 Then
                        Continue For
                    ElseIf arryFileListDiff(iLoopCount).vLocalCheck = False Then
                        Continue For
                    ElseIf arryFileListDiff(iLoopCount).vTmpDownloadOk = False Then
                        'ファイルダウンロード失敗の場合
                        Continue For
                    Else
                        ' Only existing local files are backed up before being replaced for this
                        ' version.
                        If arryFileListDiff(iLoopCount).vLocalCheck <> 2 Then
                            ''オリジナルファイルのバックアップを実施
                            arryFileListDiff(iLoopCount).vTmpBackupPath = getNotExistsTmpFilename(strTempUpdateBackupPath)
                            Try
                                AddLogText("オリジナルファイルのバックアップ:" & arryFileListDiff(iLoopCount).vCopyFilePath & " => " & arryFileListDiff(iLoopCount).vTmpBackupPath)
                                File.Copy(arryFileListDiff(iLoopCount).vCopyFilePath, arryFileListDiff(iLoopCount).vTmpBackupPath, True)
                                arryFileListDiff(iLoopCount).vTmpBackupOk = True
                            Catch ex As Exception
                                AddLogText("オリジナルファイルのバックアップに失敗しました:" & arryFileListDiff(iLoopCount).vCopyFilePath & " => " & arryFileListDiff(iLoopCount).vTmpBackupPath)
                                arryFileListDiff(iLoopCount).vTmpBackupOk = False
                            End Try
                        End If
                    End If
                End If
            Next iLoopCount

            '------------------------------------------------------------------------------------------
            ' 【８．８ オリジナル保存先保存】
            '------------------------------------------------------------------------------------------
            frmUpdater.btnCancel.Enabled = False
            ' Cancel stays disabled while files are replaced, exactly as in startDownLoad.
            frmUpdater.txtFunction.Text = "ファイル更新"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            frmUpdater.pgFile.Value = 0
            For iLoopCount = 0 To UBound(arryFileListDiff)
                System.Windows.Forms.Application.DoEvents()
                frmUpdater.pgFile.Value += 1
                frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFileListDiff(iLoopCount).vFilename
                frmUpdater.txtFilename.Update()
                If getDstType4DstNo(arrayDstListDiff, arryFileListDiff(iLoopCount).vDstNo) = "2" Then
                    ' A run-only file from this version is executed and waited for, under the same
                    ' name-match and download-success conditions as in startDownLoad.
                    If UCase(getDstLocalPath4DstNo(arrayDstListDiff, arryFileListDiff(iLoopCount).vDstNo)) = UCase(arryFileListDiff(iLoopCount).vFilename) And arryFileListDiff(iLoopCount).vTmpDownloadOk = True Then
                        ' 同一ファイルである場合は実行するだけ・・・
                        AddLogText("プログラムの実行:" & arryFileListDiff(iLoopCount).vFilename)
                        frmUpdater.btnCancel.Enabled = False
                        arryFileListDiff(iLoopCount).vUpdateOk = StartExecProgramForWait(arryFileListDiff(iLoopCount).vTmpDownloadPath)
                        frmUpdater.btnCancel.Enabled = True
                    End If
                Else
                    If arryFileListDiff(iLoopCount).vLocalCheck = -1 Then
                        Continue For
                    ElseIf arryFileListDiff(iLoopCount).vLocalCheck = 99 Then
                        Continue For
                    ElseIf arryFileListDiff(iLoopCount).vLocalCheck = False Then
                        Continue For
                    ElseIf arryFileListDiff(iLoopCount).vTmpDownloadOk = False Then
                        'ファイルダウンロード失敗の場合
                        Continue For
                    Else
                        ''ローカル保存先にダウンロードしたファイルをコピー
                        Try
                            AddLogText("オリジナルファイルの更新:" & arryFileListDiff(iLoopCount).vTmpDownloadPath & " => " & arryFileListDiff(iLoopCount).vCopyFilePath)
                            chkAndCreateDirectory(System.IO.Path.GetDirectoryName(arryFileListDiff(iLoopCount).vCopyFilePath))
                            ' A failed copy marks the whole run failed, so the final version write
                            ' is withheld even if later versions succeed.
                            File.Copy(arryFileListDiff(iLoopCount).vTmpDownloadPath, arryFileListDiff(iLoopCount).vCopyFilePath, True)
                            arryFileListDiff(iLoopCount).vUpdateOk = True
                        Catch ex As Exception
                            AddLogText("オリジナルファイルのバックアップに失敗しました(" & ex.Message & "):" & arryFileListDiff(iLoopCount).vTmpDownloadPath & " => " & arryFileListDiff(iLoopCount).vCopyFilePath)
                            arryFileListDiff(iLoopCount).vUpdateOk = False
                            returnFlg = False
                        End Try
                    End If
                End If
            Next iLoopCount

            '------------------------------------------------------------------------------------------
            ' 【８．９ オリジナル保存先日付変更保存】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "タイムスタンプ設定"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            frmUpdater.pgFile.Value = 0
            ' Timestamps are applied only to files this version copied successfully.
            For iLoopCount = 0 To UBound(arryFileListDiff)
                System.Windows.Forms.Application.DoEvents()
                frmUpdater.pgFile.Value += 1
                frmUpdater.txtFilename.Text = "[" & frmUpdater.pgFile.Value & "/" & frmUpdater.pgFile.Maximum & "]" & arryFileListDiff(iLoopCount).vFilename
                frmUpdater.txtFilename.Update()

                If getDstType4DstNo(arrayDstListDiff, arryFileListDiff(iLoopCount).vDstNo) = "2" Then
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vLocalCheck = -1 Then
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vLocalCheck = 99 Then
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vLocalCheck = False Then
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vTmpDownloadOk = False Then
                    'ファイルダウンロード失敗の場合
                    Continue For
                ElseIf arryFileListDiff(iLoopCount).vUpdateOk = False Then
                    Continue For
                Else
                    Try
                        AddLogText("ファイルの作成日付:" & arryFileListDiff(iLoopCount).vCreationTime)
                        System.IO.File.SetCreationTime(arryFileListDiff(iLoopCount).vCopyFilePath, CDate(arryFileListDiff(iLoopCount).vCreationTime))
                    Catch ex As Exception
                        AddLogText("ファイル作成日時の変更に失敗しました(" & ex.Message & ")  ファイル:" & arryFileListDiff(iLoopCount).vCopyFilePath & "  タイムスタンプ:" & arryFileListDiff(iLoopCount).vCreationTime)
                    End Try
                    Try
                        AddLogText("ファイルの更新日付:" & arryFileListDiff(iLoopCount).vLastWriteTime)
                        System.IO.File.SetLastWriteTime(arryFileListDiff(iLoopCount).vCopyFilePath, CDate(arryFileListDiff(iLoopCount).vLastWriteTime))
                    Catch ex As Exception
                        AddLogText("ファイル更新日時の変更に失敗しました(" & ex.Message & ")  ファイル:" & arryFileListDiff(iLoopCount).vCopyFilePath & "  タイムスタンプ:" & arryFileListDiff(iLoopCount).vLastWriteTime)
                    End Try
                End If
            Next iLoopCount

            '------------------------------------------------------------------------------------------
            ' 【８．１１ 一時データ削除（アップデートデータフォルダ、アップデートバックアップフォルダの削除）】
            '------------------------------------------------------------------------------------------
            frmUpdater.pgFile.Value = 0
            frmUpdater.txtFilename.Text = ""
            frmUpdater.txtFilename.Update()
            frmUpdater.txtFunction.Text = "一時ファイル削除"
            frmUpdater.txtFunction.Update()
            frmUpdater.pgProcess.Value += 1
            ' Removing these folders per version keeps the next version's downloads and backups
            ' apart from this one's.
            If Directory.Exists(strTempUpdateDownloadPath) = True Then
                Directory.Delete(strTempUpdateDownloadPath, True)
            End If
            If Directory.Exists(strTempUpdateBackupPath) = True Then
                Directory.Delete(strTempUpdateBackupPath, True)
            End If

            '------------------------------------------------------------------------------------------
            ' 【８．１２ iniファイルにオリジナルアップデータバージョンの書き込み】
            '------------------------------------------------------------------------------------------
            frmUpdater.txtFunction.Text = "設定更新"
            frmUpdater.txtFunction.Update()
            ' Nothing is written to the settings file per version. The version and date recorded
            ' after the loop are the newest ones from getUpdateProjectDataVer2, not the last
            ' history entry processed.
            frmUpdater.pgProcess.Value += 1
        Next verIdx

        ' 設定ファイルからデータを取得する
        ''iniファイルを読み込む
        xDoc.Load(gIniFilePath)
        ' 失敗したファイルや飛ばした版があれば、次回もう一度更新するようにバージョンを残す
        If returnFlg = True Then
            ' Written only when no version was skipped and no download or copy failed.
            xDoc.SelectSingleNode("//UpdateSetting/AppVersion").InnerText = newVersion
            xDoc.SelectSingleNode("//UpdateSetting/AppLastUpdate").InnerText = newLastUpdate
        End If
        xDoc.SelectSingleNode("//UpdateSetting/AppLastUpdateChk").InnerText = Format(Now(), "yyyy/MM/dd HH:mm:ss")
        xDoc.Save(gIniFilePath)
        AddLogText("アップデート終了")

        frmUpdater.txtFunction.Text = "設定更新"
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Value = 0
        frmUpdater.pgFile.Value = 0
        frmUpdater.pgByte.Value = 0

        frmUpdater.txtFilename.Text = ""
        frmUpdater.txtFilename.Update()
        frmUpdater.txtFunction.Text = "30秒後に自動終了します..."
        frmUpdater.txtFunction.Update()
        frmUpdater.pgProcess.Maximum = 300
        frmUpdater.pgProcess.Value = 300
        frmUpdater.btnCancel.Enabled = True
        frmUpdater.btnCancel.Text = "終了する"
        ' Same 30-second countdown as startDownLoad, ending early when gProcessCancel becomes
        ' True.
        For iLoopCount = 0 To 300
            ' 0.1秒sleep
            Thread.Sleep(100)
            frmUpdater.pgProcess.Value = iLoopCount
            frmUpdater.txtFunction.Text = (30 - CInt(iLoopCount / 10)).ToString() & "秒後に自動終了します..."
            frmUpdater.txtFunction.Update()
            System.Windows.Forms.Application.DoEvents()
            If gProcessCancel = True Then
                Exit For
            End If
        Next


' The link handling and the cancel path behave as in startDownLoad.
Process_End:
        If chkUrlLink = True Then
            returnFlg = True
            AddLogText("最新バージョンでURLリンクがあるのでブラウザを起動します")
            OpenUrlLink(UrlLink)
        End If
Exit_End:
        AddLogText("------------------------------------------------------------", False)
        AddLogText("", False)
        AddLogText("", False)
        startDownLoad_Diff = returnFlg

        '終了処理
        xDoc = Nothing
        System.GC.Collect()
        Exit Function

Cancel_Exit:
        AddLogText("キャンセルボタンが押された為処理を中断しました")
        GoTo Exit_End

    End Function

    ' Mono's shell execute does not reach xdg-open; there the url is handed to it directly
    Private Sub OpenUrlLink(ByVal UrlLink As String)
        ' Only a Win32Exception triggers the fallback. Any other exception, or a failure of the
        ' fallback itself, goes to the caller.
        Try
            Process.Start(UrlLink)
        Catch ex As System.ComponentModel.Win32Exception
            Process.Start("xdg-open", UrlLink)
        End Try
    End Sub

    ''' <summary>
    ''' Draws random names until one does not exist in vChkPath. The name is only checked, not
    ''' reserved; the caller's copy creates the file.
    ''' </summary>
    Private Function getNotExistsTmpFilename(ByVal vChkPath As String) As String
        Dim rstString As String
        Do
            rstString = Path.Combine(vChkPath, Path.GetRandomFileName())
        Loop While File.Exists(rstString)
        Return rstString
    End Function

    ''' <summary>
    ''' Starts vPath, then redraws a spinning character every 100 ms until chkShellProcessExited
    ''' turns True. There is no timeout, so a program that never exits keeps the updater waiting.
    ''' </summary>
    Private Function StartExecProgramForWait(ByVal vPath As String) As Boolean
        Call StartProcForWait(vPath)
        Dim rtnFlg As Boolean
        frmUpdater.pgByte.Style = ProgressBarStyle.Marquee
        frmUpdater.txtFunction.Text = "プログラム実行中..."
        frmUpdater.txtFunction.Update()
        ' Eight frames; the cursor wraps to 0 after the last index.
        Dim arrayMsg() As String = {"＼", "｜", "／", "―", "＼", "｜", "／", "―"}
        Dim arrayMsgCursor As Integer = 0
        Do While True
            If chkShellProcessExited = True Then
                Exit Do
            End If
            frmUpdater.txtFunction.Text = "プログラム実行中..." & arrayMsg(arrayMsgCursor)
            arrayMsgCursor = arrayMsgCursor + 1
            If arrayMsgCursor > UBound(arrayMsg) Then
                arrayMsgCursor = 0
            End If
            frmUpdater.txtFunction.Update()
            Thread.Sleep(100)
            ' DoEvents is what lets the exit be noticed. SynchronizingObject makes Exited run on
            ' the form's thread, and that thread runs the handler only while messages are pumped
            ' here.
            Windows.Forms.Application.DoEvents()
        Loop
        frmUpdater.pgByte.Style = ProgressBarStyle.Continuous
        frmUpdater.txtFunction.Text = "ファイル更新"
        frmUpdater.txtFunction.Update()

        StartExecProgramForWait = rtnFlg
    End Function

    ''' <summary>
    ''' Clears the exit flag before starting, so a True left by an earlier program cannot end the
    ''' next wait early. Start throws if the file cannot be run; otherwise True is returned.
    ''' </summary>
    Private Function StartProcForWait(ByVal vPath As String) As Boolean
        chkShellProcessExited = False
        Dim p As New System.Diagnostics.Process

        'SynchronizingObjectに、コントロールを指定
        p.StartInfo.FileName = vPath
        p.SynchronizingObject = frmUpdater
        'イベントハンドラの追加
        AddHandler p.Exited, AddressOf p_Exited
        'Exitedイベントを発生可能にする
        p.EnableRaisingEvents = True

        p.Start()

        StartProcForWait = True
    End Function

    ''' <summary>
    ''' Runs on the form's thread and only sets the flag polled by StartExecProgramForWait.
    ''' </summary>
    Private Sub p_Exited(ByVal sender As Object, ByVal e As EventArgs)
        chkShellProcessExited = True
    End Sub

    ''' <summary>
    ''' One install destination. DstNo is the key files refer to, and DstType selects how DstPath
    ''' becomes DstLocalPath.
    ''' </summary>
    Public Structure typDst
        Dim DstNo As String
        Dim DstPath As String
        Dim DstType As String
        Dim DstLocalPath As String
    End Structure

    ''' <summary>
    ''' Finds the first entry whose DstNo equals vDstNo as text and returns its type, or "" when
    ''' none matches. Matching is textual here, so "01" and "1" differ, whereas getFileRootPath
    ''' compares them as numbers.
    ''' </summary>
    Private Function getDstType4DstNo(ByVal DstList() As typDst, ByVal vDstNo As String) As String
        Dim rstString As String = ""
        Dim tempBound As Integer = UBound(DstList)
        Dim cnt As Integer
        For cnt = 0 To tempBound
            If DstList(cnt).DstNo = vDstNo Then
                rstString = DstList(cnt).DstType
                Exit For
            End If
        Next

        getDstType4DstNo = rstString
    End Function

    ''' <summary>
    ''' Same textual search, returning DstLocalPath. For type "2" this is DstPath itself, which the
    ''' copy stage compares with the file name.
    ''' </summary>
    Private Function getDstLocalPath4DstNo(ByVal DstList() As typDst, ByVal vDstNo As String) As String
        Dim rstString As String = ""
        Dim tempBound As Integer = UBound(DstList)
        Dim cnt As Integer
        For cnt = 0 To tempBound
            If DstList(cnt).DstNo = vDstNo Then
                rstString = DstList(cnt).DstLocalPath
                Exit For
            End If
        Next

        getDstLocalPath4DstNo = rstString
    End Function

    ''' <summary>
    ''' Walks up to the nearest existing ancestor, then creates each level on the way back down,
    ''' e.g. for C:\A\B\C with only C:\A present it creates B and then C.
    ''' </summary>
    Private Sub chkAndCreateDirectory(ByVal vPath As String)
        If Directory.Exists(vPath) = True Then
            Exit Sub
        Else
            If Directory.Exists(Path.GetDirectoryName(vPath)) = True Then
            Else
                chkAndCreateDirectory(Path.GetDirectoryName(vPath))
            End If
            Directory.CreateDirectory(vPath)
        End If
    End Sub


    ''' <summary>
    ''' Matches by number: CInt converts each DstNo, so a non-numeric DstNo in the list throws
    ''' InvalidCastException before any later entry is tried. It returns "" when nothing matches.
    ''' </summary>
    Private Function getFileRootPath(ByVal vNo As Integer, ByVal vDstList() As typDst) As String
        Dim rstStr As String = ""
        Dim tempBound As Integer = UBound(vDstList)
        Dim cnt As Integer = 0
        For cnt = 0 To tempBound
            If vNo = CInt(vDstList(cnt).DstNo) Then
                rstStr = vDstList(cnt).DstLocalPath
                Exit For
            End If
        Next

        getFileRootPath = rstStr
    End Function

    ''' <summary>
    ''' One server file plus its progress. The first nine fields come from the file-list XML as
    ''' text; the rest record each stage's result. vHistVersion is set only by startDownLoad_Diff.
    ''' </summary>
    Public Structure typFile
        Dim vFilename As String
        Dim vPath As String
        Dim vCreationTime As String
        Dim vLastWriteTime As String
        Dim vOverwrite As String
        Dim vRegist As String
        Dim vSize As String
        Dim vVersion As String
        Dim vDstNo As String
        Dim vLocalCheck As Integer
        Dim vCopyFilePath As String
        Dim vTmpDownloadOk As Boolean
        Dim vTmpDownloadPath As String
        Dim vTmpBackupOk As Boolean
        Dim vTmpBackupPath As String
        Dim vUpdateOk As Boolean
        Dim vHistVersion As String
    End Structure

    ''' <summary>
    ''' Compares dotted versions part by part as Integers over the shorter length; if all those
    ''' parts are equal, the longer version wins. For example, 1.10 against 1.9 gives 1, and 1.2
    ''' against 1.2.0 gives -1. A non-numeric part such as "1a" throws.
    ''' </summary>
    Private Function chkVersion(ByVal vVer1 As String, ByVal vVer2 As String) As Integer
        Dim arrayVer1() As String = Split(vVer1, ".")
        Dim arrayVer2() As String = Split(vVer2, ".")
        Dim cntInt As Integer
        Dim ver1Int As Integer
        Dim ver2Int As Integer
        Dim retInt As Integer
        cntInt = arrayVer1.Length
        If arrayVer1.Length > arrayVer2.Length Then
            cntInt = arrayVer2.Length
        End If

        retInt = 0
        For iCount As Integer = 0 To cntInt - 1
            ver1Int = arrayVer1(iCount)
            ver2Int = arrayVer2(iCount)
            If ver1Int > ver2Int Then
                retInt = 1
                Exit For
            End If
            If ver1Int < ver2Int Then
                retInt = -1
                Exit For
            End If
        Next
        If retInt = 0 Then
            If arrayVer1.Length > arrayVer2.Length Then
                retInt = 1
            ElseIf arrayVer1.Length < arrayVer2.Length Then
                retInt = -1
            End If
        End If
        chkVersion = retInt
    End Function

    ''' <summary>
    ''' Returns 0 when either side is empty. Otherwise both are parsed with the current culture and
    ''' the result is DateTime.Compare's sign. An unreadable date throws FormatException.
    ''' </summary>
    Private Function chkReleaseDate(ByVal vDate1 As String, ByVal vDate2 As String) As Integer
        If vDate1 = "" Or vDate2 = "" Then
            chkReleaseDate = 0
            Exit Function
        End If
        Dim timedt1 As DateTime = DateTime.Parse(vDate1)
        Dim timedt2 As DateTime = DateTime.Parse(vDate2)

        chkReleaseDate = DateTime.Compare(timedt1, timedt2)
    End Function

    Private Function getUpdateProjectData(ByVal vAppTag As String, ByVal vAppTagVersion As String) As String
        Dim rstStr As String = ""
        Dim strTempString As String

        ' WebReqMultiPtnConn receives the parameters twice, once plain and once URL-encoded.
        strTempString = WebReqMultiPtnConn("getUpdateProjectData", "vAppTag=" & vAppTag, "vAppTag=" & getUrlEncode(vAppTag))

        If Mid(strTempString, 1, Len("ERROR:")) = "ERROR:" Then
            '"ERROR:"
            rstStr = ""

        ElseIf Mid(strTempString, 1, Len("EXCEPT:")) = "EXCEPT:" Then
            '"EXCEPT:"
            rstStr = ""

        Else
            rstStr = strTempString
        End If

        getUpdateProjectData = rstStr

    End Function

    ''' <summary>
    ''' Maps ERROR: and EXCEPT: replies to "", so callers only need to test for an empty string.
    ''' </summary>
    Private Function getUpdateProjectDataVer2(ByVal vAppTag As String, ByVal vAppTagVersion As String) As String
        Dim rstStr As String = ""
        Dim strTempString As String

        strTempString = WebReqMultiPtnConn("getUpdateProjectDataVer2", "vAppTag=" & vAppTag, "vAppTag=" & getUrlEncode(vAppTag))

        If Mid(strTempString, 1, Len("ERROR:")) = "ERROR:" Then
            '"ERROR:"
            rstStr = ""

        ElseIf Mid(strTempString, 1, Len("EXCEPT:")) = "EXCEPT:" Then
            '"EXCEPT:"
            rstStr = ""

        Else
            rstStr = strTempString
        End If

        getUpdateProjectDataVer2 = rstStr

    End Function

    ''' <summary>
    ''' Returns the reply unfiltered. An ERROR: or EXCEPT: text therefore reaches LoadXml in
    ''' startDownLoad, which throws on it.
    ''' </summary>
    Private Function getUpdateXmlData(ByVal vAppTag As String, ByVal vAppTagVersion As String) As String

        Dim strTempString As String

        strTempString = WebReqMultiPtnConn("getUpdateXmlData", "vAppTag=" & vAppTag, "vAppTag=" & getUrlEncode(vAppTag))

        getUpdateXmlData = strTempString

    End Function

    ''' <summary>
    ''' Adds vAppVersion to ask for one version's lists. startDownLoad_Diff checks for "" and ERROR:
    ''' itself.
    ''' </summary>
    Private Function getUpdateXmlData2(ByVal vAppTag As String, ByVal vAppTagVersion As String) As String

        Dim strTempString As String

        strTempString = WebReqMultiPtnConn("getUpdateXmlData2", "vAppTag=" & vAppTag & "&vAppVersion=" & vAppTagVersion, "vAppTag=" & getUrlEncode(vAppTag) & "&vAppVersion=" & getUrlEncode(vAppTagVersion))

        getUpdateXmlData2 = strTempString

    End Function

    ''' <summary>
    ''' The reply is split on ":::" by startDownLoad_Diff.
    ''' </summary>
    Private Function getUpdateProjectDataVerHistory(ByVal vAppTag As String) As String

        Dim strTempString As String

        strTempString = WebReqMultiPtnConn("getUpdateProjectDataVerHistory", "vAppTag=" & vAppTag, "vAppTag=" & getUrlEncode(vAppTag))

        getUpdateProjectDataVerHistory = strTempString

    End Function

    ''' <summary>
    ''' UpdateMyApp converts this reply to a date after ruling out "" and ERROR:.
    ''' </summary>
    Private Function getUpdateClientBinData(ByVal vAppTag As String) As String

        Dim strTempString As String

        strTempString = WebReqMultiPtnConn("getUpdateClientBinData", "vAppTag=" & vAppTag, "vAppTag=" & getUrlEncode(vAppTag))

        getUpdateClientBinData = strTempString

    End Function

    ''' <summary>
    ''' Only &amp;lt; and &amp;gt; are unescaped, e.g. "&amp;lt;a&amp;gt;" becomes "&lt;a&gt;".
    ''' Other entities such as &amp;amp; are left as they are.
    ''' </summary>
    Private Function chgHtmlEnc(ByVal vStr As String) As String
        Dim rtnStr As String = vStr
        rtnStr = Replace(rtnStr, "&lt;", "<")
        rtnStr = Replace(rtnStr, "&gt;", ">")

        chgHtmlEnc = rtnStr
    End Function

    ' logをAddします
    Private Sub AddLogText(ByVal msg As String, _
                                 Optional ByVal visDetail As Boolean = True)
        ' Each call opens YtLog.txt, appends one timestamped line in code page 932 and closes the
        ' file, then echoes the bare message to the form's log box.
        Dim wkPath As String = Path.Combine(gAppPath, "YtLog.txt")
        Dim sw As New StreamWriter(wkPath, True, System.Text.Encoding.GetEncoding(932))
        sw.WriteLine("[" & System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "] " & msg)
        '閉じる
        sw.Close()

        frmUpdater.txtLog.AppendText(msg & vbCrLf)
    End Sub

    '----------------------------------------------------------------------------------------
    'ファイルダウンロードサンプル（Web通信設定=1,3）
    '（標準の方法）
    '----------------------------------------------------------------------------------------
    'Web通信設定のアプリケーション選択時にツール戻り値の要素に
    '以下定義を含めます。

    '以下の関数では、ダウンロード時の進捗表示を行いません。
    Private Function WebFileDownload(ByVal vAppTag As String, ByVal vAppTagVersion As String, ByVal vPath As String, ByVal vTmpPath As String) As Boolean

        Dim strTempString As String

        ' Fetches the whole file in one base64 reply.
        strTempString = WebReqMultiPtnConn("getFileDataFromTagBase64", "vAppTag=" & vAppTag & "&vPath=" & vPath, "vAppTag=" & getUrlEncode(vAppTag) & _
                                           "&vPath=" & getUrlEncode(vPath))

        If Mid(strTempString, 1, Len("ERROR:")) = "ERROR:" Then
            '"ERROR:"
            WebFileDownload = False

        ElseIf Mid(strTempString, 1, Len("EXCEPT:")) = "EXCEPT:" Then
            '"EXCEPT:"
            WebFileDownload = False

        Else
            ' The server's URL-safe characters - and _ are mapped back to + and / before
            ' Convert.FromBase64String decodes the text; the bytes then replace any existing temp
            ' file.
            strTempString = Replace(strTempString, "-", "+")
            strTempString = Replace(strTempString, "_", "/")
            Dim byteConv() As Byte = Convert.FromBase64String(strTempString)
            Dim tempFileStream As New FileStream(vTmpPath, FileMode.Create, FileAccess.Write)
            tempFileStream.Write(byteConv, 0, byteConv.Length)
            tempFileStream.Close()
            WebFileDownload = True
        End If

    End Function

    '----------------------------------------------------------------------------------------
    'ファイルダウンロードサンプル（Web通信設定=1,3）
    '（差分処理実装対応 Webサービス中で差分対応が必要）
    '----------------------------------------------------------------------------------------
    'Web通信設定のアプリケーション選択時にツール戻り値の要素に
    '以下定義を含めます。

    '以下の関数では、ダウンロード時の進捗表示を行いません。
    Private Function WebFileDownloadDiffMode(ByVal vAppTag As String, ByVal vAppTagVersion As String, ByVal vPath As String, ByVal vTmpPath As String) As Boolean

        Dim strTempString As String

        ' Same decoding as WebFileDownload, but the request also carries vAppVersion.
        strTempString = WebReqMultiPtnConn("getFileDataFromTagBase64DiffMode", "vAppTag=" & vAppTag & "&vAppVersion=" & vAppTagVersion & "&vPath=" & vPath, "vAppTag=" & getUrlEncode(vAppTag) & _
                                           "&vAppVersion=" & getUrlEncode(vAppTagVersion) & "&vPath=" & getUrlEncode(vPath))

        If Mid(strTempString, 1, Len("ERROR:")) = "ERROR:" Then
            '"ERROR:"
            WebFileDownloadDiffMode = False

        ElseIf Mid(strTempString, 1, Len("EXCEPT:")) = "EXCEPT:" Then
            '"EXCEPT:"
            WebFileDownloadDiffMode = False

        Else
            strTempString = Replace(strTempString, "-", "+")
            strTempString = Replace(strTempString, "_", "/")
            Dim byteConv() As Byte = Convert.FromBase64String(strTempString)
            Dim tempFileStream As New FileStream(vTmpPath, FileMode.Create, FileAccess.Write)
            tempFileStream.Write(byteConv, 0, byteConv.Length)
            tempFileStream.Close()
            WebFileDownloadDiffMode = True
        End If

    End Function
    '----------------------------------------------------------------------------------------
    'ファイルダウンロードサンプル（Web通信設定=1,3）
    '（標準の方法）
    '----------------------------------------------------------------------------------------
    'Web通信設定のアプリケーション選択時にツール戻り値の要素に
    '以下定義を含めます。

    '以下の関数では、ダウンロード時の進捗表示を行いません。
    Private Function WebFileDownloadAppUd(ByVal vAppTag As String, ByVal vAppTagVersion As String, ByVal vPath As String, ByVal vTmpPath As String) As Boolean

        Dim strTempString As String

        ' Used by UpdateMyApp to fetch ClientBin\AppUd.bin. The reply is decoded the same way as
        ' in WebFileDownload.
        strTempString = WebReqMultiPtnConn("getFileDataFromTagBase64AppUd", "vAppTag=&vPath=" & vPath, "vAppTag=" & getUrlEncode(vAppTag) & _
                                           "&vPath=" & getUrlEncode(vPath))

        If Mid(strTempString, 1, Len("ERROR:")) = "ERROR:" Then
            '"ERROR:"
            WebFileDownloadAppUd = False

        ElseIf Mid(strTempString, 1, Len("EXCEPT:")) = "EXCEPT:" Then
            '"EXCEPT:"
            WebFileDownloadAppUd = False

        Else
            strTempString = Replace(strTempString, "-", "+")
            strTempString = Replace(strTempString, "_", "/")
            Dim byteConv() As Byte = Convert.FromBase64String(strTempString)
            Dim tempFileStream As New FileStream(vTmpPath, FileMode.Create, FileAccess.Write)
            tempFileStream.Write(byteConv, 0, byteConv.Length)
            tempFileStream.Close()
            WebFileDownloadAppUd = True
        End If

    End Function

    '----------------------------------------------------------------------------------------
    'ファイルダウンロードサンプル（Web通信設定=1,3）
    '（Split実装対応 Webサービス中でSplit対応が必要）
    '----------------------------------------------------------------------------------------
    'Web通信設定のアプリケーション選択時にツール戻り値の要素に
    '以下定義を含めます。

    '以下の関数では、FileSizeがnSplitLimit以下の場合は標準の方法を適用します。
    '以下の関数では、ダウンロード時の進捗表示を行います。
    Private Function WebFileDownloadSept(ByVal vAppTag As String, ByVal vAppTagVersion As String, ByVal vPath As String, _
                                         ByVal vTmpPath As String, ByVal FileSize As Integer, ByVal nSplitLimit As Integer) As Boolean
        ' Downloads FileSize bytes in chunks of nSplitLimit and appends each decoded chunk to
        ' vTmpPath. For example, FileSize 5000 with a limit of 2048 requests offsets 0, 2048 and
        ' 4096 with sizes 2048, 2048 and 904. Appending relies on vTmpPath being absent at the
        ' start, which the download stage ensures.
        Dim strTempString As String
        Dim CalcSize As Integer = 0

        ' pgByte counts bytes. Each chunk sets it to that chunk's end offset before the request is
        ' sent.
        frmUpdater.pgByte.Maximum = FileSize
        frmUpdater.pgByte.Value = 0
        For iLoopCount = 0 To FileSize - 1 Step nSplitLimit
            CalcSize = nSplitLimit
            If FileSize - iLoopCount < nSplitLimit Then
                CalcSize = FileSize - iLoopCount
            End If
            frmUpdater.pgByte.Value = iLoopCount + CalcSize
            System.Windows.Forms.Application.DoEvents()
            strTempString = WebReqMultiPtnConn("getFileDataFromTagBase64Split", "vAppTag=" & vAppTag & "&vPath=" & vPath & "&vOffset=" & iLoopCount & "&vDLsize=" & CalcSize, _
                                               "vAppTag=" & getUrlEncode(vAppTag) & "&vPath=" & getUrlEncode(vPath) & "&vOffset=" & getUrlEncode(iLoopCount) & "&vDLsize=" & getUrlEncode(nSplitLimit))


            ' On either error prefix the partial file is deleted and control jumps to
            ' Download_End. The result is never set to True on that path, so it stays False.
            If Mid(strTempString, 1, Len("ERROR:")) = "ERROR:" Then
                'エラーであれば終了する
                If File.Exists(vTmpPath) Then
                    File.Delete(vTmpPath)
                End If
                GoTo Download_End

            ElseIf Mid(strTempString, 1, Len("EXCEPT:")) = "EXCEPT:" Then
                'エラーであれば終了する
                If File.Exists(vTmpPath) Then
                    File.Delete(vTmpPath)
                End If
                WebFileDownloadSept = False
                GoTo Download_End
            Else
                'OKであれば書き込み
                strTempString = Replace(strTempString, "-", "+")
                strTempString = Replace(strTempString, "_", "/")
                Dim byteConv() As Byte = Convert.FromBase64String(strTempString)
                Dim tempFileStream As New FileStream(vTmpPath, FileMode.Append, FileAccess.Write)
                tempFileStream.Write(byteConv, 0, byteConv.Length)
                tempFileStream.Close()
            End If
        Next
        WebFileDownloadSept = True

Download_End:
        frmUpdater.pgByte.Value = 0

    End Function

    ''' <summary>
    ''' Reads the write time of AppUd.exe in the startup folder; UpdateMyApp compares it with the
    ''' server's client binary date.
    ''' </summary>
    Private Function getMyAppLastWriteTime() As DateTime
        Dim fi As New System.IO.FileInfo(Path.Combine(Windows.Forms.Application.StartupPath, "AppUd.exe"))

        Return fi.LastWriteTime
    End Function

    ''' <summary>
    ''' Self-update check. Only a server date strictly later than the running AppUd.exe's time
    ''' starts the self-update: it downloads AppUd.bin, stamps it with that date, starts
    ''' AppUdRestart.exe and exits. A date that cannot be converted, an empty or ERROR: reply, or a
    ''' download reporting failure returns False, and Main continues with the normal update.
    ''' </summary>
    Private Function UpdateMyApp() As Boolean
        Dim TGTbinDate As String = getUpdateClientBinData(gAppTag)
        Dim chkBinVer As Boolean = False
        Dim strTempFilename As String
        Dim strTempPath1 As String
        Dim strTempPath2 As String
        Dim chkMyUpdate As Boolean
        Dim processTmp As System.Diagnostics.Process

        Try
            If TGTbinDate = "" Or Mid(TGTbinDate, 1, Len("ERROR:")) = "ERROR:" Then

            Else
                ' Updaterの更新日時を比較し、実行中のものより最新である場合はバージョンUpを行う
                Dim TgtDate As DateTime = TGTbinDate
                Dim compareDt As Integer
                ' An equal or older server date leaves chkBinVer False, e.g. a local file one
                ' minute newer than the server date counts as current.
                compareDt = DateTime.Compare(gAppUdExeLastWriteTime, TgtDate)
                If compareDt = 0 Then
                ElseIf compareDt > 0 Then
                Else
                    chkBinVer = True
                End If
            End If
        Catch ex As Exception
            ' 失敗時はバージョンFALSEとする
            chkBinVer = False
        End Try

        If chkBinVer = False Then
            UpdateMyApp = False
            Exit Function
        End If

        ' The relative server path of the updater binary; the download is saved as AppUd.bin in
        ' the startup folder.
        strTempFilename = "ClientBin\AppUd.bin"
        strTempPath1 = Path.Combine(Windows.Forms.Application.StartupPath, "AppUd.bin")

        If File.Exists(strTempPath1) Then
            File.Delete(Path.Combine(Windows.Forms.Application.StartupPath, "AppUd.bin"))
        End If
        chkMyUpdate = WebFileDownloadAppUd(gAppTag, "", strTempFilename, strTempPath1)

        If chkMyUpdate = False Then
            UpdateMyApp = False
        Else
            ' The downloaded file takes the server's date as its write time, the same value
            ' compared with AppUd.exe's time.
            File.SetLastWriteTime(strTempPath1, TGTbinDate)
            processTmp = Diagnostics.Process.Start(Path.Combine(Windows.Forms.Application.StartupPath, "AppUdRestart.exe"))
            ' Application.Exit runs before any form is shown. Main sees True and returns at once.
            Windows.Forms.Application.Exit()
            UpdateMyApp = True
        End If
    End Function

End Module
