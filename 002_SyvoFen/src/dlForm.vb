Imports System.IO
Imports System.Net
Imports System.Text

Public Class dlForm
    ''' <summary>
    ''' Shared flag, set from the command line, that decides whether the worker's final message is
    ''' shown to the user on completion. It only ever turns on: once any argument starts with
    ''' "retry", later arguments cannot clear it.
    ''' </summary>
    Private Shared _retry As Boolean = False
    ''' <summary>
    ''' Shared path of the launching program. The Caller setter only stores a path that exists on
    ''' disk, so the value is either an existing file or empty.
    ''' </summary>
    Private Shared _caller As String = ""
    Public Shared Property Retry() As Boolean
        Get
            Return _retry
        End Get
        Set(ByVal value As Boolean)
            _retry = value
        End Set
    End Property
    Public Shared Property Caller() As String
        Get
            Return _caller
        End Get
        Set(ByVal value As String)
            ' Any path that does not exist resets the value to empty, so a bad argument clears a
            ' Caller that was set earlier.
            If File.Exists(value) Then
                _caller = value
            Else
                _caller = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' Domain and User come from the "Domain:" and "User:" arguments. They name the account whose
    ''' temp folder, RunOnce key and log lines the update work uses; empty means the current
    ''' account.
    ''' </summary>
    Private Shared _domain As String = ""
    Private Shared _user As String = ""
    Public Shared Property Domain() As String
        Get
            Return _domain
        End Get
        Set(ByVal value As String)
            _domain = value
        End Set
    End Property
    Public Shared Property User() As String
        Get
            Return _user
        End Get
        Set(ByVal value As String)
            _user = value
        End Set
    End Property
#Region "フォームのイベント"
    '''*******************************************************************************
    ''' <summary>
    ''' フォームを閉じるとき（処理なし）
    ''' </summary>
    ''' <param name="sender">イベント発生オブジェクト</param>
    ''' <param name="e">イベントアーギュメント</param>
    '''*******************************************************************************
    Private Sub dlForm_FormClosing( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.FormClosingEventArgs _
        ) Handles Me.FormClosing
    End Sub

    '''*******************************************************************************
    ''' <summary>
    ''' ロード時バックグラウンドワーカースタート
    ''' </summary>
    ''' <param name="sender">イベント発生オブジェクト</param>
    ''' <param name="e">イベントアーギュメント</param>
    '''*******************************************************************************
    Private Sub dlForm_Load( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles MyBase.Load
        ' Everything from argument parsing to file replacement runs on the background worker. The
        ' form only shows progress, and the process ends in RunWorkerCompleted.
        Me.bwUpdate.RunWorkerAsync()
    End Sub
#End Region

#Region "ダウンロード処理"
    '''****************************************************************************
    ''' <summary>
    ''' ダウンロード
    ''' </summary>
    ''' <param name="sender">イベント発生オブジェクト</param>
    ''' <param name="e">イベントアーギュメント</param>
    '''****************************************************************************
    Private Sub bwUpdate_DoWork( _
        ByVal sender As System.Object, _
        ByVal e As System.ComponentModel.DoWorkEventArgs _
        ) Handles bwUpdate.DoWork

        Dim Tora3Ini As ClassIniTora3 = Nothing
        Dim cTora3 As cIni = Nothing
        Dim nDebugMode As Integer = 0
        Dim arrsMessage As ArrayList
        Dim sBuffer As String = ""
        Dim sUpdaterDir As String = ""
        Dim bExecApp As Boolean = True
        Dim bMustUpdate As Boolean = False
        Dim sErr As String = ""
        Dim tfiTargets As New List(Of TargetFileInfo)
        Dim sTora3Ini As String = Nothing

        Dim sdBuf As New StringBuilder
        sdBuf.Append("Arguments : ")
        For Each sArg As String In My.Application.CommandLineArgs
            sdBuf.AppendFormat("{0}, ", sArg)
            ' IndexOf(...) = 0 means "the argument starts with". The prefix lengths match the
            ' Substring offsets: "MyConf:", "Caller:" and "Domain:" are 7 characters each, "User:"
            ' is 5. For example, "User:taro" gives "taro".
            Retry = Retry Or sArg.IndexOf("retry") = 0
            If sArg.IndexOf("MyConf:") = 0 Then
                If File.Exists(sArg.Substring(7)) Then
                    sTora3Ini = sArg.Substring(7)
                End If
            ElseIf sArg.IndexOf("Caller:") = 0 Then
                If File.Exists(sArg.Substring(7)) Then
                    Caller = sArg.Substring(7)
                End If
            ElseIf sArg.IndexOf("Domain:") = 0 Then
                Domain = sArg.Substring(7)
            ElseIf sArg.IndexOf("User:") = 0 Then
                User = sArg.Substring(5)
            End If
        Next
        ' The Caller must be parsed first, because the settings file, the updater directory and
        ' the debug level are all located relative to it. DebugMode stays 0 if the value does not
        ' parse, which turns off every log call guarded by 0 < nDebugMode.
        cTora3 = New cIni(Util.GetCIniTora3FldPath(Caller))
        sUpdaterDir = cTora3.GetIniString("update", "updaterdir", ".")
        sUpdaterDir = Util.ParsePath(sUpdaterDir, False, "", "")
        sUpdaterDir = Util.GetUpdaterDir(sUpdaterDir, Caller)
        Integer.TryParse(cTora3.GetIniString("other", "DebugMode", "0"), nDebugMode)
        Me.bwUpdate.ReportProgress(5)

        ' An explicit "MyConf:" path that exists wins. Otherwise tora3.ini in the updater
        ' directory is used, and failing that npu.ini, which is chosen without checking that it
        ' exists.
        If String.IsNullOrEmpty(sTora3Ini) Then
            If File.Exists(Path.Combine(sUpdaterDir, "tora3.ini")) Then
                sTora3Ini = Path.Combine(sUpdaterDir, "tora3.ini")
            Else
                sTora3Ini = Path.Combine(sUpdaterDir, "npu.ini")
            End If
        End If
        Tora3Ini = New ClassIniTora3(sTora3Ini)
        Util.WriteLog(String.Format("*** {0}({1}) ({2}@{3} / Admin:{4}) ***", _
            Path.GetFileName(Application.ExecutablePath), _
            Util.GetFileVersion(Application.ExecutablePath), _
            User, _
            Domain, _
            Util.IsAdministrator() _
        ), (0 < nDebugMode))
        Try
            Util.WriteLog("Tora3Ini : " & sTora3Ini, (0 < nDebugMode))
            ' Drops the last two characters. With arguments this removes the trailing ", ". With
            ' no arguments it turns "Arguments : " into "Arguments". The Try keeps a logging
            ' failure from stopping the update.
            sdBuf.Length -= 2
            Util.WriteLog(sdBuf.ToString, (2 <= nDebugMode))
        Catch exX As Exception
            Util.WriteLog(exX.Message, False)
        End Try
        Me.bwUpdate.ReportProgress(10, Tora3Ini.sAppName & "の更新")

        ' 最新のファイルの情報を取得する
        sErr = ClassUpdate.getUpdateInfo(Tora3Ini, sBuffer, bExecApp, nDebugMode)
        Me.bwUpdate.ReportProgress(15)

        ' bExecApp false means the update information could not be fetched. nOffline = 1 lets the
        ' application start anyway; any other value blocks it. In both cases the text returned by
        ' getUpdateInfo is quoted in parentheses inside the message.
        If Not bExecApp Then
            ' 更新できなかった
            If Tora3Ini.nOffline = 1 Then
                bExecApp = True
                sErr = "更新情報の取得ができませんでした。" & _
                    vbLf & _
                    "しばらく経ってからお試し下さい。" & _
                    vbLf & _
                    "（" & sErr & "）" & _
                    vbLf & _
                    vbLf & _
                    Tora3Ini.sAppName & _
                    "は起動します。"
            Else
                sErr = "更新情報の取得ができませんでした。" & _
                    vbLf & _
                    "しばらく経ってからお試し下さい。" & _
                    vbLf & _
                    "（" & sErr & "）" & _
                    vbLf & _
                    vbLf & _
                    "取得できるようになるまで" & _
                    Tora3Ini.sAppName & _
                    "は起動できません。"
            End If
        Else
            ' 更新するファイルの選択
            sErr = ""
            ' Updates are mandatory only when nOffline is 0. checkUp2Date fills tfiTargets with
            ' the files to replace and may put its own text in sErr.
            bMustUpdate = (Tora3Ini.nOffline = 0)
            ClassUpdate.checkUp2Date( _
                sBuffer, _
                tfiTargets, _
                sErr, _
                bMustUpdate, _
                Domain, _
                User, _
                Caller, _
                nDebugMode _
            )
            ' With no targets, sErr stays empty and bExecApp stays true, so the application starts
            ' silently. The confirmation prompt is built here only when checkUp2Date left sErr
            ' empty.
            If 0 < tfiTargets.Count Then
                If sErr = "" Then
                    If bMustUpdate Then
                        sErr = "更新が必要なファイルが見つかりました。" & vbCrLf & _
                            "更新しないとアプリケーションを起動できません。" & _
                            vbCrLf & _
                            "更新しますか?"
                    Else
                        sErr = "更新可能なファイルが見つかりました。" & vbCrLf & _
                            "更新しますか?"
                    End If
                End If
                Me.bwUpdate.ReportProgress(20, tfiTargets.Count)
                ' doUpdate may change bExecApp through its ByRef parameter, and its return value
                ' replaces sErr as the final message.
                sErr = doUpdate(Tora3Ini, tfiTargets, sErr, bMustUpdate, bExecApp, nDebugMode)
            End If
        End If

        ' 戻り値を設定する
        arrsMessage = New ArrayList()
        arrsMessage.Add(bExecApp)
        arrsMessage.Add(Tora3Ini.sExecute)
        arrsMessage.Add(sErr)
        arrsMessage.Add(Tora3Ini.sAppName)
        arrsMessage.Add(nDebugMode)
        e.Result = arrsMessage

    End Sub

    '''*******************************************************************************
    ''' <summary>
    ''' ダウンロードと更新
    ''' </summary>
    ''' <param name="cIniTora3">設定</param>
    ''' <returns>表示するメッセージ</returns>
    '''*******************************************************************************
    Private Function doUpdate( _
        ByVal cIniTora3 As ClassIniTora3, _
        ByVal tfiTargets As List(Of TargetFileInfo), _
        ByVal sMessage As String, _
        ByVal bMustUpdate As Boolean, _
        ByRef bExecApplication As Boolean, _
        ByVal nDebugMode As Integer _
    ) As String

        Dim oWebClient As WebClient = Nothing
        Dim sErr As String = ""
        Dim bSizeMismatch As Boolean = False
        Dim bDlFailed As Boolean = False
        Dim bCopyFailed As Boolean = False

        ' Downloads go first to the temp folder: the current process's temp folder when no User
        ' was passed, otherwise %TEMP% resolved for that user. If that folder is missing, the
        ' roaming ApplicationData folder with a trailing backslash is used instead.
        Dim sSaveFolder As String
        If User = "" Then
            sSaveFolder = Path.GetTempPath
        Else
            sSaveFolder = Util.ParsePath("%TEMP%", True, User, "")
        End If
        Util.WriteLog(String.Format( _
            "  SaveFolder : {0}", _
            sSaveFolder), _
            (0 < nDebugMode) _
        )
        If Not Directory.Exists(sSaveFolder) Then
            sSaveFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\"
        End If

        ' A non-negative return from SetWebClient causes its sErr text to be logged.
        If 0 <= ClassUpdate.SetWebClient(oWebClient, cIniTora3, sErr) Then
            Util.WriteLog(sErr, (0 < nDebugMode))
        End If

        Dim bMustErr As Boolean
        Dim bNoAccessRecalled As Boolean = False
        If 0 < tfiTargets.Count Then
            ' メッセージを表示して[はい]なら更新実行
            If Not cIniTora3.bDisplayUpdateConfirmation OrElse MessageBox.Show( _
                sMessage, _
                cIniTora3.sAppName & "の更新", _
                MessageBoxButtons.YesNo, _
                MessageBoxIcon.Information, _
                MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly) = Windows.Forms.DialogResult.Yes _
            Then

                ' From here on, sMessage holds the error detail from the last failing file, not
                ' the prompt. It is later wrapped in the summary text.
                sMessage = ""
                Dim sLineHead As String = "* "
                Util.WriteLog(sLineHead & tfiTargets.Count.ToString, (5 <= nDebugMode))
                For nCount As Integer = 0 To tfiTargets.Count - 1
                    Util.WriteLog(vbTab & nCount.ToString, (5 <= nDebugMode))
                    Dim sFileUrl As String = tfiTargets(nCount).URL
                    Dim sFilename As String = tfiTargets(nCount).File
                    Dim sFilenameNoPath As String = tfiTargets(nCount).FileNoPath
                    Dim nFileSize As Integer = tfiTargets(nCount).Size
                    Dim sTimestamp As String = tfiTargets(nCount).Timestamp
                    Dim bMust As Boolean = tfiTargets(nCount).MustUpdate
                    Dim bObsolete As Boolean = tfiTargets(nCount).AllowObsolete
                    ' A file counts as failed until saveFile reports success. A missing save
                    ' folder therefore fails every file in the loop.
                    Dim bFileFailed As Boolean = True
                    If Directory.Exists(sSaveFolder) Then

                        bFileFailed = saveFile(cIniTora3, sSaveFolder, sFilenameNoPath, oWebClient, _
                            sFileUrl, sMessage)
                        bDlFailed = bDlFailed Or bFileFailed

                        ' A failed download makes the whole update mandatory only if that
                        ' particular file is marked MustUpdate.
                        bMustUpdate = bMustUpdate Or (bFileFailed And bMust)
                    Else
                        bDlFailed = True
                        bMustUpdate = bMustUpdate Or bMust
                        sMessage = String.Format("{0}エラーの内容：" & "保存先のフォルダ {1} がありません。{0}", vbLf, sSaveFolder)
                    End If
                    If bFileFailed Then
                        Util.WriteLog(sFilename & " : 保存に失敗", (1 <= nDebugMode))
                        bMustErr = bMustErr Or (bMustUpdate And Not bObsolete) Or bMust
                    Else
                        Dim fiDl As FileInfo = New FileInfo(Path.Combine(sSaveFolder, sFilenameNoPath))
                        If fiDl.Length = nFileSize Then
                            Try
                                Util.WriteLog(String.Format("{0} => {1}", Path.Combine(sSaveFolder, sFilenameNoPath), sFilename), (1 <= nDebugMode))
                                ' The temp copy is installed by overwriting the target, stamping
                                ' it with the server timestamp, and then deleting the temp copy.
                                ' If any step throws, the fallback paths below take over.
                                File.Copy(Path.Combine(sSaveFolder, sFilenameNoPath), sFilename, True)
                                SetTimeStamp(sFilename, sTimestamp)
                                File.Delete(Path.Combine(sSaveFolder, sFilenameNoPath))
                            Catch ex As Exception
                                Util.WriteLog(ex.Message & vbCrLf & ex.StackTrace, (1 <= nDebugMode))
                                Dim oHelper As CSUACSelfElevation.Helper = New CSUACSelfElevation.Helper()
                                Util.WriteLog( _
                                    "--- " & _
                                    oHelper.IsProcessElevated().ToString & _
                                    vbTab & _
                                    oHelper.IsRunAsAdmin().ToString & _
                                    vbTab & _
                                    oHelper.IsUserInAdminGroup().ToString & _
                                    vbTab & _
                                    Util.IsAdministrator().ToString, _
                                    (4 <= nDebugMode) _
                                )
                                bCopyFailed = True
                                bMustErr = bMustErr Or (bMustUpdate And Not bObsolete) Or bMust
                                If TypeOf ex Is System.UnauthorizedAccessException AndAlso Not Util.IsAdministrator() Then
                                    ' 再起動すべき
                                    Util.WriteLog("--- Exit For ---", (4 <= nDebugMode))
                                    bNoAccessRecalled = True
                                    Exit For
                                Else
                                    ' Any other copy failure defers the replacement to the next
                                    ' logon. The temp file is stamped first so the later copy
                                    ' starts from a file that already has the target timestamp.
                                    SetTimeStamp(Path.Combine(sSaveFolder, sFilenameNoPath), sTimestamp)
                                    Try
                                        Util.WriteLog("--- setRunOnce ---", (1 <= nDebugMode))
                                        ' The value names embed the relative file name with
                                        ' backslashes replaced by hyphens. For example,
                                        ' "sub\a.dll" gives "np_copy_sub-a.dll" and
                                        ' "np_del_sub-a.dll". A RunOnce copy command is registered
                                        ' first, then a delete of the temp file.
                                        setRunOnce( _
                                            "np_copy_" & sFilenameNoPath.Replace("\", "-"), _
                                            Environment.GetEnvironmentVariable("ComSpec") & " /c copy " & _
                                                """" & Path.Combine(sSaveFolder, sFilenameNoPath) & """ " & _
                                                """" & sFilename & """", _
                                            nDebugMode _
                                        )
                                        setRunOnce( _
                                            "np_del_" & sFilenameNoPath.Replace("\", "-"), _
                                            Environment.GetEnvironmentVariable("ComSpec") & " /c del " & _
                                                """" & Path.Combine(sSaveFolder, sFilenameNoPath) & """", _
                                            nDebugMode _
                                        )
                                    Catch exX As Exception
                                        MessageBox.Show( _
                                            "プログラムの自動アップデートに失敗しました。" + vbCrLf + _
                                            "お手数ですがPCを再起動してお試しいただくか、" + vbCrLf + _
                                            "　　" & Path.Combine(sSaveFolder, sFilenameNoPath) & "を " & _
                                            Path.GetDirectoryName(sFilename) & "にコピーしてください。", _
                                            "申し訳ございません", _
                                            MessageBoxButtons.OK, _
                                            MessageBoxIcon.Information, _
                                            MessageBoxDefaultButton.Button1, _
                                            MessageBoxOptions.DefaultDesktopOnly _
                                        )
                                    End Try
                                End If
                            End Try
                        Else
                            Util.WriteLog(sFilename & " : ダウンロード失敗", (1 <= nDebugMode))
                            bSizeMismatch = True
                            bDlFailed = True
                            bMustErr = bMustErr Or (bMustUpdate And Not bObsolete) Or bMust
                        End If
                    End If
                    ' Spreads the loop over 15–95%. With 3 targets, nCount 2 gives 15 + 160/4 =
                    ' 55; with 2 targets, nCount 1 gives 15 + 80/3 ≈ 41.67, which CInt rounds to
                    ' 42.
                    Me.bwUpdate.ReportProgress(CInt(15 + (80 * nCount) / (tfiTargets.Count + 1)))
                Next

                ' 再起動が必要な場合
                If bNoAccessRecalled Then
                    Dim prcRecall As System.Diagnostics.Process
                    Dim oElevator As CSUACSelfElevation.Helper = New CSUACSelfElevation.Helper()
                    Try
                        ' Relaunches this executable with the same arguments, each wrapped in
                        ' double quotes. For example, the arguments a and b become "a" "b".
                        prcRecall = oElevator. _
                            ElevateProcess( _
                                Application.ExecutablePath, _
                                """" & _
                                    String.Join("""" & " " & """", New List(Of String)(My.Application.CommandLineArgs).ToArray) & _
                                """", _
                                ProcessWindowStyle.Normal _
                            )
                        Try
                            Util.WriteLog( _
                                "*** " & """" & _
                                    String.Join("""" & " " & """", New List(Of String)(My.Application.CommandLineArgs).ToArray) & _
                                """", _
                                1 <= nDebugMode _
                            )

                            ' If ElevateProcess returns Nothing, Exit Try skips the wait. The
                            ' Finally block still runs, and the flags from the loop decide the
                            ' outcome.
                            If prcRecall Is Nothing Then
                                Exit Try
                            End If
                            Util.WriteLog( _
                                "Recall: " & Application.ExecutablePath, _
                                1 <= nDebugMode _
                            )
                            prcRecall.WaitForExit()
                            ' The child's exit code comes from its own RunWorkerCompleted, which
                            ' exits with CInt(bExecApp): -1 for True, 0 for False. Any nonzero
                            ' code therefore means the elevated run allowed launch, so this run
                            ' clears its errors and returns an empty message.
                            bExecApplication = (prcRecall.ExitCode <> 0)
                            If bExecApplication Then
                                bCopyFailed = False
                                bMustErr = False
                                Return ""
                            End If

                        Finally
                            If Not prcRecall Is Nothing Then prcRecall.Dispose()
                        End Try
                    Catch exX As Exception
                        ' Reached when the elevation call throws; the message says administrator
                        ' rights are required.
                        sMessage = "ファイルの更新には管理者の権限が必要です。" + _
                            "管理者として実行してもこの状態が続くようでしたらアプリケーションの開発元にお問い合わせ下さい。"
                        Util.WriteLog(exX.Message, (1 <= nDebugMode))
                    End Try
                End If

                ' A mandatory update remains mandatory only if a blocking failure (bMustErr)
                ' actually occurred.
                bMustUpdate = bMustUpdate And bMustErr
                ' Not binds tighter than And, which binds tighter than Or. The result is true
                ' whenever the update is not mandatory; when it is mandatory, it is true only if
                ' no download or copy failed. For example, must = True with a copy failure gives
                ' False Or False = False.
                bExecApplication = Not bDlFailed And Not bCopyFailed And bMustUpdate Or _
                                    (Not bMustUpdate)

                ' The message is picked from three flags. bDlFailed splits into size mismatch
                ' versus save failure, and bCopyFailed means replacement waits for the next
                ' Windows start. A clean run with confirmation off returns an empty message, so
                ' nothing is shown.
                If bExecApplication Then
                    If bDlFailed Then
                        If bSizeMismatch Then
                            sMessage = "ダウンロードに失敗しています。" & sMessage & vbLf & _
                                "この状態が何度も続くようでしたらアプリケーションの開発元にお問い合わせ下さい。" & vbLf & _
                                cIniTora3.sAppName & "を起動します。"
                        Else
                            sMessage = "ファイルの保存に失敗しています。" & sMessage & vbLf & _
                                "ファイルの書き込み権限やディスクの空き容量が十分にあるかをご確認下さい。" & vbLf & _
                                cIniTora3.sAppName & "を起動します。"
                        End If
                    Else
                        If bCopyFailed Then
                            sMessage = "一部のファイルはWindowsの再起動後に更新されます。" + vbLf + _
                                cIniTora3.sAppName & "を起動します。"
                        Else
                            If cIniTora3.bDisplayUpdateConfirmation Then
                                sMessage = "更新が完了しました。" + vbLf + _
                                    cIniTora3.sAppName & "を起動します。"
                            Else
                                sMessage = ""
                            End If
                        End If
                    End If
                Else
                    If bDlFailed Then
                        If bSizeMismatch Then
                            sMessage = "ダウンロードに失敗しています。" & sMessage & vbLf & _
                                "この状態が何度も続くようでしたらアプリケーションの開発元にお問い合わせ下さい。" & vbLf & _
                                "更新が完了するまで" & cIniTora3.sAppName & "は起動できません。"
                        Else
                            sMessage = "ファイルの保存に失敗しています。" & sMessage & vbLf & _
                                "ファイルの書き込み権限やディスクの空き容量が十分にあるかをご確認下さい。" & vbLf & _
                                "更新が完了するまで" & cIniTora3.sAppName & "は起動できません。"
                        End If
                    Else
                        sMessage = "一部のファイルはWindowsの再起動後に更新されます。" + vbLf + _
                            "更新が完了するまで" & cIniTora3.sAppName & "は起動できません。"
                    End If
                End If
            Else
                ' Declining the dialog blocks launch if any target is marked MustUpdate, or if the
                ' update was already mandatory.
                For nCount As Integer = 0 To tfiTargets.Count - 1
                    bMustUpdate = bMustUpdate Or tfiTargets(nCount).MustUpdate
                Next
                bExecApplication = Not bMustUpdate
                If bExecApplication Then
                    sMessage = "更新しませんでした。" & vbLf & "できるだけ早めに更新して下さい。"
                Else
                    sMessage = "更新しませんでした。" & vbLf & "更新が完了するまで" & cIniTora3.sAppName & "は起動できません。"
                End If
            End If
        End If

        Return sMessage

    End Function

    '''*******************************************************************************
    ''' <summary>
    ''' ファイル保存
    ''' </summary>
    ''' <param name="cIniTora3">設定</param>
    ''' <param name="sSaveFolder">保存する場所</param>
    ''' <param name="sFileNoPath">ファイル名</param>
    ''' <param name="oWebClient">WebClientオブジェクト</param>
    ''' <param name="sURL">URL</param>
    ''' <param name="sMessage">エラーメッセージ</param>
    ''' <returns>True:失敗</returns>
    '''*******************************************************************************
    Private Function saveFile(ByVal cIniTora3 As ClassIniTora3, ByVal sSaveFolder As String, _
        ByVal sFileNoPath As String, ByVal oWebClient As WebClient, ByVal sURL As String, _
        ByRef sMessage As String) As Boolean

        ' Returns True on failure, the opposite of SetTimeStamp. On failure, sMessage is set
        ' through ByRef for the caller's summary.
        Dim bSaveFailed As Boolean
        Try
            bSaveFailed = False

            ' 保存可能かチェックする
            Dim sWriteCheck As New FileStream(Path.Combine(sSaveFolder, "try.txt"), FileMode.Create)
            sWriteCheck.Close()
            File.Delete(Path.Combine(sSaveFolder, "try.txt"))

            ' 保存する
            Dim nFailedCount As Integer
            nFailedCount = 0
            Do
                Try
                    ' AppendTicks is applied to the URL on each attempt. An HTTP 404 ends the
                    ' method at once with no retry.
                    oWebClient.DownloadFile(ClassUpdate.AppendTicks(sURL), Path.Combine(sSaveFolder, sFileNoPath))
                    Exit Do
                Catch ex As Exception
                    If TypeOf ex Is WebException AndAlso TypeOf DirectCast(ex, WebException).Response Is HttpWebResponse AndAlso _
                        DirectCast(DirectCast(ex, WebException).Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound Then
                        bSaveFailed = True
                        sMessage = "ファイル名：" + sFileNoPath + "をダウンロードできませんでした。"
                        Return bSaveFailed
                    End If
                    ' Any other error retries up to 3 attempts in total. After failure n, the loop
                    ' waits 30·n × 100 ms, so 3 s, 6 s and 9 s, including after the last attempt.
                    ' DoEvents runs between the sleeps.
                    nFailedCount += 1
                    sMessage = "ファイル名：" & Path.Combine(sSaveFolder, sFileNoPath) _
                        & vbLf & vbLf & "エラーの内容：ダウンロードに失敗しました"
                    For nCount As Integer = 1 To 30 * nFailedCount
                        Threading.Thread.Sleep(100)
                        Application.DoEvents()
                    Next
                End Try
            Loop While (3 > nFailedCount)
            ' The counter reaches 3 only when every attempt failed. A success exits the loop with
            ' the counter at 0–2.
            If 3 <= nFailedCount Then
                bSaveFailed = True
            End If

        Catch ex As Exception
            bSaveFailed = True
            sMessage = "保存先ファイル名：" & Path.Combine(sSaveFolder, sFileNoPath) & vbLf & vbLf & _
                "エラーの内容：このフォルダへの書き込み権限がありません"
        End Try

        Return bSaveFailed

    End Function

    '''*******************************************************************************
    ''' <summary>
    ''' タイムスタンプ変更
    ''' </summary>
    ''' <param name="sFilename">ファイル名</param>
    ''' <param name="sTimestamp">タイムスタンプ</param>
    ''' <returns>True:成功</returns>
    '''*******************************************************************************
    Private Shared Function SetTimeStamp(ByVal sFilename As String, ByVal sTimestamp As String) As Boolean
        Try
            ' The timestamp must match "yyyy/MM/dd HH:mm:ss" exactly, parsed with the current
            ' culture. A parse error or any file error returns False, and every caller here
            ' ignores that result.
            IO.File.SetCreationTime(sFilename, Date.ParseExact(sTimestamp, "yyyy/MM/dd HH:mm:ss", Nothing))
            IO.File.SetLastWriteTime(sFilename, Date.ParseExact(sTimestamp, "yyyy/MM/dd HH:mm:ss", Nothing))
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '''*******************************************************************************
    ''' <summary>
    ''' 次回ログオン時に実行するコマンドを登録する
    ''' </summary>
    ''' <param name="sName">登録名</param>
    ''' <param name="sValue">実行するコマンド</param>
    ''' <param name="nDebugMode">デバッグモード</param>
    '''*******************************************************************************
    Private Sub setRunOnce(ByVal sName As String, ByVal sValue As String, ByVal nDebugMode As Integer)
        Dim key As Microsoft.Win32.RegistryKey = Nothing

        Util.WriteLog("** setRunOnce", (0 < nDebugMode))
        ' An administrator process may not be running as the target account, so it writes to that
        ' account's hive under HKEY_USERS, found by the SID for Domain and User. Without
        ' administrator rights it writes to the current user's RunOnce key.
        If Util.IsAdministrator() Then
            Try
                key = Microsoft.Win32.Registry.Users.OpenSubKey( _
                    String.Format( _
                        "{0}\Software\Microsoft\Windows\CurrentVersion\RunOnce", _
                        Util.GetSidFromUsername(Domain, User) _
                    ), True _
                )
                Util.WriteLog( _
                    "Write to registory", _
                    (0 < nDebugMode) _
                )
                ' If the subkey cannot be opened, key is Nothing and SetValue throws. The command
                ' then falls through to the catch block.
                key.SetValue(sName, sValue)
                key.Close()
            Catch ex As Exception
                Util.WriteLog( _
                    ex.Message, _
                    (0 < nDebugMode) _
                )

                Util.WriteLog( _
                    String.Format( _
                        "Write to batch ({0})", _
                        Path.Combine(Util.ParsePath("%TEMP%", True, User, ""), _
                        "NPRunOnce.bat" _
                        ) _
                    ), _
                    (0 < nDebugMode) _
                )


                ' The fallback appends the command as one Shift_JIS line to NPRunOnce.bat in the
                ' target user's temp folder. Repeated failures add more lines to the same file.
                IO.File.AppendAllText( _
                    Path.Combine(Util.ParsePath("%TEMP%", True, User, ""), _
                        "NPRunOnce.bat" _
                    ), _
                    sValue & vbCrLf, _
                    System.Text.Encoding.GetEncoding("Shift_JIS") _
                )
            End Try
        Else
            Try
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
                    "Software\Microsoft\Windows\CurrentVersion\RunOnce", _
                    True _
                )
                ' In the non-administrator branch a failure is only logged, with no batch-file
                ' fallback, so the deferred copy is silently lost.
                key.SetValue(sName, sValue)
                key.Close()
            Catch ex As Exception
                Util.WriteLog( _
                    ex.Message, _
                    (0 < nDebugMode) _
                )
            End Try
        End If

    End Sub

#End Region

#Region "ダウンロード終了"
    '''****************************************************************************
    ''' <summary>
    ''' ダウンロード中の表示を変更する
    ''' </summary>
    ''' <param name="sender">イベント発生オブジェクト</param>
    ''' <param name="e">イベントアーギュメント</param>
    '''****************************************************************************
    Private Sub bwUpdate_ProgressChanged( _
        ByVal sender As System.Object, _
        ByVal e As System.ComponentModel.ProgressChangedEventArgs _
        ) Handles bwUpdate.ProgressChanged

        Try
            ' Values outside the progress bar's range throw, and the bar is then pinned at 100.
            Me.pbUpdate.Value = e.ProgressPercentage
        Catch exX As Exception
            Me.pbUpdate.Value = 100
        End Try
        If TypeOf (e.UserState) Is String Then
            Me.Text = CType(e.UserState, String)
        ElseIf TypeOf (e.UserState) Is Integer Then
            Me.lblStatus.Text = CInt(e.UserState).ToString & "個のファイルを更新中です"
        End If

    End Sub

    '''*******************************************************************************
    ''' <summary>
    ''' ダウンロード終了後
    ''' </summary>
    ''' <param name="sender">イベント発生オブジェクト</param>
    ''' <param name="e">イベントアーギュメント</param>
    '''*******************************************************************************
    Private Sub bwUpdate_RunWorkerCompleted( _
        ByVal sender As System.Object, _
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs _
        ) Handles bwUpdate.RunWorkerCompleted

        ' When the work failed, e.Result would rethrow its exception: end as not updated instead.
        If e.Error IsNot Nothing Then
            Environment.Exit(0)
        End If
        Dim bExecApp As Boolean = CType(CType(e.Result, ArrayList)(0), Boolean)
        Dim sExecute As String = CType(CType(e.Result, ArrayList)(1), String)
        Dim sErr As String = CType(CType(e.Result, ArrayList)(2), String)
        Dim sCaption As String = CType(CType(e.Result, ArrayList)(3), String)
        Dim nDebugMode As Integer = CType(CType(e.Result, ArrayList)(4), Integer)

        ' The message is shown only when the Retry flag is on; otherwise it is dropped without
        ' being displayed.
        If sErr <> "" AndAlso Retry Then
            MessageBox.Show(sErr, sCaption & "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, Windows.Forms.MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
        End If
        Util.WriteLog( _
            String.Format( _
                "*** Exit FileDownload ({0}@{1} / Admin:{2}) ***", _
                User, _
                Domain, _
                Util.IsAdministrator() _
            ), _
            (0 < nDebugMode) _
        )
        Environment.Exit(CInt(bExecApp))
    End Sub
#End Region

End Class
