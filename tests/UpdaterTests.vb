Imports System.IO
Imports Xunit

''' <summary>SolriRix.exe (jobs 4 to 7), started as Startup.exe starts it.</summary>
Public Class UpdaterTests
    ''' <summary>SolriRix.exe and FileDownload.exe in upd/, settings in the caller's tora3.ini.</summary>
    Private Shared Function Updater(ByVal oSite As Site, ByVal ParamArray settings As String()) As String
        CopyPrograms(Path.Combine(oSite.Root, "upd"), "SolriRix.exe", "FileDownload.exe")
        oSite.Settings(Path.Combine(oSite.AppDir, "tora3.ini"), {"appname=Job", "confirm=0", "execute=" & WriteApp(oSite.AppDir)}.Concat(settings).ToArray())
        Return Path.Combine(oSite.Root, "upd", "SolriRix.exe")
    End Function

    ''' <summary>What the application (or the caller) was started with; Nothing when it wasn't.</summary>
    Private Shared Function Output(ByVal oSite As Site, Optional ByVal sName As String = "app") As String
        Dim sOut As String = Path.Combine(oSite.AppDir, sName & ".out")
        Return If(File.Exists(sOut), File.ReadAllText(sOut), Nothing)
    End Function

    ' Job 4: the outdated file downloaded by FileDownload.exe, then the application started with the unrecognised arguments
    <Fact>
    Public Sub UpdatesThenStartsApplication()
        Using oSite As New Site()
            Dim sExe As String = Updater(oSite, "[other]", "DebugMode=3")
            oSite.WriteList("[update]", oSite.Offer("data.txt", "version 2", dtList))
            Run(sExe, """x y"" ""C:\dir\\"" ""Caller:" & oSite.Caller & """", oSite.Temp)
            Assert.True(WaitUntil(Function() Output(oSite) IsNot Nothing))
            Assert.Equal("x y" & vbLf & "C:\dir\" & vbLf, Output(oSite))
            Assert.Equal("version 2", File.ReadAllText(Path.Combine(oSite.AppDir, "data.txt")))
            Assert.Contains(String.Format("Call {0} / ""MyConf:{1}"" ""Caller:{2}""", Path.Combine(oSite.Root, "upd", "FileDownload.exe"),
                Path.Combine(oSite.AppDir, "tora3.ini"), oSite.Caller), ReadLog(oSite.Temp))
        End Using
    End Sub

    ' Job 4: the downloader forbids the start (a file that must be updated is missing): the caller is restarted with recall
    <Fact>
    Public Sub RecallsCallerWhenApplicationMayNotStart()
        Using oSite As New Site()
            Dim sExe As String = Updater(oSite, "offline=0")
            oSite.WriteList("[update]", "gone.txt?" & oSite.Server.Url & "gone.txt?2026/12/01?09:00:00?4")
            Run(sExe, """Caller:" & oSite.Caller & """ Domain:D User:U", oSite.Temp)
            Assert.True(WaitUntil(Function() Output(oSite, "caller") IsNot Nothing))
            Assert.Equal("recall" & vbLf & "Domain:D" & vbLf & "User:U" & vbLf, Output(oSite, "caller"))
            Assert.Null(Output(oSite))
        End Using
    End Sub

    ' Job 5: check only: ten an outdated file, one more when the update is mandatory; nothing started
    <Fact>
    Public Sub CheckOnlyCountsOutdatedFiles()
        Using oSite As New Site()
            Dim sExe As String = Updater(oSite, "offline=1")
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList), oSite.Offer("b.txt", "b", dtList, "$$needed$$"))
            Assert.Equal(21, Run(sExe, "checkonly ""Caller:" & oSite.Caller & """", oSite.Temp))
            Assert.Null(Output(oSite))
            Assert.False(File.Exists(Path.Combine(oSite.AppDir, "a.txt")))
        End Using
    End Sub

    ' Job 5: without offline support any update is mandatory unless obsolete files are allowed; -1 (255 here) when there is nothing to check
    <Fact>
    Public Sub CheckOnlyExitCodes()
        Using oSite As New Site()
            Dim sExe As String = Updater(oSite, "offline=0")
            Dim sArgs As String = "checkonly ""Caller:" & oSite.Caller & """"
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList))
            Assert.Equal(11, Run(sExe, sArgs, oSite.Temp))
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList, "$$hoped$$"))
            Assert.Equal(10, Run(sExe, sArgs, oSite.Temp))
            File.Delete(Path.Combine(oSite.Srv, "list.txt"))
            Assert.Equal(255, Run(sExe, sArgs, oSite.Temp))
            File.Delete(Path.Combine(oSite.AppDir, "tora3.ini"))
            Assert.Equal(255, Run(sExe, sArgs, oSite.Temp))
        End Using
    End Sub

    ' Job 6: the list can't be fetched: offline=1 says so and starts the application, offline=0 says so and ends
    <Fact>
    Public Sub UnreachableListStartsOnlyOfflineApplications()
        For Each nOffline As Integer In {1, 0}
            Using oSite As New Site()
                Dim sExe As String = Updater(oSite, "offline=" & nOffline)
                Using p As Process = Start(sExe, "x ""Caller:" & oSite.Caller & """", oSite.Temp)
                    Assert.True(AnswerBox("Jobの更新"))
                    Assert.True(Ended(p))
                End Using
                Assert.Equal(nOffline = 1, WaitUntil(Function() Output(oSite) IsNot Nothing, 5))
            End Using
        Next
    End Sub

    ' Job 6: settings missing, downloader missing, application missing: each its message; noexec starts nothing
    <Fact>
    Public Sub ErrorsAUserMeets()
        Using oSite As New Site()
            Dim sExe As String = Updater(oSite, "offline=1")
            Dim sCaller As String = """Caller:" & oSite.Caller & """"
            oSite.WriteList("[update]")
            Assert.Equal(0, Run(sExe, "MyConf:noexec " & sCaller, oSite.Temp))
            Assert.Null(Output(oSite))
            For Each sCase As String In {"downloader", "application", "settings"}
                Select Case sCase
                    Case "downloader"
                        File.Delete(Path.Combine(oSite.Root, "upd", "FileDownload.exe"))
                        oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList))
                    Case "application"
                        File.Delete(Path.Combine(oSite.AppDir, "app.sh"))
                        oSite.WriteList("[update]")
                    Case "settings" : File.Delete(Path.Combine(oSite.AppDir, "tora3.ini"))
                End Select
                Using p As Process = Start(sExe, sCaller, oSite.Temp)
                    Assert.True(AnswerBox(If(sCase = "settings", "オンライン自動更新プログラム", "Jobの更新")), sCase)
                    Assert.True(Ended(p))
                End Using
            Next
        End Using
    End Sub

    ' Job 7: a retry run carries out the pending replacements; run as administrator it ends there
    <Fact>
    Public Sub RetryCarriesOutPendingReplacementsAndEnds()
        Using oSite As New Site()
            Dim sExe As String = Updater(oSite)
            Dim sTarget As String = Path.Combine(oSite.AppDir, "a.dll")
            Dim sTemp As String = PendingCopy("a.dll", sTarget, "new")
            Assert.Equal(0, Run(sExe, "retry ""Caller:" & oSite.Caller & """", oSite.Temp))
            Assert.Equal("new", File.ReadAllText(sTarget))
            Assert.False(File.Exists(sTemp))
            Assert.Empty(oSite.Server.Requests)
        End Using
    End Sub
End Class
