Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built AppUd.exe under mono from a folder of its own, as its users start it, with HOME
''' in a test folder, and reads what it shows through xdotool and xclip on the X display.
''' </summary>
Public Class AppUdRun
    Implements IDisposable

    Public Shared ReadOnly RepoDir As String = FindRepo(AppContext.BaseDirectory)
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "appud-test-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AppDir As String = Path.Combine(Root, "app")
    Public ReadOnly HomeDir As String = Path.Combine(Root, "home")
    Public Proc As Process

    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Sub New()
        Directory.CreateDirectory(HomeDir)
        CopyDir(Path.Combine(RepoDir, "src", "bin", GetType(AppUdRun).Assembly.GetCustomAttribute(Of AssemblyConfigurationAttribute)().Configuration, "net48"), AppDir)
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

    Public Sub Start(ParamArray args As String())
        Dim psi As New ProcessStartInfo("mono") With {.WorkingDirectory = AppDir}
        psi.ArgumentList.Add(Path.Combine(AppDir, "AppUd.exe"))
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        psi.Environment("HOME") = HomeDir
        psi.Environment("MONO_IOMAP") = "all"
        Proc = Process.Start(psi)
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

    ''' <summary>The X window whose name is the given text, once one shows within the time.</summary>
    Public Function WaitWindow(name As String, Optional seconds As Integer = 60) As String
        Dim limit = DateTime.Now.AddSeconds(seconds)
        Do
            For Each id In Tool("xdotool", "search", "--name", ".").Split(ControlChars.Lf, StringSplitOptions.RemoveEmptyEntries)
                If Tool("xdotool", "getwindowname", id).TrimEnd(ControlChars.Lf) = name Then Return id
            Next
            Assert.True(DateTime.Now < limit, "no window named " & name & vbLf & Log())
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
        Assert.True(Proc.WaitForExit(seconds * 1000), "AppUd did not end" & vbLf & Log())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Proc IsNot Nothing AndAlso Not Proc.HasExited Then Proc.Kill(True)
        Directory.Delete(Root, True)
    End Sub
End Class
