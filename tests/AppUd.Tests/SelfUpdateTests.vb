Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Checks that AppUd replaces itself with a newer build that the service offers. It also checks
''' that the restarted updater then finishes the normal check without fetching itself again.
''' </summary>
Public Class SelfUpdateTests

    <Fact>
    Public Sub NewerUpdaterBuildTakesAppUdsPlaceAndTheRestartedOneGoesOn()
        Using run As New AppUdRun()
            Dim exe = Path.Combine(run.AppDir, "AppUd.exe")
            ' One extra zero byte makes the build differ from the running exe while it still runs;
            ' its later time marks it as newer.
            Dim build = File.ReadAllBytes(exe).Concat({CByte(0)}).ToArray()
            run.Deliver("ClientBin/AppUd.bin", build, "2030/01/01 10:00:00")
            run.SetIni("//UpdateSetting/AppVersion", "1.1.0")
            run.SetIni("//UpdateSetting/AppLastUpdate", UpdateTests.Released)
            UpdateTests.Release(run, "1.1.0")
            run.StartService()

            run.Start()
            run.WaitExit()
            Dim limit = DateTime.Now.AddSeconds(60)
            ' The restarted AppUd is not the process the test started, so the test can only wait
            ' for its log line.
            Do Until run.Log().Contains("最新バージョンなので更新する必要はありません")
                Assert.True(DateTime.Now < limit, run.Requests())
                Thread.Sleep(300)
            Loop

            Assert.Equal(build, File.ReadAllBytes(exe))
            Assert.Equal(DateTime.Parse("2030/01/01 10:00:00"), File.GetLastWriteTime(exe))
            ' Exactly one fetch shows that the restarted build, carrying the delivered time, did
            ' not take itself for outdated.
            Assert.Equal(1, run.Requests().Split("getFileDataFromTagBase64AppUd").Length - 1)
        End Using
    End Sub
End Class
