Imports System.IO
Imports Xunit

''' <summary>
''' Checks two things AppUd decides around reaching the service. First, a condition file, in INI or
''' XML form, decides whether the check happens at all. Second, a download still arrives through the
''' socket when the ways that use the server URL cannot reach the service.
''' </summary>
Public Class ConditionAndFallbackTests

    ''' <summary>
    ''' With UpdChkSettings TRUE, a value other than the true flag goes straight on to starting the
    ''' application without asking the server; the true flag (case aside) lets the check go on.
    ''' </summary>
    Private Shared Sub UpdateGoesOnOnlyWhenConditionHolds(style As String, fileName As String, notTrue As String, isTrue As String)
        ' Condition checking is switched on, and the application start is switched on so that a
        ' skipped check still leaves a visible trace.
        Using run As New AppUdRun()
            run.SetIni("//InitialSetting/UpdChkSettings", "TRUE")
            run.SetIni("//InitialSetting/UpdChkSettingsStyle", style)
            run.SetIni("//InitialSetting/UpdChkSettingsFile", fileName)
            run.SetIni("//InitialSetting/AppStartup", "TRUE")
            ' The installed version and date match the release written below, so a check that does
            ' happen finds nothing newer and AppUd ends without a countdown window; that is why
            ' these runs only wait for exit.
            run.SetIni("//UpdateSetting/AppVersion", "1.1.0")
            run.SetIni("//UpdateSetting/AppLastUpdate", UpdateTests.Released)
            Dim started = Path.Combine(run.Root, "started.txt")
            ' A shell script named as the application records that it was launched; no real
            ' application is needed.
            AppUdRun.WriteScript(Path.Combine(run.AppDir, "SampleApp.exe"), "echo started > """ & started & """")
            UpdateTests.Release(run, "1.1.0")
            run.StartService()

            File.WriteAllText(Path.Combine(run.AppDir, fileName), notTrue)
            run.Start()
            run.WaitExit()
            ' The script runs as its own process and may still be writing after AppUd has ended.
            Threading.Thread.Sleep(1000)
            Assert.True(File.Exists(started))
            ' The service logs every request, so the absence of the version query proves AppUd
            ' never asked the server.
            Assert.DoesNotContain("getUpdateProjectDataVer2", run.Requests())

            File.WriteAllText(Path.Combine(run.AppDir, fileName), isTrue)
            run.Start()
            run.WaitExit()
            ' The service log keeps the first run's lines, but the first run was shown to have no
            ' version query, so any found now comes from this run.
            Assert.True(run.Requests().Contains("getUpdateProjectDataVer2"), run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub IniConditionFileDecidesTheUpdate()
        ' FALSE against lower-case true shows that the flag's case does not matter.
        UpdateGoesOnOnlyWhenConditionHolds("INI", "UpdChk.ini", "[Update]" & vbCrLf & "Enabled=FALSE" & vbCrLf,
                                           "[Update]" & vbCrLf & "Enabled=true" & vbCrLf)
    End Sub

    <Fact>
    Public Sub XmlConditionFileDecidesTheUpdate()
        UpdateGoesOnOnlyWhenConditionHolds("XML", "UpdChk.xml", "<Update><Enabled>FALSE</Enabled></Update>", "<Update><Enabled>true</Enabled></Update>")
    End Sub

    <Fact>
    Public Sub UpdateArrivesThroughTheSocketWhenTheOtherWaysFail()
        Using run As New AppUdRun()
            ' Overwrites the copied connection settings: the server URL points at a port where the
            ' service does not listen, while the domain and root path still lead to the service.
            File.WriteAllText(Path.Combine(run.AppDir, "AppUdEnc.bin"),
                              "ServerURL=http://127.0.0.1:9/WebUpdater.asmx/" & vbCrLf & "Domain=127.0.0.1" & vbCrLf & "RootPath=/WebUpdater.asmx/" & vbCrLf)
            UpdateTests.Release(run, "1.1.0")
            run.Deliver("SampleApp/1.1.0/1/new.txt", "new")
            run.StartService()

            run.StartAndEndTheCountdown()

            Assert.Equal("new", File.ReadAllText(Path.Combine(run.SampleAppDir, "new.txt")))
            Dim log = run.Log()
            ' The XMLHttp section is expected to log its first two steps as OK before AppUd falls
            ' back to a Socket section, which delivers the file.
            Assert.Matches("\(XMLHttp経由\)-*\s+\[[^]]*\] 001 - OK\s+\[[^]]*\] 002 - OK", log)
            Assert.Contains("(Socket経由)", log)
        End Using
    End Sub
End Class
