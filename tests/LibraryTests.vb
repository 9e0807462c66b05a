Imports System.IO
Imports Microsoft.Win32
Imports SyvoFen
Imports Xunit

''' <summary>The SyvoFen library through its public calls (jobs 11 and 12, and the rules the programs rest on).</summary>
Public Class LibraryTests
    ' Job 11: list1 too short is skipped, list2 missing, list3 fetched as Shift_JIS with the account and a ticks parameter
    <Fact>
    Public Sub FetchFallsBackToLaterListsWithAccountAndTicks()
        ' Site(True) makes the server require Basic authentication, so each recorded request
        ' carries the account it was sent with.
        Using oSite As New Site(True)
            WriteSjis(Path.Combine(oSite.Srv, "list.txt"), "[message]", "新しい版です")
            Dim sIni As String = Path.Combine(oSite.Root, "s.ini")
            ' list1 is not a usable list URL, list2 gets a 404, and list3 already has a query
            ' string, so the ticks parameter must be appended with "&".
            WriteSjis(sIni, "[update]", "list1=http://a.b/c", "list2=" & oSite.Server.Url & "none.txt", "list3=" & oSite.Server.Url & "list.txt?v=1", "user=upd", "password=pw")
            Dim cIniTora3 As New ClassIniTora3(sIni)
            Dim sBuffer As String = "", bExec As Boolean = False
            ClassUpdate.getUpdateInfo(cIniTora3, sBuffer, bExec, 0)
            Assert.True(bExec)
            ' The buffer holds the list text decoded from Shift_JIS, with the CRLF line ends that
            ' WriteSjis wrote.
            Assert.Equal("[message]" & vbCrLf & "新しい版です" & vbCrLf, sBuffer)
            ' Exactly two requests are expected, none for list1. Both carry the account and an xox
            ' parameter of digits, and the parameter is joined with "&" after "v=1".
            Assert.Matches("^upd:pw /none\.txt\?xox=\d+ upd:pw /list\.txt\?v=1&xox=\d+$", String.Join(" ", oSite.Server.Requests))
        End Using
    End Sub

    ' Job 11: no list to be had: three rounds, then the error
    <Fact>
    Public Sub FetchFailsAfterThreeRounds()
        Using oSite As New Site()
            ' Settings points list1 at list.txt, but no list is written, so every request gets a
            ' 404.
            Dim cIniTora3 As New ClassIniTora3(oSite.Settings(Path.Combine(oSite.Root, "s.ini")))
            Dim sBuffer As String = "", bExec As Boolean = True
            Assert.NotEqual("", ClassUpdate.getUpdateInfo(cIniTora3, sBuffer, bExec, 0))
            Assert.False(bExec)
            ' Three requests against the single configured list show three rounds before the error
            ' text is returned and bExec is cleared.
            Assert.Equal(3, oSite.Server.Requests.Count)
        End Using
    End Sub

    ' A proxy setting that is no address is reported by SetWebClient
    <Fact>
    Public Sub BadProxyIsReported()
        Dim sIni As String = Path.Combine(NewDir(), "s.ini")
        ' The section and key are written in upper and mixed case to rely on cIni's
        ' case-insensitive lookup; "::" is not a host:port.
        WriteSjis(sIni, "[UPDATE]", "Proxy=::")
        Dim oWebClient As Net.WebClient = Nothing
        ' SetWebClient is expected to return 2 for the unusable proxy.
        Assert.Equal(2, ClassUpdate.SetWebClient(oWebClient, New ClassIniTora3(sIni), ""))
    End Sub

    ' Job 12: which files are outdated
    <Fact>
    Public Sub OutdatedFilesFollowTimeSizeAndFlags()
        Dim sDir As String = NewDir()
        Dim sCaller As String = Path.Combine(sDir, "Startup.exe")
        ' Every file is 4 bytes long. The list gives size 4 except for resized.txt (5) and
        ' once.txt (9).
        For Each sName As String In {"current.txt", "near.txt", "old.txt", "resized.txt", "once.txt"}
            File.WriteAllText(Path.Combine(sDir, sName), "1234")
        Next
        ' current.txt matches dtList and near.txt is one second newer, and both count as up to
        ' date. old.txt keeps its creation time, so it does not match.
        File.SetLastWriteTime(Path.Combine(sDir, "current.txt"), dtList)
        File.SetLastWriteTime(Path.Combine(sDir, "near.txt"), dtList.AddSeconds(1))
        File.SetLastWriteTime(Path.Combine(sDir, "resized.txt"), dtList)
        ' Lines in the [update] section take the form path?url?date?time?size with an optional
        ' flag; the [message] and [other] sections follow.
        Dim sList As String = String.Join(vbLf, {"[update]",
            "missing.txt?srv/missing.txt?2026/12/01?09:00:00?4",
            "current.txt?srv/current.txt?2026/12/01?09:00:00?4",
            "near.txt?srv/near.txt?2026/12/01?09:00:00?4",
            "old.txt?srv/old.txt?2026/12/01?09:00:00?4?$$needed$$",
            "resized.txt?srv/resized.txt?2026/12/01?09:00:00?5",
            "once.txt?srv/once.txt?2026/12/01?09:00:00?9?$$once$$",
            "[message]", "Version 2", "[other]", "x"})
        Dim tfiTargets As New List(Of TargetFileInfo), sMessage As String = "", bMustUpdate As Boolean = False
        ClassUpdate.checkUp2Date(sList, tfiTargets, sMessage, bMustUpdate, "", "", sCaller, 0)
        ' Outdated files come back in list order. once.txt is left out even though its size
        ' differs, because it already exists and carries $$once$$.
        Assert.Equal({"missing.txt", "old.txt", "resized.txt"}, tfiTargets.Select(Function(t) t.FileNoPath))
        Assert.Equal(Path.Combine(sDir, "missing.txt"), tfiTargets(0).File)
        Assert.Equal("https://srv/missing.txt", tfiTargets(0).URL)
        Assert.Equal({False, True, False}, tfiTargets.Select(Function(t) t.MustUpdate))
        Assert.Equal("Version 2", sMessage)
        ' A per-file $$needed$$ flag marks only that target; the overall flag stays False without
        ' a bare $$needed$$ line.
        Assert.False(bMustUpdate)
    End Sub

    ' Job 12: a bare $$needed$$ line makes the update mandatory, unless every outdated file is $$hoped$$
    <Fact>
    Public Sub NeededLineIsMandatoryUnlessAllObsoleteAllowed()
        Dim sCaller As String = Path.Combine(NewDir(), "Startup.exe")
        ' Two rounds: the same file without a flag, then with $$hoped$$.
        For Each sFlag As String In {"", "?$$hoped$$"}
            Dim tfiTargets As New List(Of TargetFileInfo), sMessage As String = "", bMustUpdate As Boolean = False
            ClassUpdate.checkUp2Date("[update]" & vbLf & "$$needed$$" & vbLf & "a.txt?srv/a?2026/12/01?09:00:00?4" & sFlag,
                tfiTargets, sMessage, bMustUpdate, "", "", sCaller, 0)
            Assert.Equal(1, tfiTargets.Count)
            ' Only the unflagged round makes the update mandatory.
            Assert.Equal(sFlag = "", bMustUpdate)
        Next
    End Sub

    ' Settings: sections and keys without regard to case, defaults, a missing file
    <Fact>
    Public Sub SettingsReadLikeProfileFunctions()
        Dim sIni As String = Path.Combine(NewDir(), "s.ini")
        ' The duplicate appname must lose to the first one, and list1 sits under [other], so
        ' sList1 stays empty.
        WriteSjis(sIni, "[Update]", "APPNAME = 会計", "appname=second", "Execute=%HOME%/app", "confirm=0", "offline=1", "[other]", "list1=elsewhere")
        Dim cIniTora3 As New ClassIniTora3(sIni)
        Assert.Equal("会計", cIniTora3.sAppName)
        Assert.Equal(Environment.GetEnvironmentVariable("HOME") & "/app", cIniTora3.sExecute)
        Assert.False(cIniTora3.bDisplayUpdateConfirmation)
        Assert.Equal(1, cIniTora3.nOffline)
        Assert.Equal("", cIniTora3.sList1)
        ' An empty path must give every default, including the system proxy instance.
        Dim cDefault As New ClassIniTora3("")
        Assert.True(cDefault.bDisplayUpdateConfirmation)
        Assert.Equal(0, cDefault.nOffline)
        Assert.Same(Net.WebRequest.DefaultWebProxy, cDefault.Proxy)
        ' A path below a regular file cannot exist, so the default "x" comes back.
        Assert.Equal("x", New cIni(Path.Combine(sIni, "none")).GetIniString("update", "list1", "x"))
    End Sub

    ' Paths: relative ones from the caller's folder
    <Fact>
    Public Sub PathsAreTakenFromTheCallersFolder()
        Dim sDir As String = NewDir()
        Dim sCaller As String = Path.Combine(sDir, "Startup.exe")
        ' The user is the running one, so there is no profile swap, and the relative path lands in
        ' the caller's folder.
        Assert.Equal(Path.Combine(sDir, "data", "a.txt"), Util.ParsePath("data/a.txt", True, Environment.UserName, sCaller))
        Assert.Equal(Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "a"), Util.ParsePath(Path.Combine("%TEMP%", "a"), True, "", sCaller))
        Dim sHome As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        ' Without a caller, another user's name replaces the last part of the profile folder.
        Assert.Equal(Path.Combine(Path.GetDirectoryName(sHome), "bob", "x"), Util.ParsePath(Path.Combine(sHome, "x"), True, "bob"))
        Assert.Equal(Path.Combine(sDir, "upd"), Util.GetUpdaterDir("upd", sCaller))
        ' A rooted updaterdir is returned unchanged.
        Assert.Equal("/srv/upd", Util.GetUpdaterDir("/srv/upd", sCaller))
        Assert.Equal("", Util.GetCIniTora3FldPath(sCaller))
        File.WriteAllText(Path.Combine(sDir, "tora3.ini"), "")
        Assert.Equal(Path.Combine(sDir, "tora3.ini"), Util.GetCIniTora3FldPath(sCaller))
    End Sub

    ' Pending replacements: copies first, then deletions, each value removed; none left: False
    <Fact>
    Public Sub PendingReplacementsAreCarriedOutOnce()
        Dim sTarget As String = Path.Combine(NewDir(), "a.dll")
        File.WriteAllText(sTarget, "old")
        ' Leaves one np_copy_ value and one np_del_ value under HKEY_CURRENT_USER's RunOnce key.
        Dim sTemp As String = PendingCopy("a.dll", sTarget, "new")
        File.SetLastWriteTime(sTemp, dtList)
        ' The current user's name keeps UpdateByRegistory on HKEY_CURRENT_USER.
        Assert.True(Util.UpdateByRegistory({"recall"}, "", Environment.UserName, 0))
        Assert.Equal("new", File.ReadAllText(sTarget))
        ' The target takes the temp copy's write time, not the time of the copy.
        Assert.Equal(dtList, File.GetLastWriteTime(sTarget))
        Assert.False(File.Exists(sTemp))
        Using key As RegistryKey = RunOnceKey()
            Assert.DoesNotContain(key.GetValueNames(), Function(s) s.StartsWith("np_"))
        End Using
        ' Nothing is pending anymore, so the result is False; an empty user also falls to
        ' HKEY_CURRENT_USER.
        Assert.False(Util.UpdateByRegistory({"recall"}, "", "", 0))
    End Sub
End Class
