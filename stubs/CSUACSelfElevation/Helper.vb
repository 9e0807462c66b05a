' Stand-in for the User Account Control self-elevation helper, which this machine can't have:
' the answers come from WindowsPrincipal's Administrator role, and a process that is not one
' gets no elevation (Nothing, as when the user declines the prompt).
Imports System.Security.Principal

Public Class Helper

    Public Function IsRunAsAdmin() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Function IsUserInAdminGroup() As Boolean
        Return IsRunAsAdmin()
    End Function

    Public Function IsProcessElevated() As Boolean
        Return IsRunAsAdmin()
    End Function

    Public Function ElevateProcess(ByVal sPath As String, ByVal sArguments As String, ByVal nStyle As ProcessWindowStyle) As Process
        If Not IsRunAsAdmin() Then
            Return Nothing
        End If
        Dim psi As New ProcessStartInfo(sPath, sArguments)
        psi.Verb = "runas"
        psi.WindowStyle = nStyle
        Return Process.Start(psi)
    End Function

End Class
