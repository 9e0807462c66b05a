Imports System.Net
Imports System.Threading
Imports System.Text

Public Class ClassUpdate

    ''' <summary>
    ''' Builds the WebClient, then runs up to three rounds over sList1, sList2 and sList3, keeping
    ''' the first list text that downloads in sBuffer. Each failed round waits about 2 seconds (20 ×
    ''' 100 ms) while pumping UI messages, including after the third round. bExecApplication reports
    ''' whether any download succeeded. The return value is the last exception message seen, or ""
    ''' if none was raised.
    ''' </summary>
    Public Shared Function getUpdateInfo(ByVal cIniTora3 As ClassIniTora3, ByRef sBuffer As String, ByRef bExecApplication As Boolean, ByVal nDebugMode As Integer) As String

        Dim sWebClientMessage As String = ""
        Dim sExceptionMessage As String = ""
        Dim oWebClient As WebClient = Nothing
        Dim nReturn As Integer = SetWebClient(oWebClient, cIniTora3, sWebClientMessage)
        If -1 < nReturn Then
            ' SetWebClient returns -1 on success, so this logs only when the credentials step (1)
            ' or the proxy step (2) failed; the download loop still runs with the partly
            ' configured client.
            Util.WriteLog("SetWebClient" & vbTab & sWebClientMessage & vbCrLf, 5 <= nDebugMode)
        End If

        Dim IsOk As Boolean = False
        For i As Integer = 0 To 2
            'ファイル一覧取得 最大3回、失敗したら２秒待ちをしてみる

            DownloadString(IsOk, cIniTora3.sList1, oWebClient, sBuffer, sExceptionMessage)
            ' Once one call sets IsOk, the later calls in the round skip themselves, so the
            ' earliest list that succeeds is the one used.
            DownloadString(IsOk, cIniTora3.sList2, oWebClient, sBuffer, sExceptionMessage)
            DownloadString(IsOk, cIniTora3.sList3, oWebClient, sBuffer, sExceptionMessage)

            If IsOk Then
                Exit For
            End If

            For j As Integer = 1 To 20
                Thread.Sleep(100)
                Application.DoEvents()
            Next j
        Next i

        bExecApplication = IsOk
        Return sExceptionMessage

    End Function

    ''' <summary>
    ''' Does nothing when IsOk is already True, so a chain of calls stops at the first success. A
    ''' failure leaves IsOk False and sBuffer unchanged so the caller can move on to the next URL.
    ''' </summary>
    Public Shared Sub DownloadString(ByRef IsOk As Boolean, ByVal url As String, ByVal oWebClient As WebClient, ByRef sBuffer As String, ByRef exceptionMessage As String)

        ' URLs of 12 characters or fewer are skipped, so blank list entries are never requested.
        If Not IsOk AndAlso 12 < url.Length Then

            Try
                ' AppendTicks makes every request URL different, even when the same list is
                ' retried.
                sBuffer = oWebClient.DownloadString(AppendTicks(url))
                IsOk = True
            Catch ex As Exception
                exceptionMessage = ex.Message
                If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then
                    Select Case CType(CType(ex, WebException).Response, HttpWebResponse).StatusCode
                        Case HttpStatusCode.Unauthorized
                        Case HttpStatusCode.PaymentRequired
                        Case HttpStatusCode.Forbidden
                        Case HttpStatusCode.NotFound
                    End Select
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Polls every 100 ms for at most limit*10 polls (limit 10 gives 100 polls, about 10 s plus
    ''' event-processing time). Returns True if the browser is idle and Complete before the poll
    ''' count runs out, and False on timeout.
    ''' </summary>
    Public Shared Function WaitSec(ByVal browser As BrowserForm, Optional ByVal limit As Integer = 10) As Boolean
        Dim i As Integer = 0
        While (browser.Browser.IsBusy OrElse browser.Browser.ReadyState <> WebBrowserReadyState.Complete) AndAlso i < limit * 10
            Thread.Sleep(100)
            Application.DoEvents()
            i += 1
        End While
        Return i < limit * 10
    End Function

    ''' <summary>
    ''' Parses the downloaded list line by line, using case-insensitive section headers [update],
    ''' [message] and [other]. Update lines have the form path?url?date?time?size with an optional
    ''' sixth flag field. Files that are missing or outdated are appended to tfiTargets, which the
    ''' caller must create. Lines under [message] are collected into sMessage, and lines under
    ''' [other] are ignored.
    ''' </summary>
    Public Shared Sub checkUp2Date(ByVal sBuffer As String, ByRef tfiTargets As List(Of TargetFileInfo), ByRef sMessage As String, ByRef bMustUpdate As Boolean, ByVal sDomain As String, ByVal sUser As String, ByVal Caller As String, ByVal nDebugMode As Integer)

        Dim bIsTargetUpdate As Boolean
        Dim nSection As Integer = 0
        Dim fiUpdateFile As System.IO.FileInfo
        ' Stripping CR lets both CRLF and LF text split into lines on LF.
        sBuffer = sBuffer.Replace(vbCr, "")
        For Each line As String In sBuffer.Split(CChar(vbLf))

            bIsTargetUpdate = False
            ' The header line also falls through to the section Select below. There, "[update]"
            ' has fewer than 5 fields and is skipped, and "[message]" is excluded at the append.
            Select Case line.ToLower()
                Case "[update]"
                    nSection = 1
                Case "[message]"
                    nSection = 2
                Case "[other]"
                    nSection = 3
            End Select

            Select Case nSection
                Case 1
                    Dim sUpdateFile As String
                    Dim sUpdateUrl As String
                    Dim nSize As Integer
                    Dim sTargets As String() = line.Split("?"c)
                    ' Blank lines and headers land here. A lone "$$needed$$" line marks the update
                    ' as mandatory, subject to the check at the end.
                    If sTargets.GetLength(0) < 5 Then
                        If sTargets(0) = "$$needed$$" Then
                            bMustUpdate = True
                        End If
                        Continue For
                    Else
                        sUpdateFile = sTargets(0).Replace("/", "\")
                        sUpdateFile = Util.ParsePath(sUpdateFile, True, sUser, Caller)
                        sUpdateUrl = sTargets(1)
                        If (sUpdateUrl.IndexOf("http://") < 0 And sUpdateUrl.IndexOf("https://") < 0) Then sUpdateUrl = "https://" & sUpdateUrl
                        Dim sCreationDate As String = sTargets(2)
                        Dim sCreationTime As String = sTargets(3)
                        ' This conversion is outside the Try, so a non-numeric size throws out of
                        ' checkUp2Date.
                        nSize = CType(sTargets(4), Integer)

                        Try
                            If sUpdateFile <> "" Then
                                ' The target folder is created even if the file later turns out to
                                ' be up to date.
                                If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sUpdateFile)) Then
                                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sUpdateFile))
                                End If
                                If System.IO.File.Exists(sUpdateFile) Then
                                    ' A "$$once$$" flag means a file that already exists is never
                                    ' replaced.
                                    If 5 < sTargets.Length AndAlso sTargets(5) = "$$once$$" Then
                                        Util.WriteLog(sUpdateFile & " is up to date.", 4 <= nDebugMode)
                                        bIsTargetUpdate = False
                                    Else
                                        fiUpdateFile = New System.IO.FileInfo(sUpdateFile)
                                        Util.WriteLog(String.Format("Recent files{0} My files", vbTab), 3 <= nDebugMode)
                                        Util.WriteLog(nSize.ToString() & vbTab & fiUpdateFile.Length.ToString(), 3 <= nDebugMode)
                                        Util.WriteLog(String.Format("{1} {2}{0}{3}{0}({4})", vbTab, sCreationDate, sCreationTime, fiUpdateFile.CreationTime.ToString("yyyy/MM/dd HH:mm:ss"), Math.Abs(fiUpdateFile.CreationTime.Subtract(DateTime.ParseExact(sCreationDate & " " & sCreationTime, "yyyy/MM/dd HH:mm:ss", Nothing)).TotalSeconds).ToString()), 3 <= nDebugMode)
                                        ' With T as the listed date and time, the file is stale
                                        ' when both its creation and last-write times differ from
                                        ' T by at least 2 s, or when its creation time is within 2
                                        ' s of T but its size differs. Example: created 10:00:00,
                                        ' listed 10:00:01, 100 vs 120 bytes gives an update.
                                        ' Creation off by 5 minutes but last write within 2 s is
                                        ' treated as up to date.
                                        If (2.0 <= Math.Abs(fiUpdateFile.CreationTime.Subtract(DateTime.ParseExact(sCreationDate & " " & sCreationTime, "yyyy/MM/dd HH:mm:ss", Nothing)).TotalSeconds) AndAlso 2.0 <= Math.Abs(fiUpdateFile.LastWriteTime.Subtract(DateTime.ParseExact(sCreationDate & " " & sCreationTime, "yyyy/MM/dd HH:mm:ss", Nothing)).TotalSeconds)) OrElse (Math.Abs(fiUpdateFile.CreationTime.Subtract(DateTime.ParseExact(sCreationDate & " " & sCreationTime, "yyyy/MM/dd HH:mm:ss", Nothing)).TotalSeconds) < 2.0 AndAlso fiUpdateFile.Length <> nSize) Then
                                            bIsTargetUpdate = True
                                            Util.WriteLog(sUpdateFile & " is old file.", 2 <= nDebugMode)
                                        Else
                                            bIsTargetUpdate = False
                                            Util.WriteLog(sUpdateFile & " is up to date.", 4 <= nDebugMode)
                                        End If
                                        Util.WriteLog("", 3 < nDebugMode)
                                    End If
                                Else
                                    Util.WriteLog(sUpdateFile & " isn't existing.", 3 <= nDebugMode)
                                    bIsTargetUpdate = True
                                End If
                            End If
                        Catch ex As Exception
                            ' Any failure, such as an unparseable date or a folder that can't be
                            ' created, leaves the file off the update list.
                            bIsTargetUpdate = False
                        End Try

                        If bIsTargetUpdate Then
                            ' A sixth field of "$$needed$$" sets MustUpdate, and "$$hoped$$" sets
                            ' AllowObsolete.
                            tfiTargets.Add(New TargetFileInfo(sUpdateUrl, sUpdateFile, nSize, sCreationDate, sCreationTime, 5 < sTargets.Length AndAlso sTargets(5) = "$$needed$$", 5 < sTargets.Length AndAlso sTargets(5) = "$$hoped$$"))
                        End If

                    End If

                Case 2
                    If line.ToLower() <> "[message]" Then sMessage = sMessage & line & vbCrLf

            End Select
        Next

        ' Removes the CRLF that follows the last collected message line.
        sMessage = sMessage.TrimEnd(vbCrLf.ToCharArray())

        ' No recognized header was seen, so any collected text is replaced with a not-found
        ' notice.
        If nSection = 0 Then
            sMessage = "更新情報が見つかりませんでした。"
        End If

        ' A mandatory update stays mandatory only if some target disallows obsolete files. With an
        ' empty target list, DoesAllowObsolete returns True, so bMustUpdate becomes False.
        bMustUpdate = bMustUpdate And Not TargetFileInfo.DoesAllowObsolete(tfiTargets)

    End Sub

    ''' <summary>
    ''' Returns -1 on success and clears sMessage. It returns 1 if setting credentials threw and 2
    ''' if setting the proxy threw. oWebClient is assigned before either step, so the caller gets a
    ''' client even on failure, and list text is decoded as Shift-JIS.
    ''' </summary>
    Public Shared Function SetWebClient(ByRef oWebClient As WebClient, ByVal cIniTora3 As ClassIniTora3, ByRef sMessage As String) As Integer

        oWebClient = New WebClient()
        oWebClient.Encoding = Encoding.GetEncoding("Shift-JIS")

        Try
            ' Credentials are set only when both the user and the password are non-empty.
            If Not String.IsNullOrEmpty(cIniTora3.sUser) AndAlso Not String.IsNullOrEmpty(cIniTora3.sPassword) Then
                oWebClient.Credentials = New NetworkCredential(cIniTora3.sUser, cIniTora3.sPassword)
            End If
        Catch ex As Exception
            sMessage = ex.Message
            Return 1
        End Try

        Try

            oWebClient.Proxy = cIniTora3.Proxy

        Catch ex As Exception
            sMessage = ex.Message
            Return 2
        End Try

        sMessage = ""
        Return -1

    End Function

    ''' <summary>
    ''' Appends xox=&lt;current DateTime.Now.Ticks&gt;, using &amp; when the URL already has a
    ''' query. For example, "h/list.txt" becomes "h/list.txt?xox=…" and "h/l?a=1" becomes
    ''' "h/l?a=1&amp;xox=…".
    ''' </summary>
    Public Shared Function AppendTicks(ByVal url As String) As String

        Dim sBuilder As New StringBuilder
        sBuilder.Append(url)
        If url.Contains("?") Then
            sBuilder.Append("&")
        Else
            sBuilder.Append("?")
        End If
        sBuilder.AppendFormat("xox={0}", System.DateTime.Now.Ticks)
        Return sBuilder.ToString()

    End Function

End Class

''' <summary>
''' Read-only record of one file to download, built by checkUp2Date from an [update] line.
''' </summary>
Public Class TargetFileInfo
    Private sFile As String
    Private sFileNoPath As String
    Private sURL As String
    Private nSize As Integer
    Private sTimestamp As String
    Private bMustUpdate As Boolean
    Private bAllowObsolete As Boolean

    Public ReadOnly Property File() As String
        Get
            Return sFile
        End Get
    End Property

    Public ReadOnly Property FileNoPath() As String
        Get
            Return sFileNoPath
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            Return sURL
        End Get
    End Property

    Public ReadOnly Property Timestamp() As String
        Get
            Return sTimestamp
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return nSize
        End Get
    End Property

    Public ReadOnly Property MustUpdate() As Boolean
        Get
            Return bMustUpdate
        End Get
    End Property

    Public ReadOnly Property AllowObsolete() As Boolean
        Get
            Return bAllowObsolete
        End Get
    End Property

    Public Sub New(ByVal Url As String, ByVal Filename As String, ByVal Size As Integer, ByVal CreationDate As String, ByVal CreationTime As String, ByVal MustUpdate As Boolean, ByVal AllowObsolete As Boolean)
        sURL = Url
        sFile = Filename
        sFileNoPath = System.IO.Path.GetFileName(Filename)
        nSize = Size
        ' Keeps the date and time joined by a space, the same form checkUp2Date parses.
        sTimestamp = CreationDate & " " & CreationTime
        bMustUpdate = MustUpdate
        bAllowObsolete = AllowObsolete
    End Sub

    ''' <summary>
    ''' Returns True only when every target has AllowObsolete set, and True for an empty list.
    ''' </summary>
    Public Shared Function DoesAllowObsolete(ByVal Targets As List(Of TargetFileInfo)) As Boolean

        Dim bRes As Boolean = True
        For i As Integer = 0 To Targets.Count - 1
            bRes = bRes And Targets(i).AllowObsolete
        Next
        Return bRes

    End Function

End Class
