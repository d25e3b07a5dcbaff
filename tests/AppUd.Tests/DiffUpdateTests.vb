Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Covers the DIFF update mode, where each version newer than the installed one is applied in turn.
''' It also covers a setup program that is delivered and run, and a release link that is opened once
''' the check is over.
''' </summary>
Public Class DiffUpdateTests

    <Fact>
    Public Sub DiffUpdateAppliesEachNewerVersionInTurn()
        Using run As New AppUdRun()
            run.SetIni("//InitialSetting/UpdChkUpdateMode", "DIFF")
            For Each version In {"1.0.0", "1.1.0", "1.3.0"}
                ' Overwrite="0" makes each version's a.txt replace the one before it, whatever its
                ' time; UpdateTests relies on the same attribute.
                UpdateTests.Release(run, version, "Overwrite=""0""")
                run.Deliver("SampleApp/" & version & "/1/a.txt", version)
            Next
            run.Deliver("SampleApp/1.1.0/1/b.txt", "1.1.0")
            ' 1.2.0 gets a folder but no Release.xml, so the service answers its file list with an
            ' error, and AppUd is expected to skip that version for lack of destination
            ' information.
            run.Deliver("SampleApp/1.2.0/1/c.txt", "1.2.0")
            run.StartService()

            run.StartAndEndTheCountdown()

            Dim local = run.SampleAppDir
            Assert.Equal("1.3.0", File.ReadAllText(Path.Combine(local, "a.txt")))
            Assert.Equal("1.1.0", File.ReadAllText(Path.Combine(local, "b.txt")))
            Assert.False(File.Exists(Path.Combine(local, "c.txt")))
            Assert.Contains("指定保存先情報が無いのでスキップします", run.Log())
            ' The installed version is 1.0.0, so only the versions after it are fetched.
            Assert.DoesNotContain("vAppVersion=1.0.0", run.Requests())
            ' The files of 1.1.0 and 1.3.0 land, but because 1.2.0 was skipped the recorded
            ' version stays at 1.0.0, so the next run tries again from there.
            Assert.Equal("1.0.0", run.Ini("//UpdateSetting/AppVersion"))

            ' 1.2.0 is tried again once it is there; an empty file, whose download fails, keeps the version again
            UpdateTests.Release(run, "1.2.0", "Overwrite=""0""")
            ' An empty file gets an empty answer, which AppUd reads as a failed download; 1.2.0's
            ' c.txt still lands, but the version is again not recorded.
            run.Deliver("SampleApp/1.2.0/1/empty.txt", "")
            run.StartAndEndTheCountdown()
            Assert.Equal("1.2.0", File.ReadAllText(Path.Combine(local, "c.txt")))
            Assert.Equal("1.0.0", run.Ini("//UpdateSetting/AppVersion"))

            File.Delete(Path.Combine(run.DataDir, "SampleApp", "1.2.0", "1", "empty.txt"))
            ' With nothing failing, the third run applies 1.1.0 through 1.3.0 and finally records
            ' 1.3.0.
            run.StartAndEndTheCountdown()
            Assert.Equal("1.3.0", File.ReadAllText(Path.Combine(local, "a.txt")))
            Assert.Equal("1.3.0", run.Ini("//UpdateSetting/AppVersion"))
        End Using
    End Sub

    <Fact>
    Public Sub ProgramOfTheUpdateRunsAndTheUpdateWaitsForIt()
        Using run As New AppUdRun()
            ' PathType 2 under destination 2 marks setup.exe as a program for AppUd to run; its
            ' bytes are a built test program, and the shown code confirms it ran only through a
            ' file it leaves under HOME.
            UpdateTests.Release(run, "1.1.0", "", "<Dst No=""2"" PathType=""2"" Path=""setup.exe"" />")
            run.Deliver("SampleApp/1.1.0/2/setup.exe", File.ReadAllBytes(Path.Combine(AppUdRun.Built("tests/SetupProgram"), "SetupProgram.exe")))
            run.StartService()

            run.StartAndEndTheCountdown()

            Dim ran = Path.Combine(run.HomeDir, "setup-ran.txt")
            Assert.True(File.Exists(ran), run.Log())
            ' The program's recorded time must not be later than the time AppUd stored for the
            ' finished check, which shows the check waited for the program.
            Assert.True(DateTime.Parse(File.ReadAllText(ran)) <= DateTime.Parse(run.Ini("//UpdateSetting/AppLastUpdateChk")))
        End Using
    End Sub

    <Fact>
    Public Sub LinkIsOpenedOnceTheCheckIsDone()
        Using run As New AppUdRun()
            run.SetIni("//UpdateSetting/AppVersion", "1.1.0")
            run.SetIni("//UpdateSetting/AppLastUpdate", UpdateTests.Released)
            ' The Link attribute makes the service append a LinkOpen part to its version answer.
            UpdateTests.Release(run, "1.1.0", "Link=""http://localhost/news""")
            Dim opened = Path.Combine(run.Root, "opened.txt")
            ' An xdg-open script placed first on PATH records the address it is given instead of
            ' opening it.
            AppUdRun.WriteScript(Path.Combine(run.BinDir, "xdg-open"), "echo ""$@"" > """ & opened & """")
            run.StartService()

            run.Start()
            run.WaitExit()

            ' The script may still be running when AppUd ends.
            Thread.Sleep(1000)
            Assert.Equal("http://localhost/news", File.ReadAllText(opened).Trim())
        End Using
    End Sub
End Class
