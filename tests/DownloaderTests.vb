Imports System.IO
Imports Xunit

''' <summary>FileDownload.exe (jobs 8 to 10), started as SolriRix.exe starts it.</summary>
Public Class DownloaderTests
    ''' <summary>FileDownload.exe in upd/ with its settings; returns its arguments.</summary>
    Private Shared Function Downloader(ByVal oSite As Site, ByVal ParamArray settings As String()) As String
        CopyPrograms(Path.Combine(oSite.Root, "upd"), "FileDownload.exe")
        Dim sIni As String = oSite.Settings(Path.Combine(oSite.Root, "upd", "s.ini"), {"appname=Job"}.Concat(settings).ToArray())
        Return String.Format("""MyConf:{0}"" ""Caller:{1}""", sIni, oSite.Caller)
    End Function

    ''' <summary>Runs FileDownload.exe to its end, answering its message box with sButton when one is given; returns its exit code.</summary>
    Private Shared Function Download(ByVal oSite As Site, ByVal sArgs As String, Optional ByVal sButton As String = "") As Integer
        If sButton = "" Then Return Run(Path.Combine(oSite.Root, "upd", "FileDownload.exe"), sArgs, oSite.Temp)
        Using p As Process = Start(Path.Combine(oSite.Root, "upd", "FileDownload.exe"), sArgs, oSite.Temp)
            Assert.True(AnswerBox("Jobの更新", sButton))
            Assert.True(Ended(p))
            Return p.ExitCode
        End Using
    End Function

    ' Job 8: each outdated file downloaded, copied over the old one with the list's time; the application may start
    <Fact>
    Public Sub DownloadsOutdatedFiles()
        Using oSite As New Site()
            Dim sArgs As String = Downloader(oSite, "confirm=0")
            File.WriteAllText(Path.Combine(oSite.AppDir, "a.txt"), "old")
            oSite.WriteList("[update]", oSite.Offer("a.txt", "new a", dtList), oSite.Offer("b.txt", "new b", dtList.AddHours(1)))
            Assert.NotEqual(0, Download(oSite, sArgs))
            Assert.Equal("new a", File.ReadAllText(Path.Combine(oSite.AppDir, "a.txt")))
            Assert.Equal(dtList.AddHours(1), File.GetLastWriteTime(Path.Combine(oSite.AppDir, "b.txt")))
            Assert.Empty(Directory.GetFiles(oSite.Temp, "*.txt"))
        End Using
    End Sub

    ' Job 9: the question answered No: a file that must be updated keeps the application from starting
    <Fact>
    Public Sub AnsweredNoWithMandatoryFile()
        Using oSite As New Site()
            Dim sArgs As String = Downloader(oSite, "offline=1")
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList, "$$needed$$"))
            Assert.Equal(0, Download(oSite, sArgs, "No"))
            Assert.False(File.Exists(Path.Combine(oSite.AppDir, "a.txt")))
        End Using
    End Sub

    ' Job 9: a missing file forbids the start unless obsolete files are allowed; a size mismatch, in a retry run, shows its message
    <Fact>
    Public Sub FailedDownloadExitCodes()
        Using oSite As New Site()
            Dim sArgs As String = Downloader(oSite, "confirm=0", "offline=0")
            oSite.WriteList("[update]", "a.txt?" & oSite.Server.Url & "gone.txt?2026/12/01?09:00:00?4")
            Assert.Equal(0, Download(oSite, sArgs))
            oSite.WriteList("[update]", "a.txt?" & oSite.Server.Url & "gone.txt?2026/12/01?09:00:00?4?$$hoped$$")
            Assert.NotEqual(0, Download(oSite, sArgs))
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList, "$$hoped$$", 5))
            Assert.NotEqual(0, Download(oSite, sArgs & " retry", "OK"))
            Assert.False(File.Exists(Path.Combine(oSite.AppDir, "a.txt")))
        End Using
    End Sub

    ' Job 10: a file that can't be replaced (immutable, as one in use) is registered for the next logon (the batch file, as the key can't be written here)
    <Fact>
    Public Sub UnreplaceableFileIsRegisteredForNextLogon()
        Using oSite As New Site()
            Dim sArgs As String = Downloader(oSite, "confirm=0", "offline=1")
            Dim sTarget As String = Path.Combine(oSite.AppDir, "a.txt")
            File.WriteAllText(sTarget, "old")
            Process.Start("chattr", "+i " & sTarget).WaitForExit()
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList))
            Try
                Assert.NotEqual(0, Download(oSite, sArgs))
            Finally
                Process.Start("chattr", "-i " & sTarget).WaitForExit()
            End Try
            Dim sSaved As String = Path.Combine(oSite.Temp, "a.txt")
            Assert.Equal(dtList, File.GetLastWriteTime(sSaved))
            Assert.Equal(String.Format(" /c copy ""{0}"" ""{1}""{2} /c del ""{0}""{2}", sSaved, sTarget, vbCrLf),
                File.ReadAllText(Path.Combine(oSite.Temp, "NPRunOnce.bat")))
        End Using
    End Sub

    ' Job 10: refused for want of rights, not an administrator: no elevation here, so it ends as when the user declines
    <Fact>
    Public Sub RefusedWithoutRightsTakesDeclinedPath()
        Using oSite As New Site()
            Dim sArgs As String = Downloader(oSite, "confirm=0", "offline=0")
            WriteSjis(Path.Combine(oSite.AppDir, "tora3.ini"), "[other]", "DebugMode=4")
            oSite.WriteList("[update]", oSite.Offer("a.txt", "a", dtList))
            Assert.Equal(0, Run(Path.Combine(oSite.Root, "upd", "FileDownload.exe"), sArgs, oSite.Temp, "nobody"))
            Assert.Contains("--- False" & vbTab & "False" & vbTab & "False" & vbTab & "False" & vbCrLf & "--- Exit For ---", ReadLog(oSite.Temp))
            Assert.False(File.Exists(Path.Combine(oSite.AppDir, "a.txt")))
        End Using
    End Sub
End Class
