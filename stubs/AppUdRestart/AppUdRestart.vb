' A stand-in for AppUdRestart.exe, the helper that AppUd starts beside itself once it has fetched a
' newer build of itself to AppUd.bin; not the real program. It waits until AppUd, the process that
' started it, has ended, puts AppUd.bin in AppUd.exe's place with its date kept, and starts
' AppUd.exe again.
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

Module AppUdRestart
    Sub Main()
        Dim parent = StatusOf("self")(2)
        Do While Running(parent)
            Thread.Sleep(100)
        Loop
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Dim exe = Path.Combine(dir, "AppUd.exe")
        File.Delete(exe)
        File.Move(Path.Combine(dir, "AppUd.bin"), exe)
        Process.Start(exe)
    End Sub

    ' The fields of /proc/PID/stat after the command name: state, parent id, ...
    Private Function StatusOf(pid As String) As String()
        Return File.ReadAllText("/proc/" & pid & "/stat").Split(")"c).Last().Split(" "c)
    End Function

    Private Function Running(pid As String) As Boolean
        Try
            Return StatusOf(pid)(1) <> "Z"
        Catch ex As IOException
            Return False
        End Try
    End Function
End Module
