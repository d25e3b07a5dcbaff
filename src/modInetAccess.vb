Option Explicit On

Imports System
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Security.Cryptography

Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Threading.Thread
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' Module-level helpers that send license and activation commands to the authentication server,
''' with four fallback transports, plus network diagnostics; every step writes a numbered marker to
''' YtLog.txt, so the last marker in the log shows how far a call got.
''' </summary>
Module modInetAccess

    ''' <summary>
    ''' インターネット接続状態を調べる列挙体
    ''' wininet.dllから引っ張ってきているので列挙値の詳細はこちらを参照してください。
    ''' http://msdn2.microsoft.com/en-us/library/aa384702.aspx
    ''' </summary>
    Private Enum Flags As Integer
        ''' <summary>
        ''' ローカルシステムがLANを使用してインターネットと通信している
        ''' </summary>
        INTERNET_CONNECTION_LAN = &H2
        ''' <summary>
        ''' ローカルシステムがモデムを使用してインターネットと通信している
        ''' </summary>
        INTERNET_CONNECTION_MODEM = &H1
        ''' <summary>
        ''' ローカルシステムがプロキシサーバーを使用してインターネットと通信している
        ''' </summary>
        INTERNET_CONNECTION_PROXY = &H4
        ''' <summary>
        ''' ローカルシステムにRAS（Remote Access Service）がインストールされている
        ''' </summary>
        INTERNET_RAS_INSTALLED = &H10
    End Enum

    ''' <summary>
    ''' インターネット接続状態を調べるWin32APIをインポートする
    ''' </summary>
    ''' <param name="lpdwFlags">接続状態を表すフラグ（戻される）</param>
    ''' <param name="dwReserved">予約済み</param>
    ''' <returns>インターネットに接続している場合：True、切断している場合：False</returns>
    Declare Function InternetGetConnectedState Lib "wininet.dll" ( _
                           ByRef lpdwFlags As Integer _
                         , ByVal dwReserved As Integer) _
                                            As Boolean


    '-----------------------------------
    'ActiCode照合WEB照合
    '-----------------------------------
    Function WebReq_ActiCode(ByVal vSno As String, _
                            ByVal vLockCode As String, _
                            ByVal vClientDate As String, _
                            ByVal vInstallType As String, _
                            ByVal vMainPgName As String, _
                            ByVal vPgTag As String) As String

        Dim CmdText As String
        Dim PrmText As String
        Dim RtnText As String

        ' The command name becomes the last segment of the request URL, and in the socket
        ' transport it is appended to the root path.
        CmdText = "ActiCode"

        ' The unencoded pairs go only to the WebClient transport. WebClient.UploadValues
        ' form-encodes each name and value itself, so passing encoded text there would encode it
        ' twice.
        PrmText = "vSno=" & vSno & "&" & _
                  "vLockCode=" & vLockCode & "&" & _
                  "vClientDate=" & vClientDate & "&" & _
                  "vInstallType=" & vInstallType & "&" & _
                  "vMainPgName=" & vMainPgName & "&" & _
                  "vPgTag=" & vPgTag

        ' The third argument holds the same pairs, URL-encoded, in the same order. The
        ' HttpWebRequest, XMLHTTP and socket transports send that string as the POST body exactly
        ' as given.
        RtnText = WebReqMultiPtnConn(CmdText, PrmText _
                                    , "vSno=" & getUrlEncode(vSno) & "&" & _
                                      "vLockCode=" & getUrlEncode(vLockCode) & "&" & _
                                      "vClientDate=" & getUrlEncode(vClientDate) & "&" & _
                                      "vInstallType=" & getUrlEncode(vInstallType) & "&" & _
                                      "vMainPgName=" & getUrlEncode(vMainPgName) & "&" & _
                                      "vPgTag=" & getUrlEncode(vPgTag))
        ' The transport result comes back unchanged: the parsed payload, "ERROR:" plus the raw
        ' response, or an "EXCEPT:" message. Callers must check these prefixes.
        WebReq_ActiCode = RtnText
    End Function

    '-----------------------------------
    'ActiCodeテスト照合WEB照合
    '-----------------------------------
    Function WebReq_ActiCodeTest(ByVal vSno As String, _
                            ByVal vLockCode As String, _
                            ByVal vClientDate As String, _
                            ByVal vInstallType As String, _
                            ByVal vMainPgName As String, _
                            ByVal vPgTag As String) As String

        Dim CmdText As String
        Dim PrmText As String
        Dim RtnText As String

        ' The parameters are the same as in WebReq_ActiCode. Only the command segment differs, so
        ' the server endpoint is the only difference between the two calls.
        CmdText = "ActiCodeTest"

        PrmText = "vSno=" & vSno & "&" & _
                  "vLockCode=" & vLockCode & "&" & _
                  "vClientDate=" & vClientDate & "&" & _
                  "vInstallType=" & vInstallType & "&" & _
                  "vMainPgName=" & vMainPgName & "&" & _
                  "vPgTag=" & vPgTag

        RtnText = WebReqMultiPtnConn(CmdText, PrmText _
                                    , "vSno=" & getUrlEncode(vSno) & "&" & _
                                      "vLockCode=" & getUrlEncode(vLockCode) & "&" & _
                                      "vClientDate=" & getUrlEncode(vClientDate) & "&" & _
                                      "vInstallType=" & getUrlEncode(vInstallType) & "&" & _
                                      "vMainPgName=" & getUrlEncode(vMainPgName) & "&" & _
                                      "vPgTag=" & getUrlEncode(vPgTag))
        WebReq_ActiCodeTest = RtnText
    End Function

    '-----------------------------------
    'ActiCodeUpdateChk照合WEB照合
    '-----------------------------------
    Function WebReq_ActiCodeUpdateChk(ByVal vSno As String, _
                            ByVal vLockCode As String, _
                            ByVal vPgTag As String) As String

        Dim CmdText As String
        Dim PrmText As String
        Dim RtnText As String

        ' Only three fields are sent, serial, lock code and program tag. Date, install type and
        ' main program name are not part of this command.
        CmdText = "ActiCodeUpdateChk"

        PrmText = "vSno=" & vSno & "&" & _
                  "vLockCode=" & vLockCode & "&" & _
                  "vPgTag=" & vPgTag

        ' Each value is encoded on its own, so an "&" or "=" inside a value does not split the
        ' form body.
        RtnText = WebReqMultiPtnConn(CmdText, PrmText _
                                    , "vSno=" & getUrlEncode(vSno) & "&" & _
                                      "vLockCode=" & getUrlEncode(vLockCode) & "&" & _
                                      "vPgTag=" & getUrlEncode(vPgTag))
        WebReq_ActiCodeUpdateChk = RtnText
    End Function

    '-----------------------------------
    'GetActiCode照合WEB照合
    '-----------------------------------
    Function WebReq_getActiCode(ByVal vSno As String, _
                            ByVal vLockCode As String, _
                            ByVal vPgTag As String) As String

        Dim CmdText As String
        Dim PrmText As String
        Dim RtnText As String

        ' The fields are identical to ActiCodeUpdateChk. The server tells the two requests apart
        ' only by the command segment.
        CmdText = "getActiCode"

        PrmText = "vSno=" & vSno & "&" & _
                  "vLockCode=" & vLockCode & "&" & _
                  "vPgTag=" & vPgTag

        RtnText = WebReqMultiPtnConn(CmdText, PrmText _
                                    , "vSno=" & getUrlEncode(vSno) & "&" & _
                                      "vLockCode=" & getUrlEncode(vLockCode) & "&" & _
                                      "vPgTag=" & getUrlEncode(vPgTag))
        WebReq_getActiCode = RtnText
    End Function

    '-----------------------------------
    'トライアル期間照合WEB照合
    '-----------------------------------
    Function WebReq_ChkTrialLicTime(ByVal vSNo As String, _
                       ByVal vLockCode As String) As String
        Dim CmdText As String
        Dim PrmText As String
        Dim RtnText As String
        ' This is the smallest request, with only two fields. The raw and encoded strings are
        ' built exactly as for the other commands.
        CmdText = "ChkTrialLicTime"
        PrmText = "vSno=" & vSNo & "&" & _
                  "vLockCode=" & vLockCode
        ' Example: vSNo "A B" gives the encoded body "vSno=A+B&vLockCode=…", while WebClient
        ' receives "A B" and encodes it itself.
        RtnText = WebReqMultiPtnConn(CmdText, PrmText _
                                    , "vSno=" & getUrlEncode(vSNo) & "&" & _
                                      "vLockCode=" & getUrlEncode(vLockCode))
        WebReq_ChkTrialLicTime = RtnText

    End Function

    ''' <summary>
    ''' Asks the server to remove an activation. It is the only command that also sends the license
    ''' code, placed third in the body.
    ''' </summary>
    Function WebReq_RemoveActiCode(ByVal vSno As String, _
                             ByVal vLockCode As String, _
                             ByVal vLicCode As String, _
                             ByVal vPgTag As String) As String
        Dim CmdText As String
        Dim PrmText As String
        Dim RtnText As String
        CmdText = "RemoveActiCode"
        ' The field order here must match the encoded string below. The two strings are built
        ' separately, so keep them in step when adding a field.
        PrmText = "vSno=" & vSno & "&" & _
                  "vLockCode=" & vLockCode & "&" & _
                  "vLicCode=" & vLicCode & "&" & _
                  "vPgTag=" & vPgTag
        RtnText = WebReqMultiPtnConn(CmdText, PrmText _
                                    , "vSno=" & getUrlEncode(vSno) & "&" & _
                                      "vLockCode=" & getUrlEncode(vLockCode) & "&" & _
                                      "vLicCode=" & getUrlEncode(vLicCode) & "&" & _
                                      "vPgTag=" & getUrlEncode(vPgTag))
        WebReq_RemoveActiCode = RtnText
    End Function

    ''' <summary>
    ''' Tries up to four transports in a fixed order and returns the first conclusive answer. A
    ''' result starting with "EXCEPT:" means the transport itself failed, so the next one is tried.
    ''' A result starting with "ERROR:", or any other result, ends the loop at once.
    ''' </summary>
    Function WebReqMultiPtnConn(ByVal vReq As String, ByVal vPrm1 As String, ByVal vPrm2 As String) As String
        Dim ii As Integer
        Dim tmpStr As String

        ' This starts empty so the prefix tests below have a defined value even before any
        ' transport returns.
        tmpStr = ""
        ' Order: 1 HttpWebRequest, 2 COM XMLHTTP, 3 WebClient, 4 raw TCP socket. Only the
        ' WebClient branch receives the unencoded parameters.
        For ii = 1 To 4
            If ii = 1 Then
                ' Non-2xx statuses, DNS failures and timeouts raise exceptions inside this
                ' transport and come back as "EXCEPT:", which moves on to XMLHTTP.
                tmpStr = WebReqHttpWebRequest(vReq, vPrm2)
            ElseIf ii = 2 Then
                ' If neither XMLHTTP class can be created, this returns "ERROR:", which ends the
                ' loop here and skips WebClient and the socket transport.
                tmpStr = WebReqXmlHttp(vReq, vPrm2)
            ElseIf ii = 3 Then
                tmpStr = WebReqWebCtl(vReq, vPrm1)
            ElseIf ii = 4 Then
                ' The socket transport does not use gServerUrl. It builds the request from gDomain
                ' and gRootPath, so those must describe the same endpoint.
                tmpStr = WebReqSocket(gDomain, gRootPath, vReq, vPrm2)
            End If

            ' Mid with Len("ERROR:") compares only the first six characters. "ERROR:" means the
            ' server answered but the expected element was missing, and retrying over another
            ' transport would get the same answer.
            If Mid(tmpStr, 1, Len("ERROR:")) = "ERROR:" Then
                ' 終了
                WebReqMultiPtnConn = tmpStr
                Exit Function
            ElseIf Mid(tmpStr, 1, Len("EXCEPT:")) = "EXCEPT:" Then
                ' 次の方式で再トライ
            Else
                ' 終了
                WebReqMultiPtnConn = tmpStr
                Exit Function
            End If

        Next
        ' This point is reached only when all four transports returned "EXCEPT:". Callers get a
        ' fixed "EXCEPT:" message instead of the last exception text.
        tmpStr = "EXCEPT:アップデートサーバーに接続できません。"
        WebReqMultiPtnConn = tmpStr

    End Function

    ''' <summary>
    ''' Writes a diagnostic dump of each active network interface to the log. It reads values only
    ''' and changes no settings.
    ''' </summary>
    Sub schNetworkSessionProfile()
        AddLogText("[1]-ネットワーク情報-----------------------------------------")
        ' コンピュータ上のすべてのネットワーク インターフェイスを取得する
        Dim nets() As System.Net.NetworkInformation.NetworkInterface = _
            System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim net As System.Net.NetworkInformation.NetworkInterface
        ' Interfaces that are not Up, loopback and tunnel adapters are skipped, so only interfaces
        ' that are up and not loopback or tunnels appear.
        For Each net In nets
            ' Downのもの、ループバックデバイス、トンネルは除く
            If net.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up AndAlso _
               net.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso _
               net.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Tunnel Then
                AddLogText("接続名:" & (net.Name & ""))
                AddLogText("説明:" & (net.Description & ""))
                ' The interface type is logged as its numeric enum value, not its name.
                AddLogText("種類:" & CType(net.NetworkInterfaceType, Int32).ToString & "")
                ' NetworkInterface.Speed is in bits per second.
                AddLogText("速度:" & net.Speed & "")

                'インターフェイスのプロパティを取得する
                Dim ipProps As System.Net.NetworkInformation.IPInterfaceProperties = _
                    net.GetIPProperties()
                ' Each address collection below may be empty. An empty collection writes no lines
                ' rather than a placeholder.
                If Not ipProps Is Nothing Then
                    'IPアドレスの取得
                    For Each ainfo As System.Net.NetworkInformation.UnicastIPAddressInformation In _
                        ipProps.UnicastAddresses
                        AddLogText("ユニキャストアドレス:" & ainfo.Address.ToString)
                        ' IPv4Mask is logged for every unicast address, including IPv6 addresses,
                        ' which have no IPv4 mask of their own.
                        AddLogText("IPv4マスク:" & ainfo.IPv4Mask.ToString)
                    Next
                    'DNSアドレスの取得
                    For Each aDns As System.Net.IPAddress In ipProps.DnsAddresses
                        AddLogText("DNS:" & aDns.ToString)
                    Next
                    'DHCPアドレスの取得
                    For Each aDhcp As System.Net.IPAddress In ipProps.DhcpServerAddresses
                        AddLogText("DHCP:" & aDhcp.ToString)
                    Next
                    'ゲートウェイアドレスの取得
                    For Each aGate As System.Net.NetworkInformation.GatewayIPAddressInformation In _
                        ipProps.GatewayAddresses
                        AddLogText("Gateway:" & aGate.Address.ToString)
                    Next
                    'WINSアドレスの取得
                    Dim aWins As System.Net.IPAddress
                    For Each aWins In ipProps.WinsServersAddresses
                        AddLogText("WINS:" & aWins.ToString)
                    Next
                End If

                '****************
                'IPv4の統計情報の取得
                '****************
                If net.Supports(System.Net.NetworkInformation.NetworkInterfaceComponent.IPv4) Then
                    ' Statistics are read only after Supports(IPv4) confirms IPv4 is bound to this
                    ' interface. Interfaces with only IPv6 skip this block.
                    Dim ipv4sts As System.Net.NetworkInformation.IPv4InterfaceStatistics = _
                        net.GetIPv4Statistics()
                    AddLogText("受信バイト数:" & ipv4sts.BytesReceived)
                    AddLogText("送信バイト数:" & ipv4sts.BytesSent)
                    AddLogText("受信したユニキャストパケット数:" & _
                        ipv4sts.UnicastPacketsReceived)
                    AddLogText("送信したユニキャストパケット数:" & _
                        ipv4sts.UnicastPacketsSent)
                End If
                '****************

            End If
        Next net
    End Sub

    ''' <summary>
    ''' Logs only the framework's overall network-available flag. It does not test reachability of
    ''' any host.
    ''' </summary>
    Sub chkNetworkSession()
        AddLogText("[2]-ネットワーク接続確認-----------------------------------------")
        If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then
            AddLogText("このコンピュータはネットワークに接続されています。")
        Else
            AddLogText("このコンピュータはネットワークに接続されていません。")
        End If
    End Sub

    ''' <summary>
    ''' Asks wininet for the connected state and connection kind, and logs the result.
    ''' </summary>
    Sub chkInternetSession()
        AddLogText("[3]-インターネット接続確認-----------------------------------------")
        Dim Status As Integer

        ' Status is filled through ByRef by the API. The reserved argument must be zero.
        If InternetGetConnectedState(Status, 0) Then
            ' インターネットに接続されている
            AddLogText("このコンピュータはインターネットに接続されています。")
            ' The flags are tested in the order LAN, modem, proxy, and only the first match is
            ' logged. Example: Status = &H6 (LAN + proxy) logs "LAN connection." only. A set that
            ' includes only RAS logs no kind.
            If Status And Flags.INTERNET_CONNECTION_LAN Then
                AddLogText("LAN connection.")
            ElseIf Status And Flags.INTERNET_CONNECTION_MODEM Then
                AddLogText("Modem connection.")
            ElseIf Status And Flags.INTERNET_CONNECTION_PROXY Then
                AddLogText("Proxy connection.")
            End If
        Else
            ' インターネットに接続されていない
            AddLogText("このコンピュータはインターネットに接続されていません。")
        End If

    End Sub

    ''' <summary>
    ''' Checks general internet reachability with a HEAD request to a fixed public site. On any
    ''' exception the function ends without Return, so it yields the Boolean default, False.
    ''' </summary>
    Public Function IsInternetConnected() As Boolean

        AddLogText("[4]-インターネットサイト接続確認(HttpWebRequest経由)-----------------------------------------")
        ' Webサーバーの存在確認をするURLを設定してください。
        Dim TestConnectSite As String = "http://www.yahoo.co.jp"

        AddLogText("001 - テスト接続サイト名:" & TestConnectSite)

        ' Both start as Nothing so that Finally can tell whether a response was ever obtained.
        Dim siteRequest As HttpWebRequest = Nothing
        Dim siteResponse As HttpWebResponse = Nothing

        Try
            AddLogText("002 - OK")

            'Requestの作成
            siteRequest = CType(System.Net.WebRequest.Create(TestConnectSite), HttpWebRequest)
            AddLogText("003 - OK")

            'メソッドの指定：ボディを取得しないHEADを指定
            siteRequest.Method = "HEAD"
            AddLogText("004 - OK")

            'サーバーからの応答を受信するためのHttpWebResponseを取得
            siteResponse = CType(siteRequest.GetResponse(), HttpWebResponse)
            AddLogText("005 - OK")

            '取得できたことを確認する
            AddLogText("006 - Status:" & siteResponse.StatusCode)
            AddLogText("インターネットへの接続に成功しました。")
            ' True is returned only after GetResponse succeeded. A non-2xx status raises a
            ' WebException before this point.
            Return True

        Catch ex As Exception
            ' DNS errors, timeouts and HTTP error statuses all end up here.
            AddLogText("インターネットへの接続に失敗しました。" & vbCrLf & ex.Message)

        Finally
            '閉じる
            If siteResponse IsNot Nothing Then
                ' The response is closed whether or not the check succeeded, so the connection is
                ' released after each call.
                siteResponse.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' HttpUtility.UrlEncode encodes with UTF-8 and turns spaces into "+". Its output is plain
    ''' ASCII, which the transports' ASCII byte conversion relies on.
    ''' </summary>
    Function getUrlEncode(ByVal vstr As String) As String
        getUrlEncode = HttpUtility.UrlEncode(vstr)
    End Function

    ''' <summary>
    ''' Transport 1. It POSTs the already encoded body with HttpWebRequest, reads the reply as UTF-8
    ''' and extracts the payload element. Any exception becomes "EXCEPT:" plus the message, so the
    ''' caller falls through to the next transport.
    ''' </summary>
    Function WebReqHttpWebRequest(ByVal vCmd As String, ByVal vPrm As String) As String

        '====================================================================================================
        '流れ：
        '９）上記レスポンスを返す
        '====================================================================================================

        Dim req As HttpWebRequest
        Dim postDataStr As String

        Dim myHttpWebRes As HttpWebResponse
        Dim reqStream As Stream
        Dim resStream As Stream
        Dim sr As StreamReader
        Dim postData As Byte()
        Dim encUTF8 As Encoding
        Dim resData As String
        Dim RtnStr As String

        Try
            AddLogText("[5]-認証サーバー接続確認(HttpWebRequest経由)-----------------------------------------")

            '１）Request作成
            '----------------------------------------------------------------------------------------------------
            '※log採取作成意向
            Dim reqUrl As String = gServerUrl & IIf(Mid(gServerUrl, Len(gServerUrl), 1) = "/", "", "/") & vCmd

            ' A slash is inserted only when gServerUrl does not already end with one. Example: a
            ' base ending in "/svc" gives ".../svc/ActiCode", and a base ending in "/svc/" gives
            ' the same URL.
            req = CType(WebRequest.Create(reqUrl), HttpWebRequest)

            ' With an empty vPrm, no body is written and the request keeps HttpWebRequest's
            ' default GET method.
            postDataStr = ""

            AddLogText("002 - OK")

            '２）パラメータ設定
            '----------------------------------------------------------------------------------------------------
            If vPrm <> "" Then
                postDataStr = vPrm
                ' ASCII is enough here because the body is URL-encoded. ContentLength below must
                ' equal this byte count exactly.
                postData = System.Text.Encoding.ASCII.GetBytes(postDataStr)

                AddLogText("003 - OK")

                '３）-メソッド・コンテンツ指定
                '------------------------------------------------------------------------------------------------------------------------------------------
                req.Method = "POST"
                req.ContentType = "application/x-www-form-urlencoded"
                ' This must be set before GetRequestStream is called, and the number of bytes
                ' written must match it.
                req.ContentLength = postData.Length

                AddLogText("004 - OK")

                '４）リクエストデータ設定
                '----------------------------------------------------------------------------------------------------
                reqStream = req.GetRequestStream()
                reqStream.Write(postData, 0, postData.Length)

                AddLogText("005 - OK")

                ' The request stream must be closed before GetResponse, so the request is complete
                ' when it is sent.
                reqStream.Close()

                AddLogText("006 - OK")
            Else
                ' This is a log-only branch. The request still goes out, as a GET without a body.
                AddLogText("012 - No Param")
            End If


            '５）リクエスト
            '----------------------------------------------------------------------------------------------------
            myHttpWebRes = CType(req.GetResponse(), HttpWebResponse)

            ' Reaching this marker means the server answered with a 2xx status. Other statuses
            ' throw inside GetResponse.
            AddLogText("007 - OK")

            '６）レスポンスデータ取得
            '----------------------------------------------------------------------------------------------------
            encUTF8 = System.Text.Encoding.GetEncoding("UTF-8")

            AddLogText("008 - OK")

            resStream = myHttpWebRes.GetResponseStream()
            ' The reply is always decoded as UTF-8, whatever charset the server declares.
            sr = New StreamReader(resStream, encUTF8)

            AddLogText("009 - OK")

            resData = sr.ReadToEnd()

            ' Short replies are logged in full. Longer ones are logged only by length, to keep the
            ' log small.
            If resData.Length < 100 Then
                AddLogText("010 - " & resData)
            Else
                AddLogText("010 - 受信データ:" & resData.Length & "文字")
            End If

            resStream.Close()
            sr.Close()

            ' An empty result means the expected "</string>" wrapper was not found, so the whole
            ' response is treated as a server-side error.
            RtnStr = ParseResponseXmlString(resData)
            If RtnStr <> "" Then
                If RtnStr.Length < 100 Then
                    AddLogText("011 - OK :" & RtnStr)
                Else
                    AddLogText("011 - OK : 受信データ:" & RtnStr.Length & "文字")
                End If
            Else
                ' The raw response is kept after the prefix so the caller can show or log what the
                ' server actually sent.
                RtnStr = "ERROR:" & resData
                AddLogText("011 - NG : 戻り値が正常ではありません")
            End If

            '７）認証データ解析
            '----------------------------------------------------------------------------------------------------
            WebReqHttpWebRequest = RtnStr


        Catch ex As Exception
            AddLogText("013 - " & ex.Message)
            ' Unlike "ERROR:", this prefix tells WebReqMultiPtnConn to retry over the next
            ' transport.
            WebReqHttpWebRequest = "EXCEPT:" & ex.Message
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Transport 2. It sends the same encoded body through a late-bound COM XMLHTTP object, trying
    ''' two class names. Exceptions become "EXCEPT:", while failure to create either object returns
    ''' "ERROR:".
    ''' </summary>
    Function WebReqXmlHttp(ByVal vCmd As String, ByVal vPrm As String) As String

        Dim reqUrl As String
        Dim xmlHttp As Object
        Dim postData As Byte()
        Dim ResData As String

        AddLogText("[6]-認証サーバー接続確認(XMLHttp経由)---------------------------------")

        '１）Request作成
        '----------------------------------------------------------------------------------------------------
        '※log採取作成意向
        reqUrl = gServerUrl & IIf(Mid(gServerUrl, Len(gServerUrl), 1) = "/", "", "/") & vCmd
        xmlHttp = Nothing

        AddLogText("001 - OK")

        Try
            ' The newer class name is tried first. A failure is only logged, so the older name can
            ' be tried next.
            xmlHttp = CreateObject("MSXML2.XMLHTTP")
            AddLogText("002 - OK")
        Catch ex As Exception
            AddLogText("002 - NG: " & ex.Message)
        End Try

        ' The fallback is attempted only if the first creation left xmlHttp as Nothing.
        If xmlHttp Is Nothing Then
            Try
                xmlHttp = CreateObject("MSXML.XMLHTTPRequest")
                AddLogText("003 - OK")
            Catch ex As Exception
                AddLogText("003 - NG: " & ex.Message)
            End Try
        End If

        If xmlHttp Is Nothing Then
            AddLogText("004 - XMLHTTP オブジェクトを作成できませんでした。")
            ' The "ERROR:" prefix makes WebReqMultiPtnConn stop here instead of moving on to the
            ' remaining transports.
            WebReqXmlHttp = "ERROR:XMLHTTP オブジェクトを作成できませんでした。"
            Exit Function
        End If

        Try
            With xmlHttp
                ' The third argument, False, makes the request synchronous, so send blocks and
                ' responseText is complete when send returns.
                .open("POST", reqUrl, False)
                AddLogText("006 - OK")

                '２）パラメータ設定
                '----------------------------------------------------------------------------------------------------
                If vPrm <> "" Then
                    ' The body is sent as a byte array. Its length also sets the Content-Length
                    ' header.
                    postData = System.Text.Encoding.ASCII.GetBytes(vPrm)

                    AddLogText("005 - OK")

                    '３）-メソッド・コンテンツ指定
                    '------------------------------------------------------------------------------------------------------------------------------------------
                    .setRequestHeader("Content-Type", "application/x-www-form-urlencoded")
                    ' The header value is the byte count of the body, which matches the ASCII
                    ' conversion above.
                    .setRequestHeader("Content-Length", postData.Length)

                    AddLogText("007 - OK")

                    '５）リクエスト
                    '----------------------------------------------------------------------------------------------------
                    .send(postData)

                    AddLogText("008 - OK")
                Else
                    ' With no parameters, the request is still a POST, but without a body.
                    .send()
                End If
                ' responseText is read before the status check, so the body is parsed even when
                ' the status is not 2xx.
                ResData = .responseText

                AddLogText("009 - OK")

                ' The status only affects the log message. A failing status here does not raise an
                ' exception or return early.
                If .status >= 200 And .status < 300 Then
                    'HTTP ステータス コードが「成功」を表す「2xx」だった
                    AddLogText("010 - 成功しました。 Status:" & .status & " StatusText:" & .statusText)
                Else
                    '失敗と判断
                    AddLogText("010 - 失敗しました。 Status:" & .status & " StatusText:" & .statusText)
                End If

                Dim RtnStr As String
                ' A 2xx reply without the expected wrapper, and any non-2xx reply, both lead to
                ' the "ERROR:" result below.
                RtnStr = ParseResponseXmlString(ResData)

                If RtnStr <> "" Then
                    If RtnStr.Length < 100 Then
                        AddLogText("011 - OK :" & RtnStr)
                    Else
                        AddLogText("011 - OK : 受信データ:" & RtnStr.Length & "文字")
                    End If
                Else
                    ' The raw text is kept for the caller, as in the other transports.
                    RtnStr = "ERROR:" & ResData
                    AddLogText("011 - NG : 戻り値が正常ではありません")
                End If

                WebReqXmlHttp = RtnStr
            End With

        Catch ex As Exception
            AddLogText("012 - NG: " & ex.Message)
            ' Errors from open or send, such as an unreachable host, become "EXCEPT:" so the chain
            ' moves on to WebClient.
            WebReqXmlHttp = "EXCEPT:" & ex.Message
        Finally
            ' The reference is dropped and a collection is forced so the COM object can be
            ' released before the function returns.
            xmlHttp = Nothing
            GC.Collect()
        End Try

    End Function
    ''' <summary>
    ''' Transport 3. It rebuilds the name/value pairs from the unencoded parameter string and posts
    ''' them with WebClient.UploadValues, which form-encodes them and uses POST. It then decodes and
    ''' parses the reply like the other transports.
    ''' </summary>
    Function WebReqWebCtl(ByVal vCmd As String, ByVal vPrm As String) As String

        Dim reqUrl As String

        Dim ResByte As Byte()
        Dim ResText As String
        Dim wc As WebClient
        Dim postData As NameValueCollection

        AddLogText("[7]-認証サーバー接続確認(WebClient経由)---------------------------------")

        '１）Request作成
        '----------------------------------------------------------------------------------------------------
        '※log採取作成意向
        'HTTPヘッダ部分作成
        reqUrl = gServerUrl & IIf(Mid(gServerUrl, Len(gServerUrl), 1) = "/", "", "/") & vCmd

        AddLogText("001 - OK")

        '２）パラメータ設定
        '----------------------------------------------------------------------------------------------------
        wc = New WebClient

        AddLogText("002 - OK")

        ' The collection stays empty when vPrm is empty, and UploadValues then posts an empty
        ' form.
        postData = New NameValueCollection

        Try
            If vPrm <> "" Then
                AddLogText("003 - OK")

                ' Because vPrm is unencoded, an "&" inside a value splits it into extra pieces
                ' here.
                Dim tmpPrm As String() = Split(vPrm, "&")
                Dim ii As Integer

                For ii = LBound(tmpPrm, 1) To UBound(tmpPrm, 1)
                    ' Only the text before the first "=" and between the first and second "=" is
                    ' kept. Example: "vSno=A=B" is added as name "vSno" with value "A".
                    Dim tmpPrm1 As String() = Split(tmpPrm(ii), "=")
                    ' A piece without "=" has no index 1, so this throws and the exception turns
                    ' into an "EXCEPT:" result.
                    postData.Add(tmpPrm1(0), tmpPrm1(1))
                Next
            End If

            AddLogText("004 - OK")

            '５）リクエスト
            '----------------------------------------------------------------------------------------------------
            ResByte = wc.UploadValues(reqUrl, postData)

            ' Dispose is reached only on the success path. An exception from UploadValues skips
            ' it.
            wc.Dispose()

            AddLogText("005 - OK")

            '６）レスポンスデータ取得
            '----------------------------------------------------------------------------------------------------
            ResText = System.Text.Encoding.UTF8.GetString(ResByte)

            If ResText.Length < 100 Then
                AddLogText("006 - OK:" & ResText)
            Else
                AddLogText("006 - 受信データ:" & ResText.Length & "文字")
            End If

            '７）認証データ解析
            '--------------------------------------------------------------------
            Dim RtnStr As String
            ' The parsing and the "ERROR:" and "EXCEPT:" handling are the same as in the other
            ' transports, so callers cannot tell which transport answered.
            RtnStr = ParseResponseXmlString(ResText)
            If RtnStr <> "" Then
                If RtnStr.Length < 100 Then
                    AddLogText("011 - OK :" & RtnStr)
                Else
                    AddLogText("011 - OK : 受信データ:" & RtnStr.Length & "文字")
                End If
            Else
                ' The raw reply follows the prefix, as in the other transports.
                RtnStr = "ERROR:" & ResText
                AddLogText("11 - NG : 戻り値が正常ではありません")
            End If

            WebReqWebCtl = RtnStr

        Catch ex As Exception
            AddLogText("012 - NG: " & ex.Message)
            ' In the chain this is followed only by the socket transport.
            WebReqWebCtl = "EXCEPT:" & ex.Message

        Finally

        End Try

    End Function
    ''' <summary>
    ''' Transport 4. It writes a minimal HTTP/1.1 POST by hand over a TCP socket to port 80 of the
    ''' first address DNS returns. It reads until the server closes the connection and extracts the
    ''' payload from the full reply, headers included.
    ''' </summary>
    Function WebReqSocket(ByVal vDomain As String, ByVal vRootCmd As String, ByVal vCmd As String, ByVal vPrm As String) As String

        '********************************************************************************************************************************************
        'リクエスト文を生成
        '********************************************************************************************************************************************

        AddLogText("[8]-認証サーバー接続確認(Socket経由)---------------------------------")

        AddLogText("001 - OK")

        Try

            Dim URL_DOMAIN As String = vDomain
            ' No separator is inserted here, so the root path must carry its own trailing slash.
            ' Example: "/svc/" + "ActiCode" gives "/svc/ActiCode".
            Dim REQ_PATH As String = vRootCmd + vCmd
            Const RTN_CD As String = vbCrLf
            Dim request As String
            Dim requestHeader As String

            ' Each header line ends with CRLF, and the bare CRLF below ends the header block, as
            ' HTTP requires.
            request = "POST " & REQ_PATH & " HTTP/1.1" & RTN_CD
            request += "Host: " & URL_DOMAIN & RTN_CD
            request += "Content-Type:application/x-www-form-urlencoded" & RTN_CD
            ' Content-Length is the UTF-8 byte count of vPrm. That equals its character count
            ' because the body is already URL-encoded ASCII.
            request += "Content-Length: " & System.Text.Encoding.GetEncoding("UTF-8").GetBytes(vPrm).Length & RTN_CD
            request += "Connection: Close" & RTN_CD
            request += RTN_CD
            ' The copy is taken before the body is appended, so the log below records the headers
            ' but not the parameter values.
            requestHeader = request
            ' With an empty vPrm, only the headers are sent, with a declared length of zero.
            If vPrm <> "" Then
                request += vPrm & RTN_CD
                request += RTN_CD
            End If

            '********************************************************************************************************************************************
            '送信データをバイト型配列に変換
            '********************************************************************************************************************************************

            AddLogText("002 - OK")
            AddLogText("-Socket リクエストStart-")
            AddLogText(requestHeader)
            AddLogText("-Socket リクエストEnd-")

            Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")
            ' The whole request, headers and body, is encoded once and sent in a single Send call.
            Dim sendBytes As Byte() = enc.GetBytes(request)

            AddLogText("003 - OK")

            '********************************************************************************************************************************************
            'IPアドレス、ポート番号、ソケット作成
            '********************************************************************************************************************************************
            Dim addr As System.Net.IPAddress = _
                System.Net.Dns.GetHostAddresses(URL_DOMAIN)(0)
            ' Only the first address from DNS is used, on fixed port 80. No other address is tried
            ' if the connection fails.
            Dim ipEnd As New System.Net.IPEndPoint(addr, 80)

            '********************************************************************************************************************************************
            'IPエンドポイントに接続
            '********************************************************************************************************************************************
            AddLogText("004 - OK")

            ' The socket is created for IPv4, so an IPv6 first address fails in Connect and ends
            ' as "EXCEPT:".
            Dim socket As New System.Net.Sockets.Socket( _
                System.Net.Sockets.AddressFamily.InterNetwork, _
                System.Net.Sockets.SocketType.Stream, _
                System.Net.Sockets.ProtocolType.Tcp)

            AddLogText("005 - OK")

            ' Connect blocks until the TCP connection is made or an exception is raised.
            socket.Connect(ipEnd)

            '********************************************************************************************************************************************
            '４）リクエストデータを送信する
            '********************************************************************************************************************************************
            AddLogText("006 - OK")

            socket.Send(sendBytes, sendBytes.Length, System.Net.Sockets.SocketFlags.None)

            '********************************************************************************************************************************************
            '５）レスポンスデータを受信する
            '********************************************************************************************************************************************
            AddLogText("007 - OK")

            ' Replies are read in blocks of 1024 bytes into a growing MemoryStream, so a reply of
            ' any size is kept whole.
            Dim resBuffer As Byte() = New Byte(1023) {}
            Dim ms As New System.IO.MemoryStream
            Dim resSize As Integer

            ' Receive returns 0 only when the server closes its side. The "Connection: Close"
            ' header asks it to do that after replying, which ends this loop.
            While True
                'データを受信する
                resSize = socket.Receive(resBuffer, resBuffer.Length, System.Net.Sockets.SocketFlags.None)
                '受信したデータの大きさが0なら受信終了
                If resSize = 0 Then
                    Exit While
                End If
                '受信したデータを蓄積する
                ms.Write(resBuffer, 0, resSize)
            End While

            AddLogText("008 - OK")

            '********************************************************************************************************************************************
            'Streamを閉じる
            'MemoryStreamを閉じる
            '********************************************************************************************************************************************
            Dim s As String

            ' GetBuffer can be larger than the data written, so only ms.Length bytes are decoded.
            ' The text includes the status line and headers, which the parser skips by searching
            ' for its markers.
            s = enc.GetString(ms.GetBuffer(), 0, CInt(ms.Length))
            ms.Close()

            AddLogText("009 - OK")

            '********************************************************************************************************************************************
            'データの送受信を終了する
            'ソケットを閉じる
            '********************************************************************************************************************************************
            socket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
            ' The socket is closed only on the success path. An exception earlier skips Shutdown
            ' and Close.
            socket.Close()

            AddLogText("010 - OK")

            ' 受信データ
            '------------------------------------------------------------------------------------------------------------------------------------------
            AddLogText("-Socket レスポンスStart-")

            If s.Length < 100 Then
                AddLogText(s)
            Else
                AddLogText("受信データ:" & s.Length & "文字")
            End If

            AddLogText("-Socket レスポンスEnd-")

            Dim RtnStr As String
            ' The headers stay in the text, but the parser only looks for the opening element
            ' marker and "</string>", so the extracted payload is the same as from the other
            ' transports.
            RtnStr = ParseResponseXmlString(s)
            If RtnStr <> "" Then
                If RtnStr.Length < 100 Then
                    AddLogText("011 - OK :" & RtnStr)
                Else
                    AddLogText("011 - OK : 受信データ:" & RtnStr.Length & "文字")
                End If
            Else
                ' The raw text here also holds the HTTP status line and headers.
                RtnStr = "ERROR:" & s
                AddLogText("11 - NG : 戻り値が正常ではありません")
            End If

            WebReqSocket = RtnStr

        Catch ex As Exception
            AddLogText("012 - NG:" & ex.Message)
            ' This is the last transport. If it also fails, the caller returns its fixed "cannot
            ' connect" message.
            WebReqSocket = "EXCEPT:" & ex.Message

        Finally

        End Try
    End Function


    '------------------------------------------------------------------------------
    ' レスポンスXml解析メソッド
    ' レスポンス XmlStringを解析、更新ファイルリストおよび公開キーを返す。
    ' <string xmlns="http://tempuri.org/">XMLデータ</string>
    '------------------------------------------------------------------------------
    Function ParseResponseXmlString(ByVal resdata As String) As String

        ' XMLデータの先頭部分のインデックスを調べる
        Dim startIndex As Integer
        Dim EndP1 As String
        EndP1 = "http://tempuri.org/"">"
        ' The payload starts just after the namespace text followed by the closing quote and ">".
        ' The marker length is added so the marker itself is not included.
        startIndex = resdata.IndexOf(EndP1) + _
                     EndP1.Length
        ' 終了位置のタグのインデックスを調べる
        Dim endIndex As Integer
        ' The search for the closing tag starts from startIndex, so an earlier "</string>" in the
        ' reply is not matched.
        endIndex = resdata.IndexOf("</string>", _
                                   startIndex)
        Dim xmlString As String = ""

        ' Example: for "<string xmlns=…>abc</string>", the slice between the two indexes is "abc".
        If startIndex > -1 And endIndex > -1 Then
            ' 取り出すXMLの要素を返す
            xmlString = resdata.Substring(startIndex, endIndex - startIndex)
        End If
        ' An empty string is the signal every transport uses to replace the result with "ERROR:"
        ' plus the raw reply.
        ParseResponseXmlString = xmlString

    End Function

    ''' <summary>
    ''' Each message gets its own timestamp line. The file is opened in append mode and closed on
    ''' every call, so lines from earlier runs are kept and each line is written out before the next
    ''' step.
    ''' </summary>
    Private Sub AddLogText(ByVal msg As String)
        Dim logPath As String = _
            Path.Combine(Application.StartupPath, "YtLog.txt")
        ' Code page 932 is Shift-JIS, which the Japanese log messages are written in.
        Dim sw As New StreamWriter(logPath, _
            True, System.Text.Encoding.GetEncoding(932))
        sw.WriteLine("[" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "] " & msg)
        ' Closing after each line means a crash later in a transport still leaves the markers up
        ' to that point in the file.
        sw.Close()

    End Sub

    Private Sub YtLogDelete()
        Dim logPath As String = _
            Path.Combine(Application.StartupPath, "YtLog.txt")
        If File.Exists(logPath) Then
        End If
    End Sub
End Module
