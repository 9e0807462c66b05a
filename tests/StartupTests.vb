Imports System.IO
Imports Xunit

''' <summary>Startup.exe (jobs 1 to 3), started as its users start it.</summary>
Public Class StartupTests

    ' Job 1: Startup_sales.exe starts the updater of tora3.ini's updaterdir, which starts the application
    <Fact>
    Public Sub StartsUpdaterWhichStartsApplication()
        Using oSite As New Site()
            Dim sUpd As String = Path.Combine(oSite.Root, "upd")
            ' Startup.exe is copied under the name Startup_sales.exe. The log expected below shows
            ' the updater given MyConf set to sales.ini in the updater folder.
            CopyPrograms(oSite.AppDir, "Startup.exe=Startup_sales.exe")
            CopyPrograms(sUpd, "SolriRix.exe")
            ' updaterdir is taken relative to the application folder, and DebugMode=3 makes the
            ' programs write NPUpdater.log to the test's TEMP folder.
            WriteSjis(Path.Combine(oSite.AppDir, "tora3.ini"), "[update]", "updaterdir=../upd", "[other]", "DebugMode=3")
            oSite.Settings(Path.Combine(sUpd, "sales.ini"), "execute=" & WriteApp(oSite.AppDir), "offline=0")
            oSite.WriteList("[update]")
            Dim sExe As String = Path.Combine(oSite.AppDir, "Startup_sales.exe")
            ' "a b" is passed quoted, so it must reach the application as one argument.
            Assert.Equal(0, Run(sExe, """a b""", oSite.Temp))
            ' The application is started by the updater after Startup.exe exits, so the test waits
            ' for both the log line and the output file.
            Assert.True(WaitUntil(Function() ReadLog(oSite.Temp).Contains("*** Exit NPUpdater") AndAlso File.Exists(Path.Combine(oSite.AppDir, "app.out"))))
            Assert.Equal("a b" & vbLf, File.ReadAllText(Path.Combine(oSite.AppDir, "app.out")))
            ' The expected argument order is the user's arguments first, then Caller, Domain, User
            ' and MyConf.
            Assert.Contains(String.Format("Call {0} / ""a b"" ""Caller:{1}"" ""Domain:{2}"" ""User:{3}"" ""MyConf:{4}""",
                Path.Combine(sUpd, "SolriRix.exe"), sExe, Environment.UserDomainName, Environment.UserName, Path.Combine(sUpd, "sales.ini")), ReadLog(oSite.Temp))
        End Using
    End Sub

    ' Job 1: arguments quoted, trailing backslashes doubled, User: given keeps Domain/User out, recall dropped, SolriRix2.exe first
    <Fact>
    Public Sub BuildsUpdaterArguments()
        Dim sDir As String = NewDir()
        CopyPrograms(sDir, "Startup.exe")
        ' Both updaters are present, and the log must show SolriRix2.exe being called.
        CopyPrograms(Path.Combine(sDir, "upd"), "SolriRix.exe=SolriRix2.exe", "SolriRix.exe")
        WriteSjis(Path.Combine(sDir, "tora3.ini"), "[update]", "updaterdir=upd", "[other]", "DebugMode=3")
        Dim sExe As String = Path.Combine(sDir, "Startup.exe")
        ' The trailing backslashes are doubled so the closing quote is not escaped. Because User:
        ' is given, Domain and User are not added, and recall does not reach the updater.
        Run(sExe, "checkonly ""C:\dir\\"" User:bob recall", sDir)
        Assert.Contains(String.Format("Call {0} / ""checkonly"" ""C:\dir\\"" ""User:bob"" ""Caller:{1}""" & vbCrLf,
            Path.Combine(sDir, "upd", "SolriRix2.exe"), sExe), ReadLog(sDir))
    End Sub

    ' Job 2: no updater: the error box, nothing started
    <Fact>
    Public Sub NoUpdaterShowsError()
        Dim sDir As String = NewDir()
        CopyPrograms(sDir, "Startup.exe")
        Using p As Process = Start(Path.Combine(sDir, "Startup.exe"), "", sDir)
            ' With no updater in the folder, only the error box appears, and closing it must end
            ' Startup.exe.
            Assert.True(AnswerBox("ファイルの自動アップデート"))
            Assert.True(Ended(p))
        End Using
    End Sub

    ' Job 3: a retry run carries out the pending replacements and ends there
    <Fact>
    Public Sub RetryCarriesOutPendingReplacementsAndEnds()
        Dim sDir As String = NewDir()
        CopyPrograms(sDir, "Startup.exe")
        Dim sTarget As String = Path.Combine(sDir, "a.dll")
        File.WriteAllText(sTarget, "old")
        ' The pending replacement sits in HKEY_CURRENT_USER's RunOnce key. The retry run must
        ' carry it out and exit with 0 without starting an updater.
        Dim sTemp As String = PendingCopy("a.dll", sTarget, "new")
        Assert.Equal(0, Run(Path.Combine(sDir, "Startup.exe"), "retry", sDir))
        Assert.Equal("new", File.ReadAllText(sTarget))
        Assert.False(File.Exists(sTemp))
    End Sub
End Class
