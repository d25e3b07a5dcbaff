Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Covers full updates: overwrite rules, a destination read from the registry, the countdown,
''' failures that keep the old version, no update when nothing is newer, split downloads and
''' starting the application.
''' </summary>
Public Class UpdateTests

    ''' <summary>
    ''' The date every release carries; setting AppLastUpdate to it together with AppVersion 1.1.0
    ''' makes the installed state match a 1.1.0 release.
    ''' </summary>
    Friend Const Released As String = "2026/12/01 09:00:00"

    ''' <summary>
    ''' Writes Release.xml for a version. Destination 1 is the local application data folder; the
    ''' extra attributes and inner elements are added as given, and the service reads the
    ''' destinations and File settings from them.
    ''' </summary>
    Friend Shared Sub Release(run As AppUdRun, version As String, Optional attributes As String = "", Optional inner As String = "")
        run.Deliver("SampleApp/" & version & "/Release.xml", "<Release Date=""" & Released & """ " & attributes & ">" &
                    "<Dst No=""1"" PathType=""1"" Path=""[LocalApplicationData]\SampleApp"" />" & inner & "</Release>")
    End Sub

    <Fact>
    Public Sub FullUpdateInstallsNewerVersionAtItsDestinations()
        Using run As New AppUdRun()
            Dim local = run.SampleAppDir
            Dim install = Path.Combine(run.Root, "install")
            ' Mono keeps HKEY_CURRENT_USER values under HOME's .mono/registry, so this file makes
            ' the InstallDir value that destination 2 names point at the test's install folder.
            AppUdRun.WriteFile(Path.Combine(run.HomeDir, ".mono", "registry", "CurrentUser", "software", "sampleapp", "values.xml"),
                      "<values><value name=""InstallDir"" type=""string"">" & install & "</value></values>", "2025/01/01 00:00:00")
            ' File settings give always.txt Overwrite 0 and never.txt Overwrite 1; the other files
            ' get the service's default of 2.
            Release(run, "1.1.0", "", "<Dst No=""2"" PathType=""0"" Path=""HKEY_CURRENT_USER\Software\SampleApp\InstallDir"" />" &
                    "<File Name=""1/always.txt"" Overwrite=""0"" /><File Name=""1/never.txt"" Overwrite=""1"" />")
            run.Deliver("SampleApp/1.1.0/1/docs/new.txt", "new", "2026/11/30 10:20:30")
            run.Deliver("SampleApp/1.1.0/1/always.txt", "always 2", "2020/01/01 00:00:00")
            run.Deliver("SampleApp/1.1.0/1/never.txt", "never 2")
            run.Deliver("SampleApp/1.1.0/2/newer.txt", "newer 2", "2026/01/01 00:00:00")
            ' The outcome shows what each rule does. always.txt is replaced although it is older
            ' than the local copy; never.txt is kept. Under 2, newer.txt replaces its older local
            ' copy and older.txt does not replace its newer one.
            run.Deliver("SampleApp/1.1.0/2/older.txt", "older 2", "2020/01/01 00:00:00")
            AppUdRun.WriteFile(Path.Combine(local, "always.txt"), "always 1", "2025/06/01 00:00:00")
            AppUdRun.WriteFile(Path.Combine(local, "never.txt"), "never 1", "2025/06/01 00:00:00")
            AppUdRun.WriteFile(Path.Combine(install, "newer.txt"), "newer 1", "2025/06/01 00:00:00")
            AppUdRun.WriteFile(Path.Combine(install, "older.txt"), "older 1", "2025/06/01 00:00:00")
            run.StartService()

            run.Start()
            run.WaitWindow("終了する")
            Dim countdown = Stopwatch.StartNew()
            run.WaitExit()
            ' The test never clicks, so AppUd ends by its own countdown, measured from the moment
            ' the window shows.
            Assert.InRange(countdown.Elapsed.TotalSeconds, 25, 40)

            Assert.Equal("new", File.ReadAllText(Path.Combine(local, "docs", "new.txt")))
            ' The delivered file's write time is carried over to the installed copy.
            Assert.Equal(DateTime.Parse("2026/11/30 10:20:30"), File.GetLastWriteTime(Path.Combine(local, "docs", "new.txt")))
            Assert.Equal("always 2", File.ReadAllText(Path.Combine(local, "always.txt")))
            Assert.Equal("never 1", File.ReadAllText(Path.Combine(local, "never.txt")))
            Assert.Equal("newer 2", File.ReadAllText(Path.Combine(install, "newer.txt")))
            Assert.Equal("older 1", File.ReadAllText(Path.Combine(install, "older.txt")))
            Dim log = run.Log()
            Assert.Matches("オリジナルファイルのバックアップ:[^\n]*always.txt =>[\s\S]*オリジナルファイルの更新:[^\n]*always.txt", log)
            Assert.Contains("アップデート終了", log)
            Assert.Equal("1.1.0", run.Ini("//UpdateSetting/AppVersion"))
            Assert.Equal(Released, run.Ini("//UpdateSetting/AppLastUpdate"))
            ' The last-check time is written even though the test cannot know its value.
            Assert.NotEqual("", run.Ini("//UpdateSetting/AppLastUpdateChk"))
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadOrCopyLeavesTheVersionToBeTriedAgain()
        Using run As New AppUdRun()
            ' The service's empty answer for an empty file reads as an error: setup.exe fails to download.
            Release(run, "1.1.0", "", "<Dst No=""2"" PathType=""2"" Path=""setup.exe"" />")
            run.Deliver("SampleApp/1.1.0/1/new.txt", "new")
            ' The empty setup.exe fails to download, yet new.txt is still installed and the
            ' version is left for another try.
            run.Deliver("SampleApp/1.1.0/2/setup.exe", "")
            run.StartService()

            run.StartAndEndTheCountdown()
            Assert.Contains("ダウンロードに失敗しました:setup.exe", run.Log())
            Assert.Equal("new", File.ReadAllText(Path.Combine(run.SampleAppDir, "new.txt")))
            Assert.Equal("1.0.0", run.Ini("//UpdateSetting/AppVersion"))

            ' A file stands where the folder of more.txt goes: its copy fails.
            Release(run, "1.1.0")
            run.Deliver("SampleApp/1.1.0/1/docs/more.txt", "more")
            ' A plain file named docs blocks the folder that docs/more.txt needs.
            File.WriteAllText(Path.Combine(run.SampleAppDir, "docs"), "")
            run.StartAndEndTheCountdown()
            Assert.Contains("オリジナルファイルのバックアップに失敗しました", run.Log())
            Assert.Equal("1.0.0", run.Ini("//UpdateSetting/AppVersion"))
        End Using
    End Sub

    <Fact>
    Public Sub SameVersionAndDateNeedNoUpdate()
        Using run As New AppUdRun()
            run.SetIni("//UpdateSetting/AppVersion", "1.1.0")
            run.SetIni("//UpdateSetting/AppLastUpdate", Released)
            Release(run, "1.1.0")
            run.Deliver("SampleApp/1.1.0/1/new.txt", "new")
            run.StartService()

            run.Start()
            run.WaitExit()

            Assert.Contains("最新バージョンなので更新する必要はありません", run.Log())
            ' This also rules out getUpdateXmlData2, which contains the same text.
            Assert.DoesNotContain("getUpdateXmlData", run.Requests())
            Assert.DoesNotContain("getFileData", run.Requests())
            Assert.False(Directory.Exists(run.SampleAppDir))
        End Using
    End Sub

    <Fact>
    Public Sub FileOfSplitLimitSizeComesInSlicesWhole()
        Using run As New AppUdRun()
            ' 3072 bytes from a fixed seed, split at a limit of 1024, are expected to come as
            ' three slices: offsets 0, 1024 and 2048.
            Dim content(3071) As Byte
            Call New Random(7).NextBytes(content)
            Release(run, "1.1.0", "SplitLimit=""1024""")
            run.Deliver("SampleApp/1.1.0/1/big.bin", content)
            run.StartService()

            run.StartAndEndTheCountdown()

            Assert.Equal(content, File.ReadAllBytes(Path.Combine(run.SampleAppDir, "big.bin")))
            Assert.Equal(3, run.Requests().Split("getFileDataFromTagBase64Split").Length - 1)
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationStartsWithAppUdsArgumentsAfterUpdateAndWithoutOne()
        Using run As New AppUdRun()
            run.SetIni("//InitialSetting/AppStartup", "TRUE")
            Dim started = Path.Combine(run.AppDir, "started.txt")
            ' The script appends the argument count and the first two arguments, so "a b" arriving
            ' as one argument gives "2:a b|c".
            AppUdRun.WriteScript(Path.Combine(run.AppDir, "SampleApp.exe"), "echo ""$#:$1|$2"" >> """ & started & """")
            Release(run, "1.1.0")
            run.Deliver("SampleApp/1.1.0/1/new.txt", "new")
            run.StartService()

            run.StartAndEndTheCountdown("a b", "c")
            ' The second run finds 1.1.0 already installed, so it shows no countdown and still
            ' starts the application with the same arguments.
            run.Start("a b", "c")
            run.WaitExit()

            Thread.Sleep(1000)
            Assert.Equal({"2:a b|c", "2:a b|c"}, File.ReadAllLines(started))
            Assert.Contains("最新バージョンなので更新する必要はありません", run.Log())
        End Using
    End Sub
End Class
