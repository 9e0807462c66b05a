' Entry point that resolves the updater folder and debug level from an INI file, takes the user
' and domain from the arguments or the environment, and launches an updater executable with
' rebuilt, quoted arguments. When the arguments carry the retry or recall marker, a
' registry-driven update step runs first, and a successful retry ends the program there. If that
' step throws UnauthorizedAccessException without admin rights, the program reruns itself elevated
' and waits for it to exit. It then goes on to start the updater.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class startupForm

    <STAThread()> _
    Public Shared Sub main(ByVal CmdArgs As String())

        Dim UpdaterArgs As New System.Text.StringBuilder
        Dim psi As New System.Diagnostics.ProcessStartInfo
        Dim icObj As SyvoFen.cIni
        Dim strUpdaterDir As String
        Dim i As Integer
        Dim buf As String
        Dim bHasUser As Boolean = False
        Dim strUsername As String
        Dim strDomainname As String

        Dim strCaption As String = "ファイルの自動アップデート"
        Dim nDebug As Integer = 0
        ' With no INI path, the updater folder is the executable's own folder and the debug level
        ' stays 0.
        If String.IsNullOrEmpty(SyvoFen.Util.GetCIniTora3FldPath(Application.ExecutablePath)) Then
            strUpdaterDir = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        Else
            icObj = New SyvoFen.cIni(SyvoFen.Util.GetCIniTora3FldPath(Application.ExecutablePath))
            strUpdaterDir = icObj.GetIniString("update", "updaterdir", ".")
            strUpdaterDir = SyvoFen.Util.ParsePath(strUpdaterDir, False)
            ' A missing or non-numeric DebugMode leaves nDebug at 0. Higher levels enable more
            ' logging: above 0 the header lines, above 1 the raw arguments, 2 or more the exit and
            ' error lines, and 3 or more the final command line.
            Integer.TryParse(icObj.GetIniString("other", "DebugMode", "0"), nDebug)
        End If
        strUpdaterDir = SyvoFen.Util.GetUpdaterDir(strUpdaterDir, Application.ExecutablePath)
        strUsername = SyvoFen.Util.GetUsernameFromArguments(CmdArgs, System.Environment.UserName)
        strDomainname = SyvoFen.Util.GetDomainnameFromArguments(CmdArgs, System.Environment.UserDomainName)
        SyvoFen.Util.WriteLog(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), 0 < nDebug)

        SyvoFen.Util.WriteLog(String.Format("*** {0}({1}) ({2}@{3} / Admin:{4}) ***", System.IO.Path.GetFileName(Application.ExecutablePath), SyvoFen.Util.GetFileVersion(Application.ExecutablePath), strUsername, strDomainname, SyvoFen.Util.IsAdministrator()), (0 < nDebug))
        SyvoFen.Util.WriteLog(String.Join(" ", CmdArgs), (1 < nDebug))
        Try
            ' A recall run that updates successfully is not stopped here. It falls through and
            ' still launches the updater.
            If SyvoFen.Util.IsRecall(CmdArgs) OrElse SyvoFen.Util.IsRetry(CmdArgs) Then
                If SyvoFen.Util.UpdateByRegistory(CmdArgs, strDomainname, strUsername, nDebug) = True Then
                    If SyvoFen.Util.IsRetry(CmdArgs) = True Then
                        '必要な対象ファイルがなくなった場合（すべてコピーまたは権限不足で失敗した）、処理を終了
                        SyvoFen.Util.WriteLog(String.Format("Exit {0}", Application.ExecutablePath), (2 <= nDebug))
                        Application.Exit()
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            SyvoFen.Util.WriteLog(ex.Message, (2 <= nDebug))
            Try
                ' Other exceptions, or any exception while already elevated, are only logged, and
                ' startup continues.
                If SyvoFen.Util.IsAdministrator() = False AndAlso TypeOf ex Is System.UnauthorizedAccessException Then
                    SyvoFen.Util.WriteLog(String.Format("Elevating {0}", Application.ExecutablePath), (2 <= nDebug))
                    ' CmdArgs is passed ByRef, so the "retry" and User/Domain entries added there
                    ' are also seen by the argument loop below.
                    Call RestartWithElavate(CmdArgs)
                End If
            Catch ex2 As Exception
                ' This message reports the original exception, not the one raised while elevating.
                MessageBox.Show("以下のエラーが発生しました。このプログラムを管理者として実行しても同じエラーが発生する場合はプログラムの配布元にご連絡ください。" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, strCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End Try

        '----- UpdaterへGUI以外で指定する引数を追加 -----
        If 0 < CmdArgs.Length Then
            For Each buf In CmdArgs
                If (buf.IndexOf("retry") = 0 OrElse buf.IndexOf("recall") = 0) Then
                    ' Retry and recall markers are dropped so the updater never receives them.
                    UpdaterArgs.Append("")
                ElseIf buf.IndexOf("User:") = 0 Then
                    UpdaterArgs.AppendFormat(" ""{0}""", buf)
                    ' A caller-supplied User entry suppresses the Domain/User pair added from the
                    ' environment later.
                    bHasUser = True
                Else
                    ' Trailing backslashes are doubled so they do not escape the closing quote.
                    ' For example, C:\dir\ has one trailing backslash (i = 1) and becomes
                    ' "C:\dir\\".
                    i = buf.Length - buf.TrimEnd("\"c).Length
                    buf = buf.TrimEnd("\"c)
                    For c As Integer = 1 To i
                        buf &= "\\"
                    Next
                    UpdaterArgs.AppendFormat(" ""{0}""", buf)
                End If
            Next
        End If

        UpdaterArgs.AppendFormat(" ""Caller:{0}""", Application.ExecutablePath)
        If bHasUser = False Then
            UpdaterArgs.AppendFormat(" ""Domain:{0}""", System.Environment.UserDomainName)
            UpdaterArgs.AppendFormat(" ""User:{0}""", System.Environment.UserName)
        End If
        If System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath).ToLower() <> "startup" Then
            ' The name is lowercased before "startup_" is removed. Startup_Foo.exe therefore gives
            ' MyConf:<updaterdir>\foo.ini.
            UpdaterArgs.AppendFormat(" ""MyConf:{0}.ini""", System.IO.Path.Combine(strUpdaterDir, System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath).ToLower().Replace("startup_", "")))
        End If

        ' SolriRix2.exe is preferred when both exist. The error message only names SolriRix.exe.
        If IO.File.Exists(System.IO.Path.Combine(strUpdaterDir, "SolriRix2.exe")) Then
            psi.FileName = System.IO.Path.Combine(strUpdaterDir, "SolriRix2.exe")
        ElseIf IO.File.Exists(System.IO.Path.Combine(strUpdaterDir, "SolriRix.exe")) Then
            psi.FileName = System.IO.Path.Combine(strUpdaterDir, "SolriRix.exe")
        Else
            psi.FileName = ""
        End If

        If psi.FileName = "" Then
            MessageBox.Show(String.Format("{0}が見つからないため、以後の処理を中止します。", IO.Path.GetFullPath(String.Concat(strUpdaterDir, "\SolriRix.exe"))), strCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If Not UpdaterArgs Is Nothing AndAlso 0 < UpdaterArgs.Length Then
                ' Every appended entry begins with a space, so Substring(1) drops only the leading
                ' one. The Caller entry guarantees the builder is never empty here.
                psi.Arguments = UpdaterArgs.ToString().Substring(1)
            End If
            psi.ErrorDialog = True
            psi.WorkingDirectory = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
            psi.WindowStyle = ProcessWindowStyle.Normal
            SyvoFen.Util.WriteLog(String.Format("Call {0} / {1}", psi.FileName, psi.Arguments), (3 <= nDebug))
            Process.Start(psi)
        End If
        SyvoFen.Util.WriteLog(String.Format("*** Exit startup ({0}@{1} / Admin:{2}) ***", strUsername, strDomainname, SyvoFen.Util.IsAdministrator()), (0 < nDebug))
    End Sub

    Private Shared Sub RestartWithElavate(ByRef CmdArgs As String())
        Dim UAC As New CSUACSelfElevation.Helper
        ' VB ReDim takes an upper bound, so Length as the bound adds one slot. A two-element array
        ' becomes three, and "retry" goes in the last slot.
        ReDim Preserve CmdArgs(CmdArgs.Length)
        CmdArgs(CmdArgs.Length - 1) = "retry"
        If SyvoFen.Util.GetUsernameFromArguments(CmdArgs, "") = "" Then
            ' This adds two more slots, for Domain and User.
            ReDim Preserve CmdArgs(CmdArgs.Length + 1)                            '配列の要素を増やす
            CmdArgs(CmdArgs.Length - 2) = String.Format("Domain:{0}", System.Environment.UserDomainName)    'Recallのときはドメイン\ユーザーログオン名が取得できないので、
            CmdArgs(CmdArgs.Length - 1) = String.Format("User:{0}", System.Environment.UserName)            '親プロセスの引数からユーザー名を取得できない場合は親プロセスのログオン名を渡す
        End If

        ' Each argument is quoted, its trailing backslashes doubled so they do not escape the
        ' closing quote, as main does for the updater.
        Dim proc As Process = UAC.ElevateProcess(Application.ExecutablePath, """" & String.Join("""" & " " & """", Array.ConvertAll(CmdArgs, Function(s) s & New String("\"c, s.Length - s.TrimEnd("\"c).Length))) & """", ProcessWindowStyle.Normal)
        If proc IsNot Nothing Then
            ' Blocking here holds this process until the elevated copy exits. After that, main
            ' continues and launches the updater itself.
            proc.WaitForExit()
        End If
    End Sub

    ''' <summary>
    ''' Scans every value name of the key, without stopping early, and reports whether any starts
    ''' with np_copy_ or np_del_. A key with no values gives False.
    ''' </summary>
    Private Shared Function HasEntry(ByRef oRegistry As Microsoft.Win32.RegistryKey) As Boolean
        Dim val As String
        Dim ret As Boolean = False
        For Each val In oRegistry.GetValueNames()
            If val.StartsWith("np_copy_") OrElse val.StartsWith("np_del_") Then
                ret = True
            End If
        Next
        Return ret
    End Function

End Class
