' A stand-in for the update web service (WebUpdater.asmx) that AppUd calls; not the real service.
' It listens on 127.0.0.1 port 80 and answers each method as AppUd parses it, from a data folder:
'   ClientBin/AppUd.bin                         a newer build of the updater itself
'   <AppTag>/<Version>/Release.xml              what files can't tell (see example/)
'   <AppTag>/<Version>/<DstNo>/<Path>/<File>    the files to deliver
' Start: mono WebUpdater.exe DATAFOLDER. Each request is written to standard output.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml

''' <summary>
''' Answers HTTP requests one at a time in an endless loop. The last URL segment picks the method,
''' and the form-encoded body supplies its arguments. Any exception becomes an "ERROR:" answer, so a
''' missing Release.xml or an empty version list reaches AppUd as error text rather than as a failed
''' request. Every answer has &lt; and &gt; escaped and is wrapped in one string element. Versions
''' are sorted as System.Version values, so a folder name that does not parse as one makes each
''' method that lists versions fail. Only the data folder carries over between requests, so files a
''' test changes count at once.
''' </summary>
Module WebUpdater
    Private DataDir As String

    Sub Main(args As String())
        DataDir = Path.GetFullPath(args(0))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:80/")
        listener.Start()
        Console.WriteLine("listening on http://127.0.0.1/ with data in " & DataDir)
        Do
            Dim ctx = listener.GetContext()
            Dim answer As String
            Try
                answer = Reply(ctx.Request)
            Catch ex As Exception
                answer = "ERROR:" & ex.Message
            End Try
            Dim body = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
                "<string xmlns=""http://tempuri.org/"">" & answer.Replace("<", "&lt;").Replace(">", "&gt;") & "</string>")
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Reply(req As HttpListenerRequest) As String
        Dim method = req.Url.Segments.Last()
        Dim form As NameValueCollection
        Using reader As New StreamReader(req.InputStream)
            form = HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
        Console.WriteLine(method & " " & form.ToString())
        Console.Out.Flush()
        Dim tag = form("vAppTag"), version = form("vAppVersion"), filePath = form("vPath")
        Select Case method
            Case "HelloWorld"
                Return "Hello World"
            Case "getUpdateClientBinData"
                Dim bin As New FileInfo(Path.Combine(DataDir, "ClientBin", "AppUd.bin"))
                If Not bin.Exists Then Return "ERROR:no ClientBin/AppUd.bin"
                Return Stamp(bin.LastWriteTime)
            Case "getFileDataFromTagBase64AppUd"
                Return Convert.ToBase64String(File.ReadAllBytes(Path.Combine(DataDir, filePath.Replace("\", "/"))))
            Case "getUpdateProjectDataVer2"
                Dim newest = Versions(tag).Last()
                Dim release = ReleaseOf(tag, newest)
                Dim answer = newest & ":::" & release.GetAttribute("Date")
                If release.GetAttribute("Link") <> "" Then answer &= ":::LinkOpen:::" & release.GetAttribute("Link")
                Return answer
            Case "getUpdateProjectDataVerHistory"
                Return String.Join(":::", Versions(tag))
            Case "getUpdateXmlData"
                Return FileList(tag, Versions(tag).Last())
            Case "getUpdateXmlData2"
                Return FileList(tag, version)
            Case "getFileDataFromTagBase64", "getFileDataFromTagBase64DiffMode"
                Return Convert.ToBase64String(File.ReadAllBytes(FileOf(tag, version, filePath)))
            Case "getFileDataFromTagBase64Split"
                Dim bytes = File.ReadAllBytes(FileOf(tag, version, filePath))
                Dim offset = CInt(form("vOffset"))
                Return Convert.ToBase64String(bytes, offset, Math.Min(CInt(form("vDLsize")), bytes.Length - offset))
        End Select
        Return "ERROR:no method " & method
    End Function

    Private Function Stamp(time As DateTime) As String
        Return time.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ' The version folders of an app tag, oldest first.
    Private Function Versions(tag As String) As String()
        Return Directory.GetDirectories(Path.Combine(DataDir, tag)).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(v) New Version(v)).ToArray()
    End Function

    Private Function ReleaseOf(tag As String, version As String) As XmlElement
        Dim doc As New XmlDocument()
        doc.Load(Path.Combine(DataDir, tag, version, "Release.xml"))
        Return doc.DocumentElement
    End Function

    ' A delivered file by DstNo\Path\Filename; without a version, the newest one's.
    Private Function FileOf(tag As String, version As String, filePath As String) As String
        Return Path.Combine(DataDir, tag, If(version, Versions(tag).Last()), filePath.Replace("\", "/"))
    End Function

    Private Function FileList(tag As String, version As String) As String
        Dim release = ReleaseOf(tag, version)
        Dim doc As New XmlDocument()
        Dim root = doc.AppendChild(doc.CreateElement("UpdateData"))
        Dim dsts = root.AppendChild(doc.CreateElement("InstallPathReg"))
        Dim head = root.AppendChild(doc.CreateElement("FileListHedder"))
        Dim body = root.AppendChild(doc.CreateElement("FileListBody"))
        head.AppendChild(doc.CreateElement("UseSplitLimit")).InnerText = If(release.GetAttribute("SplitLimit") = "", "false", "true")
        head.AppendChild(doc.CreateElement("SplitLimit")).InnerText = Val(release.GetAttribute("SplitLimit")).ToString()
        For Each dst As XmlElement In release.SelectNodes("Dst")
            Dim no = dst.GetAttribute("No")
            AddData(dsts, "No", no, "Path", dst.GetAttribute("Path"), "PathType", dst.GetAttribute("PathType"))
            Dim dstDir = Path.Combine(DataDir, tag, version, no)
            If Not Directory.Exists(dstDir) Then Continue For
            For Each f In Directory.GetFiles(dstDir, "*", SearchOption.AllDirectories)
                Dim info As New FileInfo(f)
                Dim name = f.Substring(dstDir.Length + 1)
                Dim fileSetting = TryCast(release.SelectSingleNode("File[@Name='" & no & "/" & name & "']"), XmlElement)
                Dim overwrite = If(fileSetting Is Nothing, release.GetAttribute("Overwrite"), fileSetting.GetAttribute("Overwrite"))
                AddData(body, "Filename", info.Name, "Path", Path.GetDirectoryName(name).Replace("/", "\"),
                        "CreationTime", Stamp(info.CreationTime), "LastWriteTime", Stamp(info.LastWriteTime),
                        "Overwrite", If(overwrite = "", "2", overwrite), "Regist", "0", "Size", info.Length.ToString(),
                        "Version", version, "DstNo", no)
            Next
        Next
        Return doc.OuterXml
    End Function

    Private Sub AddData(parent As XmlNode, ParamArray nameValues As String())
        Dim data = parent.AppendChild(parent.OwnerDocument.CreateElement("Data"))
        For i = 0 To nameValues.Length - 1 Step 2
            DirectCast(data, XmlElement).SetAttribute(nameValues(i), nameValues(i + 1))
        Next
    End Sub
End Module
