Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built AppUd.exe under mono from a folder of its own, as its users start it, with HOME
''' in a test folder, and reads what it shows through xdotool and xclip on the X display. The
''' update service stand-in serves the test's data folder on port 80.
''' </summary>
Public Class AppUdRun
    Implements IDisposable

    Public Shared ReadOnly RepoDir As String = FindRepo(AppContext.BaseDirectory)
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "appud-test-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AppDir As String = Path.Combine(Root, "app")
    Public ReadOnly HomeDir As String = Path.Combine(Root, "home")
    Public ReadOnly DataDir As String = Path.Combine(Root, "data")
    ''' <summary>Comes first on AppUd's PATH, for programs that a test puts in place.</summary>
    Public ReadOnly BinDir As String = Path.Combine(Root, "bin")
    Public Proc As Process
    Private Service As Process
    Private ReadOnly Errors As New StringBuilder()
    Private ReadOnly ServiceLines As New List(Of String)

    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Sub New()
        Directory.CreateDirectory(HomeDir)
        Directory.CreateDirectory(BinDir)
        CopyDir(Built("src"), AppDir)
        File.Delete(Path.Combine(AppDir, "YtLog.txt"))
        For Each name In {"AppUdIni.xml", "AppUdEnc.bin"}
            File.Copy(Path.Combine(RepoDir, "src", name), Path.Combine(AppDir, name), True)
        Next
    End Sub

    Private Shared Function FindRepo(dir As String) As String
        Do Until File.Exists(Path.Combine(dir, "src", "AppUd.vbproj"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    ''' <summary>The output folder of a project of the repository, built as this test project is.</summary>
    Public Shared Function Built(projectDir As String) As String
        Return Path.Combine(RepoDir, projectDir, "bin", GetType(AppUdRun).Assembly.GetCustomAttribute(Of AssemblyConfigurationAttribute)().Configuration, "net48")
    End Function

    Public Shared Sub CopyDir(src As String, dst As String)
        Directory.CreateDirectory(dst)
        For Each f In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dst, Path.GetFileName(f)), True)
        Next
        For Each d In Directory.GetDirectories(src)
            CopyDir(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
    End Sub

    Public ReadOnly Property IniPath As String
        Get
            Return Path.Combine(AppDir, "AppUdIni.xml")
        End Get
    End Property

    Public Function Ini(xpath As String) As String
        Dim doc As New XmlDocument()
        doc.Load(IniPath)
        Return doc.SelectSingleNode(xpath).InnerText
    End Function

    Public Sub SetIni(xpath As String, value As String)
        Dim doc As New XmlDocument()
        doc.Load(IniPath)
        doc.SelectSingleNode(xpath).InnerText = value
        doc.Save(IniPath)
    End Sub

    Public Function Log() As String
        Dim p = Path.Combine(AppDir, "YtLog.txt")
        Return If(File.Exists(p), File.ReadAllText(p, Encoding.GetEncoding(932)), "")
    End Function

    ''' <summary>Where the sample application's files land: [LocalApplicationData]\SampleApp.</summary>
    Public ReadOnly Property SampleAppDir As String
        Get
            Return Path.Combine(HomeDir, ".local", "share", "SampleApp")
        End Get
    End Property

    ''' <summary>Writes a file, with its folders and its time.</summary>
    Public Shared Sub WriteFile(p As String, content As Byte(), time As String)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllBytes(p, content)
        File.SetLastWriteTime(p, DateTime.Parse(time))
    End Sub

    Public Shared Sub WriteFile(p As String, content As String, time As String)
        WriteFile(p, Encoding.UTF8.GetBytes(content), time)
    End Sub

    ''' <summary>Writes a file under the update service's data folder, with its time.</summary>
    Public Sub Deliver(name As String, content As Byte(), Optional time As String = "2026/12/01 08:00:00")
        WriteFile(Path.Combine(DataDir, name), content, time)
    End Sub

    Public Sub Deliver(name As String, content As String, Optional time As String = "2026/12/01 08:00:00")
        WriteFile(Path.Combine(DataDir, name), content, time)
    End Sub

    Public Shared Sub WriteScript(p As String, body As String)
        File.WriteAllText(p, "#!/bin/sh" & vbLf & body & vbLf)
        File.SetUnixFileMode(p, CType(&O755, UnixFileMode))
    End Sub

    ''' <summary>Starts the update service stand-in on port 80 with the data folder.</summary>
    Public Sub StartService()
        Dim psi As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
        psi.ArgumentList.Add(Path.Combine(Built(Path.Combine("stubs", "WebUpdater")), "WebUpdater.exe"))
        psi.ArgumentList.Add(DataDir)
        Service = Process.Start(psi)
        AddHandler Service.OutputDataReceived, Sub(s, e)
                                                   SyncLock ServiceLines
                                                       If e.Data IsNot Nothing Then ServiceLines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        Service.BeginOutputReadLine()
        Dim limit = DateTime.Now.AddSeconds(30)
        Do Until Requests().StartsWith("listening")
            Assert.True(DateTime.Now < limit, "the update service did not start")
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>What the update service was asked, a line a request.</summary>
    Public Function Requests() As String
        SyncLock ServiceLines
            Return String.Join(vbLf, ServiceLines)
        End SyncLock
    End Function

    Public Sub Start(ParamArray args As String())
        Dim psi As New ProcessStartInfo("mono") With {.WorkingDirectory = AppDir, .RedirectStandardError = True}
        psi.ArgumentList.Add(Path.Combine(AppDir, "AppUd.exe"))
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        psi.Environment("HOME") = HomeDir
        psi.Environment("MONO_IOMAP") = "all"
        psi.Environment("PATH") = BinDir & ":" & Environment.GetEnvironmentVariable("PATH")
        Proc = Process.Start(psi)
        AddHandler Proc.ErrorDataReceived, Sub(s, e) Errors.AppendLine(e.Data)
        Proc.BeginErrorReadLine()
    End Sub

    ''' <summary>Starts AppUd, ends its countdown with 終了する once it shows, and waits for AppUd to end.</summary>
    Public Sub StartAndEndTheCountdown(ParamArray args As String())
        Start(args)
        Click(WaitWindow("終了する"))
        WaitExit()
    End Sub

    Public Shared Function Tool(file As String, ParamArray args As String()) As String
        Dim psi As New ProcessStartInfo(file) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        Using p = Process.Start(psi)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>The X window (id, width and height) whose name is the given text, from one listing.</summary>
    Public Shared Function FindWindow(name As String) As Match
        Return Regex.Match(Tool("xwininfo", "-root", "-tree"), "(0x[0-9a-f]+) """ & Regex.Escape(name) & """: \(.*\)\s+(\d+)x(\d+)")
    End Function

    ''' <summary>The id of the X window whose name is the given text, once one shows within the time.</summary>
    Public Function WaitWindow(name As String, Optional seconds As Integer = 60) As String
        Dim limit = DateTime.Now.AddSeconds(seconds)
        Do
            Dim found = FindWindow(name)
            If found.Success Then Return found.Groups(1).Value
            Assert.True(DateTime.Now < limit, "no window named " & name & vbLf & Log() & Errors.ToString())
            Thread.Sleep(300)
        Loop
    End Function

    ''' <summary>The text of a message box, copied with Ctrl+C as on Windows.</summary>
    Public Function MessageText(id As String) As String
        Tool("xdotool", "key", "--window", id, "ctrl+c")
        Thread.Sleep(300)
        Return Tool("timeout", "5", "xclip", "-o", "-selection", "clipboard")
    End Function

    Public Sub Answer(id As String)
        Tool("xdotool", "key", "--window", id, "Return")
    End Sub

    Public Sub Click(id As String)
        Tool("xdotool", "mousemove", "--window", id, "4", "4", "click", "1")
    End Sub

    Public Sub WaitExit(Optional seconds As Integer = 60)
        Assert.True(Proc.WaitForExit(seconds * 1000), "AppUd did not end" & vbLf & Log() & Errors.ToString())
        Thread.Sleep(500) ' lets the update service's last lines arrive
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In {Proc, Service}
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill(True) : p.WaitForExit()
        Next
        Directory.Delete(Root, True)
    End Sub
End Class
