Imports System.IO
Imports Xunit

''' <summary>
''' Covers two ways a start stops with a message box: a missing settings file and an unreachable
''' server.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub WithoutSettingsFileItSaysSoAndWritesNothing()
        Using run As New AppUdRun()
            File.Delete(run.IniPath)
            ' Snapshots the folder so the test can prove nothing was written there.
            Dim before = Directory.GetFiles(run.AppDir)
            run.Start()
            Dim box = run.WaitWindow("アップデート")
            Assert.Contains("アップデート設定ファイルがありません。処理を中断します。", run.MessageText(box))
            run.Answer(box)
            run.WaitExit()
            Assert.Equal(before, Directory.GetFiles(run.AppDir))
            Assert.False(Directory.Exists(Path.Combine(run.HomeDir, ".local", "share", "AppUdData")))
        End Using
    End Sub

    <Fact>
    Public Sub WithNoServerItShowsErrorMessageFromSettings()
        Using run As New AppUdRun()
            run.Start()
            ' No service is started, so the connection fails after the progress window has shown.
            run.WaitWindow("更新中")
            Dim box = run.WaitWindow("アップデート")
            Assert.Contains("アップデートサーバーに接続できませんでした。" & vbCrLf & "ネットワークの接続を確認してください。", run.MessageText(box))
            run.Answer(box)
            run.WaitExit()
        End Using
    End Sub
End Class
