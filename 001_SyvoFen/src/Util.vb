Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

'''*******************************************************************************
''' <summary>
''' 更新プログラム共通の処理
''' </summary>
'''*******************************************************************************
Public Class Util
    ''' <summary>
    ''' Relative key path used under HKEY_CURRENT_USER, or under HKEY_USERS\&lt;SID&gt; when another
    ''' user's pending updates are run.
    ''' </summary>
    Private Const RUNONCE_KEY As String = "Software\Microsoft\Windows\CurrentVersion\RunOnce"

    '''*******************************************************************************
    ''' <summary>
    ''' 一時フォルダのNPUpdater.logに書き込む（例外は出さない）
    ''' </summary>
    ''' <param name="sMessage">メッセージ</param>
    ''' <param name="bWrite">True:書き込む</param>
    '''*******************************************************************************
    Public Shared Sub WriteLog(ByVal sMessage As String, ByVal bWrite As Boolean)
        ' Callers pass a condition such as (1 <= nDebugMode), so logging is switched off by the
        ' caller without a check at every call site.
        If Not bWrite Then
            Return
        End If
        Try
            ' The log goes to the temp folder of the running process, one CRLF-ended line per
            ' call. Any I/O exception is swallowed, so a failed log write never stops an update.
            File.AppendAllText(Path.Combine(Path.GetTempPath(), "NPUpdater.log"), sMessage & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    '''*******************************************************************************
    ''' <summary>
    ''' 呼び出し元（空ならこのプログラム）のフォルダにあるtora3.iniのパス
    ''' </summary>
    ''' <param name="sCaller">呼び出し元の実行ファイル</param>
    ''' <returns>tora3.iniのパス、なければ空</returns>
    '''*******************************************************************************
    Public Shared Function GetCIniTora3FldPath(ByVal sCaller As String) As String
        ' GetBaseDir picks the caller's folder, or this program's own folder when no caller is
        ' given. A full path comes back only when tora3.ini exists there, otherwise "".
        Dim sIni As String = Path.Combine(GetBaseDir(sCaller), "tora3.ini")
        If File.Exists(sIni) Then
            Return Path.GetFullPath(sIni)
        End If
        Return ""
    End Function

    '''*******************************************************************************
    ''' <summary>
    ''' 環境変数を展開する。他のユーザーのときはプロファイルのフォルダをそのユーザーのものにする。
    ''' 相対パスは呼び出し元のフォルダから。
    ''' </summary>
    ''' <param name="sPath">パス</param>
    ''' <param name="bForUser">True:sUserのパスにする</param>
    ''' <param name="sUser">ユーザー名</param>
    ''' <param name="sCaller">呼び出し元の実行ファイル</param>
    ''' <returns>パス</returns>
    '''*******************************************************************************
    Public Shared Function ParsePath(ByVal sPath As String, ByVal bForUser As Boolean, Optional ByVal sUser As String = "", Optional ByVal sCaller As String = "") As String
        ' Variables are expanded first, so a value like %USERPROFILE%\x is already absolute before
        ' the profile swap and the rooted check below.
        Dim sResult As String = Environment.ExpandEnvironmentVariables(sPath)
        ' The profile is swapped only when bForUser is set and a user name is given that differs
        ' from the running user, compared without regard to case.
        If bForUser AndAlso sUser <> "" AndAlso String.Compare(sUser, Environment.UserName, True) <> 0 Then
            Dim sProfile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            If sResult.IndexOf(sProfile, StringComparison.OrdinalIgnoreCase) = 0 Then
                sResult = Path.Combine(Path.GetDirectoryName(sProfile), sUser) & sResult.Substring(sProfile.Length)
            End If
        End If
        ' A relative result is joined to the caller's folder. With no caller, an empty result or
        ' an already rooted path, the result is returned as it is.
        If sCaller <> "" AndAlso sResult <> "" AndAlso Not Path.IsPathRooted(sResult) Then
            sResult = Path.Combine(Path.GetDirectoryName(sCaller), sResult)
        End If
        Return sResult
    End Function

    '''*******************************************************************************
    ''' <summary>
    ''' 更新プログラムのフォルダ（相対パスは呼び出し元、空ならこのプログラムのフォルダから）
    ''' </summary>
    ''' <param name="sDir">フォルダ</param>
    ''' <param name="sCaller">呼び出し元の実行ファイル</param>
    ''' <returns>フルパス</returns>
    '''*******************************************************************************
    Public Shared Function GetUpdaterDir(ByVal sDir As String, ByVal sCaller As String) As String
        ' Path.Combine returns sDir unchanged when it is rooted, so an absolute updaterdir is
        ' kept. A relative one such as "../upd" is normalised by GetFullPath.
        Return Path.GetFullPath(Path.Combine(GetBaseDir(sCaller), sDir))
    End Function

    Private Shared Function GetBaseDir(ByVal sCaller As String) As String
        If String.IsNullOrEmpty(sCaller) Then
            Return Path.GetDirectoryName(Application.ExecutablePath)
        End If
        ' GetFullPath runs first, so a relative caller path is resolved against the current
        ' directory before its folder is taken.
        Return Path.GetDirectoryName(Path.GetFullPath(sCaller))
    End Function

    Public Shared Function GetFileVersion(ByVal sPath As String) As String
        ' Returns the version string from the file's version resource.
        Return FileVersionInfo.GetVersionInfo(sPath).FileVersion
    End Function

    Public Shared Function IsAdministrator() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Shared Function GetSidFromUsername(ByVal sDomain As String, ByVal sUser As String) As String
        ' Converts the account to its SID string, which names the user's hive under HKEY_USERS. An
        ' unknown account makes Translate throw.
        Return New NTAccount(sDomain, sUser).Translate(GetType(SecurityIdentifier)).Value
    End Function

    Public Shared Function GetUsernameFromArguments(ByVal args As String(), ByVal sDefault As String) As String
        Return GetArgumentValue(args, "User:", sDefault)
    End Function

    Public Shared Function GetDomainnameFromArguments(ByVal args As String(), ByVal sDefault As String) As String
        Return GetArgumentValue(args, "Domain:", sDefault)
    End Function

    ''' <summary>
    ''' The first argument that starts with the prefix wins, and the match is case-sensitive. For
    ''' example, "User:u1" with prefix "User:" gives "u1"; if no argument matches, sDefault is
    ''' returned.
    ''' </summary>
    Private Shared Function GetArgumentValue(ByVal args As String(), ByVal sPrefix As String, ByVal sDefault As String) As String
        For Each sArg As String In args
            If sArg.IndexOf(sPrefix) = 0 Then
                Return sArg.Substring(sPrefix.Length)
            End If
        Next
        Return sDefault
    End Function

    Public Shared Function IsRecall(ByVal args As String()) As Boolean
        ' Matches any argument that begins with "recall", so "recall" and "recallX" both count.
        Return Array.Exists(args, Function(sArg) sArg.IndexOf("recall") = 0)
    End Function

    Public Shared Function IsRetry(ByVal args As String()) As Boolean
        Return Array.Exists(args, Function(sArg) sArg.IndexOf("retry") = 0)
    End Function

    '''*******************************************************************************
    ''' <summary>
    ''' 次回ログオン時に登録された更新（np_copy_ / np_del_）を今実行する
    ''' </summary>
    ''' <param name="args">コマンドライン引数</param>
    ''' <param name="sDomain">ドメイン</param>
    ''' <param name="sUser">ユーザー名</param>
    ''' <param name="nDebugMode">デバッグモード</param>
    ''' <returns>True:1件以上実行した</returns>
    '''*******************************************************************************
    Public Shared Function UpdateByRegistory(ByVal args As String(), ByVal sDomain As String, ByVal sUser As String, ByVal nDebugMode As Integer) As Boolean
        Dim key As RegistryKey
        ' Another user's hive is opened only when running as administrator for a different user.
        ' Otherwise the current user's key is used, even if sUser names someone else.
        If IsAdministrator() AndAlso sUser <> "" AndAlso String.Compare(sUser, Environment.UserName, True) <> 0 Then
            key = Registry.Users.OpenSubKey(GetSidFromUsername(sDomain, sUser) & "\" & RUNONCE_KEY, True)
        Else
            key = Registry.CurrentUser.OpenSubKey(RUNONCE_KEY, True)
        End If
        ' Without a RunOnce key there is nothing pending, so the method reports that no update was
        ' run.
        If key Is Nothing Then
            Return False
        End If

        Dim bDone As Boolean = False
        Try
            ' コピーをすべて行ってから一時ファイルを削除する
            For Each sPrefix As String In New String() {"np_copy_", "np_del_"}
                ' The value names are fetched again for each prefix as an array, so deleting
                ' values inside the loop does not disturb the enumeration.
                For Each sName As String In key.GetValueNames()
                    If sName.StartsWith(sPrefix) Then
                        ' Values are expected in the form ` /c copy "from" "to"` or ` /c del
                        ' "from"`. The regex captures each quoted run, so the first capture is the
                        ' source and the second is the target.
                        Dim sCommand As String = CStr(key.GetValue(sName))
                        WriteLog(sName & " : " & sCommand, (1 <= nDebugMode))
                        Dim mcPaths As MatchCollection = Regex.Matches(sCommand, """([^""]*)""")
                        Dim sFrom As String = mcPaths(0).Groups(1).Value
                        If sPrefix = "np_copy_" Then
                            Dim sTo As String = mcPaths(1).Groups(1).Value
                            File.Copy(sFrom, sTo, True)
                            ' The target takes the source's write time, so a later check against
                            ' the list sees the file as up to date.
                            File.SetLastWriteTime(sTo, File.GetLastWriteTime(sFrom))
                        Else
                            File.Delete(sFrom)
                        End If
                        ' Each value is removed only after its action succeeds, so a rerun does
                        ' not repeat it. An exception leaves that value and all later ones in
                        ' place, and the Finally block still closes the key.
                        key.DeleteValue(sName)
                        bDone = True
                    End If
                Next
            Next
        Finally
            key.Close()
        End Try
        ' True as soon as at least one np_copy_ or np_del_ value has been carried out.
        Return bDone
    End Function

End Class
