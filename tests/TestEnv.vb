Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a folder a test, the built programs copied into it and run under mono
''' with that folder as TEMP, an update server on a free loopback port, and the windows on the display.
''' </summary>
Public Module TestEnv
    Public ReadOnly BinDir As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "..", "..", "bin"))
    Public Const RUNONCE_KEY As String = "Software\Microsoft\Windows\CurrentVersion\RunOnce"
    Public ReadOnly SJIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    ''' <summary>The time the tests' update lists give their files.</summary>
    Public ReadOnly dtList As New Date(2026, 12, 1, 9, 0, 0)

    Public Function NewDir() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "npu-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>Copies the named programs of bin/ (and the libraries they load) into sDir; "from=to" renames.</summary>
    Public Sub CopyPrograms(ByVal sDir As String, ParamArray names As String())
        Directory.CreateDirectory(sDir)
        For Each sName As String In names.Concat({"SyvoFen.dll", "CSUACSelfElevation.dll"})
            Dim parts As String() = sName.Split("="c)
            File.Copy(Path.Combine(BinDir, parts(0)), Path.Combine(sDir, parts(parts.Length - 1)), True)
        Next
    End Sub

    Public Sub WriteSjis(ByVal sPath As String, ByVal ParamArray lines As String())
        File.WriteAllText(sPath, String.Join(vbCrLf, lines) & vbCrLf, SJIS)
    End Sub

    ''' <summary>A stand-in application: a script &lt;name&gt;.sh that writes its arguments, one a line, to &lt;name&gt;.out beside it.</summary>
    Public Function WriteApp(ByVal sDir As String, Optional ByVal sName As String = "app") As String
        Dim sApp As String = Path.Combine(sDir, sName & ".sh")
        File.WriteAllText(sApp, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > """ & Path.Combine(sDir, sName & ".out") & """" & vbLf)
        Process.Start("chmod", "+x " & sApp).WaitForExit()
        Return sApp
    End Function

    ''' <summary>Starts a program under mono with sTemp as TEMP; as sUser (through runuser) when one is given, with sTemp as its home and the display's key.</summary>
    Public Function Start(ByVal sExe As String, ByVal sArgs As String, ByVal sTemp As String, Optional ByVal sUser As String = "") As Process
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(sExe)
        psi.EnvironmentVariables("TEMP") = sTemp
        psi.EnvironmentVariables("TMPDIR") = sTemp
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        If sUser <> "" Then
            Dim sAuth As String = Path.Combine(sTemp, "xauth")
            If File.Exists(psi.EnvironmentVariables("XAUTHORITY")) Then File.Copy(psi.EnvironmentVariables("XAUTHORITY"), sAuth, True)
            Process.Start("chmod", "-R a+rwX " & sTemp).WaitForExit()
            psi.EnvironmentVariables("XAUTHORITY") = sAuth
            psi.EnvironmentVariables("HOME") = sTemp
            psi.Arguments = "-p -u " & sUser & " -- mono " & psi.Arguments
            psi.FileName = "runuser"
        End If
        Return Process.Start(psi)
    End Function

    ''' <summary>Runs a program to its end and returns its exit code.</summary>
    Public Function Run(ByVal sExe As String, ByVal sArgs As String, ByVal sTemp As String, Optional ByVal sUser As String = "") As Integer
        Using p As Process = Start(sExe, sArgs, sTemp, sUser)
            If Not p.WaitForExit(90000) Then
                p.Kill()
                Throw New TimeoutException(sExe & " " & sArgs)
            End If
            Return p.ExitCode
        End Using
    End Function

    Public Function ReadLog(ByVal sTemp As String) As String
        Dim sLog As String = Path.Combine(sTemp, "NPUpdater.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>Waits until fnDone holds, up to nSeconds.</summary>
    Public Function WaitUntil(ByVal fnDone As Func(Of Boolean), Optional ByVal nSeconds As Integer = 60) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(nSeconds)
        While Not fnDone()
            If dtEnd < Date.Now Then Return False
            Thread.Sleep(200)
        End While
        Return True
    End Function

    ''' <summary>The titles of the windows on the display (a button is a window of its own).</summary>
    Public Function WindowNames() As String()
        Dim psi As New ProcessStartInfo("xdotool", "search --name . getwindowname %@")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.StandardOutputEncoding = Encoding.UTF8
        Using p As Process = Process.Start(psi)
            Dim sNames As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sNames.Split(CChar(vbLf))
        End Using
    End Function

    ''' <summary>Waits for the message box titled sTitle, then clicks its button sButton until the box is gone.</summary>
    Public Function AnswerBox(ByVal sTitle As String, Optional ByVal sButton As String = "OK") As Boolean
        If Not WaitUntil(Function() WindowNames().Any(Function(s) s.Contains(sTitle)) AndAlso WindowNames().Contains(sButton), 40) Then Return False
        Return WaitUntil(Function()
                             Process.Start("xdotool", "search --name ^" & sButton & "$ mousemove --window %1 5 5 click 1").WaitForExit()
                             Thread.Sleep(1000)
                             Return Not WindowNames().Contains(sButton)
                         End Function, 30)
    End Function

    ''' <summary>Whether the program ended by itself within 20 s; one that didn't is ended.</summary>
    Public Function Ended(ByVal p As Process) As Boolean
        If p.WaitForExit(20000) Then Return True
        p.Kill()
        Return False
    End Function

    Public Function RunOnceKey() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey(RUNONCE_KEY)
    End Function

    ''' <summary>Leaves one replacement pending (none other) as dlForm.setRunOnce writes it; returns the temp copy.</summary>
    Public Function PendingCopy(ByVal sName As String, ByVal sTarget As String, ByVal sContent As String) As String
        Dim sTemp As String = Path.Combine(NewDir(), sName)
        File.WriteAllText(sTemp, sContent)
        Using key As RegistryKey = RunOnceKey()
            For Each sLeft As String In key.GetValueNames().Where(Function(s) s.StartsWith("np_"))
                key.DeleteValue(sLeft)
            Next
            key.SetValue("np_copy_" & sName, " /c copy """ & sTemp & """ """ & sTarget & """")
            key.SetValue("np_del_" & sName, " /c del """ & sTemp & """")
        End Using
        Return sTemp
    End Function
End Module

''' <summary>Serves the files of a folder on a free loopback port and records the requests.</summary>
Public Class ListServer
    Implements IDisposable
    Public ReadOnly Url As String
    Public ReadOnly Requests As New List(Of String)
    Private ReadOnly oListener As New HttpListener()
    Private ReadOnly sServed As String

    Public Sub New(ByVal sRoot As String, Optional ByVal bBasicAuth As Boolean = False)
        Dim oPort As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oPort.Start()
        Url = String.Format("http://127.0.0.1:{0}/", CType(oPort.LocalEndpoint, IPEndPoint).Port)
        oPort.Stop()
        oListener.Prefixes.Add(Url)
        If bBasicAuth Then oListener.AuthenticationSchemes = AuthenticationSchemes.Basic
        oListener.Start()
        sServed = sRoot
        oListener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ByVal ar As IAsyncResult)
        Try
            Dim ctx As HttpListenerContext = oListener.EndGetContext(ar)
            oListener.BeginGetContext(AddressOf Answer, Nothing)
            Dim sUser As String = If(ctx.User Is Nothing, "", CType(ctx.User.Identity, HttpListenerBasicIdentity).Name & ":" & CType(ctx.User.Identity, HttpListenerBasicIdentity).Password & " ")
            SyncLock Requests
                Requests.Add(sUser & ctx.Request.RawUrl)
            End SyncLock
            Dim sFile As String = Path.Combine(sServed, ctx.Request.Url.AbsolutePath.TrimStart("/"c))
            If File.Exists(sFile) Then
                Dim data As Byte() = File.ReadAllBytes(sFile)
                ctx.Response.OutputStream.Write(data, 0, data.Length)
            Else
                ctx.Response.StatusCode = 404
            End If
            ctx.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Close()
    End Sub
End Class

''' <summary>An update site: the list and files served from srv/, the caller (a script that records a recall) in app/, TEMP in tmp/.</summary>
Public Class Site
    Implements IDisposable
    Public ReadOnly Root As String = NewDir()
    Public ReadOnly Srv As String = Path.Combine(Root, "srv")
    Public ReadOnly AppDir As String = Path.Combine(Root, "app")
    Public ReadOnly Temp As String = Path.Combine(Root, "tmp")
    Public ReadOnly Caller As String
    Public ReadOnly Server As ListServer

    Public Sub New(Optional ByVal bBasicAuth As Boolean = False)
        Directory.CreateDirectory(Srv)
        Directory.CreateDirectory(AppDir)
        Directory.CreateDirectory(Temp)
        Caller = WriteApp(AppDir, "caller")
        Server = New ListServer(Srv, bBasicAuth)
    End Sub

    ''' <summary>Serves a file and returns its list line (path?url?date?time?size[?flag]).</summary>
    Public Function Offer(ByVal sName As String, ByVal sContent As String, ByVal dt As Date, Optional ByVal sFlag As String = "", Optional ByVal nSize As Integer = -1) As String
        File.WriteAllText(Path.Combine(Srv, sName), sContent)
        Return String.Format("{0}?{1}{0}?{2:yyyy\/MM\/dd}?{2:HH\:mm\:ss}?{3}{4}", sName, Server.Url, dt, If(nSize < 0, sContent.Length, nSize), If(sFlag = "", "", "?" & sFlag))
    End Function

    Public Sub WriteList(ByVal ParamArray lines As String())
        WriteSjis(Path.Combine(Srv, "list.txt"), lines)
    End Sub

    ''' <summary>Writes settings ([update] with list1 on this site, then the given lines) and returns the path.</summary>
    Public Function Settings(ByVal sPath As String, ByVal ParamArray lines As String()) As String
        WriteSjis(sPath, {"[update]", "list1=" & Server.Url & "list.txt"}.Concat(lines).ToArray())
        Return sPath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class
