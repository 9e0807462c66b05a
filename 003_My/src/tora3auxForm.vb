''' <summary>
''' Runs an update check before starting a configured application, driven entirely from the shared
''' Main. Main parses the command line into the shared Retry, Caller, Domain and User properties and
''' local flags, then loads settings from a caller-derived ini and a tora3.ini or npu.ini config. On
''' a retry it first tries a registry-based update, relaunching itself elevated on access denial. It
''' then fetches update info, lists out-of-date files and runs an external downloader, whose exit
''' code decides whether the configured application starts. Otherwise it may restart the caller.
''' With checkonly, nothing is launched and the process exit code reports the result instead.
''' </summary>
Public Class tora3auxForm
    ''' <summary>
    ''' Set when an argument starts with "retry". It selects the registry update attempt, is
    ''' forwarded to the downloader, and makes the final branch show strMessage instead of
    ''' restarting the caller.
    ''' </summary>
    Private Shared _retry As Boolean = False
    Private Shared _caller As String = ""
    Private Shared _domain As String = ""
    Private Shared _user As String = ""
    Public Shared Property Retry() As Boolean
        Get
            Return _retry
        End Get
        Set(value As Boolean)
            _retry = value
        End Set
    End Property

    Public Shared Property Caller() As String
        Get
            Return _caller
        End Get
        Set(value As String)
            ' Only a path to an existing file is stored; any other value clears the field to "".
            ' So a later Caller <> "" test means the file existed when the property was set.
            If IO.File.Exists(value) Then
                _caller = value
            Else
                _caller = ""
            End If
        End Set
    End Property

    Public Shared Property Domain() As String
        Get
            Return _domain
        End Get
        Set(value As String)
            _domain = value
        End Set
    End Property

    Public Shared Property User() As String
        Get
            Return _user
        End Get
        Set(value As String)
            _user = value
        End Set
    End Property

    <STAThread()> _
    Public Shared Sub Main(CmdArgs As String())
        ' コマンドラインデータを分解する
        Dim strBuffer As String = ""

        ' Starts True. It is cleared when update info cannot be used, then reset from the offline
        ' flag or the downloader's exit code, and together with the other flags it gates the final
        ' launch.
        Dim bExecApp As Boolean = True

        ' noexecが指定されているときは実行せずに終了する
        Dim bNoExec As Boolean = False

        ' checkonlyが指定されているときは更新チェックだけして実行しない
        Dim bCheckOnly As Boolean = False

        ' 更新しているときのオリジナルの実行ファイルの場所(nUpdateがあるフォルダ)
        Dim bMyUpdate As Boolean = False
        Dim strUpdateDir As String = ""

        ' 更新しないと起動できない？
        Dim bMustUpdate As Boolean = False

        ' 更新内容
        Dim strMessage As String = ""
        Dim strPath As String

        ' 更新されたファイルの情報を格納する構造体を作る
        Dim lstFileList As New List(Of SyvoFen.TargetFileInfo)

        ' tora3.iniが使えない場合、コマンドフォルダ以下のnpu.iniを使用する
        Dim iniUpdate As SyvoFen.cIni = Nothing
        Dim strMyConfFile As String = Nothing

        Dim sbParamString As New System.Text.StringBuilder()
        ' Prefixes match case-sensitively and only at position 0. "MyConf:", "Caller:" and
        ' "Domain:" are 7 characters and "User:" is 5, so each Substring strips exactly the
        ' prefix. Example: "User:abc" gives "abc".
        If 0 < CmdArgs.Length Then
            For Each curArg As String In CmdArgs
                If curArg.IndexOf("retry") = 0 Then
                    Retry = (curArg.IndexOf("retry") = 0)
                ElseIf curArg.IndexOf("MyConf:") = 0 Then
                    ' An existing file path wins. Otherwise "noexec" in any case sets bNoExec. Any
                    ' other value is ignored and leaves strMyConfFile Nothing, so the default
                    ' lookup below applies.
                    If IO.File.Exists(curArg.Substring(7)) Then
                        strMyConfFile = curArg.Substring(7)
                    ElseIf curArg.Substring(7).ToLower() = "noexec" Then
                        bNoExec = True
                    End If
                ElseIf curArg.IndexOf("Caller:") = 0 Then
                    If IO.File.Exists(curArg.Substring(7)) Then
                        Caller = curArg.Substring(7)
                    End If
                ElseIf curArg.IndexOf("Domain:") = 0 Then
                    Domain = curArg.Substring(7)
                ElseIf curArg.IndexOf("User:") = 0 Then
                    User = curArg.Substring(5)
                ElseIf curArg.ToLower() = "checkonly" Then
                    bCheckOnly = True
                    ' Provisional check-only result. It is replaced at the exit-code calculation
                    ' only when update info is obtained, so a missing config or failed fetch ends
                    ' with -1.
                    Environment.ExitCode = -1
                Else
                    ' Unrecognised arguments are kept, each quoted with a leading space, for the
                    ' application launch, trailing backslashes doubled so they do not escape the
                    ' closing quote. For example, x and C:\dir\ become ` "x" "C:\dir\\"`.
                    sbParamString.AppendFormat(" ""{0}""", curArg & New String("\"c, curArg.Length - curArg.TrimEnd("\"c).Length))
                End If
            Next
        End If

        ' Caller must already be parsed here, because the ini path is derived from it; if no valid
        ' Caller was given, the empty string is passed.
        iniUpdate = New SyvoFen.cIni(SyvoFen.Util.GetCIniTora3FldPath(tora3auxForm.Caller))

        ' The updater folder is read from [update] updaterdir, defaulting to ".", then normalised
        ' by the two helper calls. The result is the folder searched for tora3.ini or npu.ini.
        strUpdateDir = iniUpdate.GetIniString("update", "updaterdir", ".")
        strUpdateDir = SyvoFen.Util.ParsePath(strUpdateDir, False, "", "")
        strUpdateDir = SyvoFen.Util.GetUpdaterDir(strUpdateDir, tora3auxForm.Caller)

        ' DebugLevel
        Dim DebugMode As Integer = 0
        ' If the value does not parse, DebugMode ends up 0. The WriteLog flags below use
        ' thresholds: above 0 logs start, run and exit, 2 or more logs errors and elevation, and 3
        ' or more logs the downloader call.
        Integer.TryParse(iniUpdate.GetIniString("other", "DebugMode", "0"), DebugMode)

        ' Check 'MyConf' file
        If String.IsNullOrEmpty(strMyConfFile) Then
            ' tora3.ini or npu.ini?
            If IO.File.Exists(IO.Path.Combine(strUpdateDir, "tora3.ini")) Then
                strMyConfFile = IO.Path.Combine(strUpdateDir, "tora3.ini")
            Else
                strMyConfFile = IO.Path.Combine(strUpdateDir, "npu.ini")
            End If
        End If
        Dim iniServer As SyvoFen.ClassIniTora3
        ' Without a config file, Main returns immediately. No further log line is written, and in
        ' check-only mode no message is shown either.
        If IO.File.Exists(strMyConfFile) Then
            iniServer = New SyvoFen.ClassIniTora3(strMyConfFile)
        Else
            If Not bCheckOnly Then
                MessageBox.Show("設定ファイルが見つかりませんでした。" & vbLf & "プログラムの開発元にお問い合わせください。" & vbLf & vbLf & "（" & strMyConfFile & "）", _
                                "オンライン自動更新プログラム", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Exit Sub
        End If


        SyvoFen.Util.WriteLog(String.Format("*** {0}({1}) ({2}@{3} / Admin:{4}) ***", _
                               IO.Path.GetFileName(Application.ExecutablePath), _
                               SyvoFen.Util.GetFileVersion(Application.ExecutablePath), _
                                        User, Domain, SyvoFen.Util.IsAdministrator()), (0 < DebugMode))

        Try
            ' Main ends early only if the registry update reports success and the process is
            ' already an administrator. In every other case it continues to the normal update
            ' check below.
            If tora3auxForm.Retry Then
                If SyvoFen.Util.UpdateByRegistory(CmdArgs, Domain, User, DebugMode) Then
                    If SyvoFen.Util.IsAdministrator Then
                        SyvoFen.Util.WriteLog("Exit " & Application.ExecutablePath, (2 <= DebugMode))
                        Application.Exit()
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As System.Exception
            SyvoFen.Util.WriteLog(ex.Message, (2 <= DebugMode))
            Try
                If Not SyvoFen.Util.IsAdministrator Then
                    ' Only a non-administrator hitting UnauthorizedAccessException relaunches
                    ' itself elevated, each original argument quoted and " retry" appended.
                    ' Example: args a and "b c" give "a" "b c" retry, and no args give "" retry.
                    ' After the elevated copy exits, execution continues to the update check.
                    If TypeOf (ex) Is UnauthorizedAccessException Then
                        ' UnauthorizedAccess! restart application as Administrator.
                        SyvoFen.Util.WriteLog("Elevating " & Application.ExecutablePath, (2 <= DebugMode))
                        SyvoFen.Util.WriteLog(String.Join(" ", CmdArgs), (2 <= DebugMode))
                        Dim helper As New CSUACSelfElevation.Helper()
                        Dim proc As Process = helper.ElevateProcess(Application.ExecutablePath, _
                                                                    ("""" & String.Join("""" & " " & """", CmdArgs)) & """" & " retry", _
                                                                    System.Diagnostics.ProcessWindowStyle.Normal)

                        If proc IsNot Nothing Then
                            proc.WaitForExit()
                        End If

                        ' then do nothing, just exit!
                        SyvoFen.Util.WriteLog("I'm back!", (2 <= DebugMode))
                    End If
                End If
            Catch ex2 As System.Exception
                ' Shows the original exception ex, not ex2, so the user sees the failure that
                ' triggered elevation.
                MessageBox.Show("以下のエラーが発生しました。このプログラムを管理者として実行しても同じエラーが発生する場合はプログラムの配布元にご連絡ください。" & _
                            vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, My.Forms.tora3auxForm.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)

            End Try
        End Try

        ' Checking update Information no2.tar.lzhというファイル、中の更新ファイルリストファイル
        ' を取ってくる
        strMessage = SyvoFen.ClassUpdate.getUpdateInfo(iniServer, strBuffer, bExecApp, DebugMode)
        ' When no usable update info was fetched, offline-capable apps (nOffline = 1) still start.
        ' All others end here.
        If bExecApp = False Then
            ' 更新できなかった（失敗or更新情報が無いor更新の必要が無い）
            If iniServer.nOffline = 1 Then
                ' オフライン扱い
                bExecApp = True
                If Not bCheckOnly Then
                    MessageBox.Show("更新情報の取得ができませんでした。" & vbLf & _
                                                "しばらく経ってからお試し下さい。" & vbLf & _
                                                "（" & strMessage & "）" & vbLf & vbLf & _
                                                iniServer.sAppName & "は起動します。", _
                                                iniServer.sAppName & "の更新", _
                                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' サーバーがダウンしているとか、Internetに接続されていない場合はこっちのflgは0
                    SyvoFen.Util.WriteLog(strMessage, (2 <= DebugMode))
                End If
            Else
                ' オフライン非対応プログラムは終了
                If Not bCheckOnly Then
                    MessageBox.Show("更新情報の取得ができませんでした。" & vbLf & _
                                    "しばらく経ってからお試し下さい。" & vbLf & _
                                    "（" & strMessage & "）" & vbLf & vbLf & _
                                    "取得できるようになるまで" & iniServer.sAppName & "は起動できません。" _
                                    , _
                                    iniServer.sAppName & "の更新", _
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    SyvoFen.Util.WriteLog(strMessage, (2 <= DebugMode))
                End If
                Application.Exit()
                Exit Sub
            End If
        Else
            ' Only applications without offline support start with bMustUpdate set.
            bMustUpdate = (iniServer.nOffline = 0)
            ' 編集された時間を比較し、それが同じか古ければその時刻が正しいはず
            ' その時刻と"UpdateDate="と言う文字列から始まっている行を比較し、
            ' 同じならバージョンは最新と判断する
            SyvoFen.ClassUpdate.checkUp2Date(strBuffer, lstFileList, strMessage, bMustUpdate, Domain, User, Caller, DebugMode)
            ' Exit code is the file count times 10, plus 1 when any update is mandatory.
            ' bMustUpdate starts True for apps with nOffline = 0, and each listed file's
            ' MustUpdate flag can also set it. Example: 3 files, one flagged MustUpdate, gives 31.
            If bCheckOnly Then
                If Not bMustUpdate Then
                    For pt As Integer = 0 To (lstFileList.Count - 1)
                        bMustUpdate = bMustUpdate Or lstFileList(pt).MustUpdate
                    Next
                End If
                Environment.ExitCode = lstFileList.Count * 10
                If bMustUpdate Then
                    Environment.ExitCode += 1
                End If
            Else
                Try
                    If 0 < lstFileList.Count Then
                        ' DLLファイルが行った事をする、正式名称FileDownload.Download(lstFile)
                        Dim strRawDir As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
                        Dim psiDownloader As New ProcessStartInfo()
                        ' The downloader is looked up beside the entry assembly, with
                        ' FileDownload2.exe preferred over FileDownload.exe.
                        If IO.File.Exists(IO.Path.Combine(strRawDir, "FileDownload2.exe")) Then
                            psiDownloader.FileName = IO.Path.Combine(strRawDir, "FileDownload2.exe")
                        ElseIf IO.File.Exists(IO.Path.Combine(strRawDir, "FileDownload.exe")) Then
                            psiDownloader.FileName = IO.Path.Combine(strRawDir, "FileDownload.exe")
                        Else
                            psiDownloader.FileName = ""
                        End If

                        If psiDownloader.FileName <> "" Then
                            ' Settings are forwarded in the same prefixed form that Main parses,
                            ' so the downloader sees the same config, caller, domain, user and
                            ' retry state.
                            psiDownloader.Arguments = String.Format("""MyConf:{0}""", strMyConfFile)
                            If tora3auxForm.Caller <> "" Then
                                psiDownloader.Arguments += String.Format(" ""Caller:{0}""", tora3auxForm.Caller)
                            End If
                            If tora3auxForm.Domain <> "" Then
                                psiDownloader.Arguments += String.Format(" ""Domain:{0}""", tora3auxForm.Domain)
                            End If
                            If tora3auxForm.User <> "" Then
                                psiDownloader.Arguments += String.Format(" ""User:{0}""", tora3auxForm.User)
                            End If
                            If Retry Then
                                psiDownloader.Arguments += " retry"
                            End If
                            psiDownloader.ErrorDialog = True
                            If tora3auxForm.Caller <> "" Then
                                ' When a caller is known, the downloader runs in the caller's
                                ' folder.
                                psiDownloader.WorkingDirectory = IO.Path.GetDirectoryName(tora3auxForm.Caller)
                            End If
                            psiDownloader.WindowStyle = ProcessWindowStyle.Normal
                            SyvoFen.Util.WriteLog(String.Format("Call {0} / {1}", psiDownloader.FileName, psiDownloader.Arguments), (3 <= DebugMode))
                            Dim processDLL As Process = Process.Start(psiDownloader)
                            ' DLLが終わるのまで待つ
                            processDLL.WaitForExit()
                            SyvoFen.Util.WriteLog(String.Format("Return from {0} / {1}", psiDownloader.FileName, processDLL.ExitCode), (3 <= DebugMode))
                            ' A nonzero downloader exit code permits the launch; zero blocks it.
                            ' Example: exit code 1 makes bExecApp True.
                            bExecApp = processDLL.ExitCode <> 0
                            processDLL.Dispose()
                            processDLL = Nothing
                        Else
                            MessageBox.Show(String.Format("{0}が見つからないため、更新処理は行いませんでした。", strRawDir & "\FileDownload.exe"), _
                                            iniServer.sAppName & "の更新", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    End If
                    ' SELFファイルは削除しない(2.XXとの互換性のため)
                Catch ex As System.Exception
                    ' On any failure while downloading, only offline-capable apps may still
                    ' launch. The message prepared here is displayed only through the Retry branch
                    ' at the end.
                    bExecApp = (iniServer.nOffline = 1)
                    If bExecApp Then
                        strMessage = "更新しませんでした。" & vbLf & _
                            "できるだけ早めに更新して下さい。"
                    Else
                        strMessage = "更新しませんでした。" & vbLf & _
                            "更新が完了するまで" & iniServer.sAppName & "は起動できません。"
                    End If
                End Try
            End If
        End If

        ' 起動
        If bExecApp And (Not bNoExec) AndAlso Not bCheckOnly AndAlso iniServer.sExecute <> "" Then
            Try
                If IO.File.Exists(iniServer.sExecute) Then
                    ' 更新セットがすべてインストールされ、起動指定と起動アプリファイル名が
                    ' 記録されている時
                    Dim processInfo As New ProcessStartInfo()
                    processInfo.FileName = iniServer.sExecute
                    If Not sbParamString Is Nothing AndAlso 0 < sbParamString.Length Then
                        ' Substring(1) drops the leading space that the first forwarded argument
                        ' was given during parsing.
                        processInfo.Arguments = sbParamString.ToString().Substring(1)
                    End If
                    processInfo.WorkingDirectory = IO.Path.GetDirectoryName(iniServer.sExecute)
                    processInfo.WindowStyle = ProcessWindowStyle.Normal
                    SyvoFen.Util.WriteLog(String.Format("Run {0} / {1}", processInfo.FileName, processInfo.Arguments), (0 < DebugMode))
                    Process.Start(processInfo)
                Else
                    MessageBox.Show(String.Format("{0}が見つからないため {1}が起動できません。プログラムの開発元にご相談ください。", _
                                                   iniServer.sExecute, _
                                                   iniServer.sAppName), _
                                    iniServer.sAppName & "の更新", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Catch ex As System.Exception
                MessageBox.Show("以下のエラーが発生しました。プログラムの開発元にお問い合わせください。" & vbCrLf & ex.Message, _
                                iniServer.sAppName & "の更新", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            ' When nothing was launched, a retry run only reports strMessage. A normal run
            ' restarts the caller with "recall" plus the domain and user, provided the caller file
            ' still exists.
            If Retry Then
                If Not String.IsNullOrEmpty(strMessage) Then
                    MessageBox.Show(strMessage, iniServer.sAppName & "の更新", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                If Not bCheckOnly AndAlso Not String.IsNullOrEmpty(Caller) AndAlso IO.File.Exists(tora3auxForm.Caller) Then
                    Dim processInfo As New ProcessStartInfo()
                    processInfo.FileName = Caller
                    processInfo.Arguments = String.Format("recall ""Domain:{0}"" ""User:{1}""", Domain, User)
                    processInfo.WorkingDirectory = IO.Path.GetDirectoryName(Caller)
                    processInfo.WindowStyle = ProcessWindowStyle.Normal
                    SyvoFen.Util.WriteLog(String.Format("Recall {0} / {1}", processInfo.FileName, processInfo.Arguments), (0 < DebugMode))
                    Process.Start(processInfo)
                End If
            End If
        End If
        ' The closing log line is followed by an empty line, which separates runs in the log
        ' output.
        SyvoFen.Util.WriteLog(String.Format("*** Exit NPUpdater ({0}@{1} / Admin:{2}) ***", _
                            User, Domain, SyvoFen.Util.IsAdministrator), (0 < DebugMode))
        SyvoFen.Util.WriteLog("", (0 < DebugMode))

        Application.Exit()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the folder of the first "Caller:" argument if that file exists, else "". The search
    ''' stops at the first such argument even when its file is missing. No return type is declared,
    ''' so the result is typed Object.
    ''' </summary>
    Private Shared Function GetCallerDir(ByVal CmdArgs() As String)
        Dim curArg As String, OrigDir As String = ""
        For Each curArg In CmdArgs
            If curArg.IndexOf("Caller:") = 0 Then
                If Not IO.File.Exists(curArg.Substring(7)) Then
                    Exit For
                Else
                    OrigDir = IO.Path.GetDirectoryName(curArg.Substring(7))
                    Exit For
                End If
            End If
        Next
        GetCallerDir = OrigDir
    End Function

End Class
