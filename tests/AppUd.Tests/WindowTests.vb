Imports System.IO
Imports System.Threading
Imports Xunit

Public Class WindowTests

    <Fact>
    Public Sub CancelDuringUpdateStopsItBeforeAnythingIsCopied()
        Using run As New AppUdRun()
            ' SplitLimit 1024 forces the 300000-byte file to arrive in many split requests, which
            ' keeps the update busy long enough to cancel it.
            UpdateTests.Release(run, "1.1.0", "SplitLimit=""1024""")
            run.Deliver("SampleApp/1.1.0/1/big.bin", New Byte(299999) {})
            run.Deliver("SampleApp/1.1.0/1/small.txt", "small")
            run.StartService()

            run.Start()
            Dim cancel = run.WaitWindow("中止")
            Dim limit = DateTime.Now.AddSeconds(60)
            ' Polls every 50 ms, for up to 60 seconds, until a split-download request reaches the
            ' service, so the cancel lands mid-download.
            Do Until run.Requests().Contains("getFileDataFromTagBase64Split") OrElse DateTime.Now > limit
                Thread.Sleep(50)
            Loop
            run.Click(cancel)
            run.WaitExit()

            Assert.Contains("キャンセルボタンが押された為処理を中断しました", run.Log())
            ' Neither the app folder nor the ini version changed, so nothing was copied.
            Assert.False(Directory.Exists(run.SampleAppDir))
            Assert.Equal("1.0.0", run.Ini("//UpdateSetting/AppVersion"))
        End Using
    End Sub

    <Fact>
    Public Sub DetailButtonTogglesTheLogAndEndButtonEndsTheCountdown()
        Using run As New AppUdRun()
            UpdateTests.Release(run, "1.1.0")
            run.Deliver("SampleApp/1.1.0/1/new.txt", "new")
            run.StartService()

            run.Start()
            Dim endButton = run.WaitWindow("終了する")
            ' Group 3 of the window match is taken as its height; showing details must add over
            ' 100, and hiding them must restore it exactly.
            Dim height = CInt(AppUdRun.FindWindow("更新中").Groups(3).Value)
            run.Click(run.WaitWindow("▼"))
            run.WaitWindow("詳細非表示", 10)
            Assert.True(CInt(AppUdRun.FindWindow("更新中").Groups(3).Value) > height + 100)
            run.Click(run.WaitWindow("▲", 10))
            run.WaitWindow("詳細表示", 10)
            Assert.Equal(height, CInt(AppUdRun.FindWindow("更新中").Groups(3).Value))
            ' Uses the end button found before the toggling; exit is expected within 10 seconds.
            run.Click(endButton)
            run.WaitExit(10)
        End Using
    End Sub
End Class
