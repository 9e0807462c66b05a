Imports System.IO
Imports System.Text

'''*******************************************************************************
''' <summary>
''' iniファイルの読み込み（セクション名・キー名の大文字小文字は区別しない）
''' </summary>
'''*******************************************************************************
Public Class cIni
    ''' <summary>
    ''' Maps section to keys to values. Both levels use ordinal ignore-case comparers, so "[UPDATE]"
    ''' and "Proxy" match "update" and "proxy".
    ''' </summary>
    Private dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    '''*******************************************************************************
    ''' <summary>
    ''' iniファイルを読み込む（ファイルがなければ空）
    ''' </summary>
    ''' <param name="sPath">iniファイルのパス</param>
    '''*******************************************************************************
    Public Sub New(ByVal sPath As String)
        ' A null, empty or missing path leaves dicSections empty, so every GetIniString call
        ' returns its default.
        If String.IsNullOrEmpty(sPath) OrElse Not File.Exists(sPath) Then
            Return
        End If
        Dim dicKeys As Dictionary(Of String, String) = Nothing
        ' The file is decoded as Shift_JIS, and each line is trimmed so that indented headers and
        ' keys are still recognised.
        For Each sLine As String In File.ReadAllLines(sPath, Encoding.GetEncoding("Shift_JIS"))
            sLine = sLine.Trim()
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                Dim sSection As String = sLine.Substring(1, sLine.Length - 2).Trim()
                ' A repeated section header reuses the existing dictionary, so keys from both
                ' blocks merge under one section.
                If Not dicSections.TryGetValue(sSection, dicKeys) Then
                    dicKeys = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    dicSections.Add(sSection, dicKeys)
                End If
            ElseIf dicKeys IsNot Nothing AndAlso 0 < sLine.IndexOf("=") Then
                ' The key is the text before the first "=", and the value is everything after it,
                ' both trimmed. For example, "APPNAME = 会計" gives key "APPNAME" and value "会計",
                ' and "a=b=c" gives value "b=c".
                Dim sKey As String = sLine.Substring(0, sLine.IndexOf("=")).Trim()
                ' 同じキーが複数あるときは最初のものを使う
                If Not dicKeys.ContainsKey(sKey) Then
                    dicKeys.Add(sKey, sLine.Substring(sLine.IndexOf("=") + 1).Trim())
                End If
            End If
        Next
    End Sub

    '''*******************************************************************************
    ''' <summary>
    ''' 値を取得する
    ''' </summary>
    ''' <param name="sSection">セクション名</param>
    ''' <param name="sKey">キー名</param>
    ''' <param name="sDefault">見つからないときの値</param>
    ''' <returns>値</returns>
    '''*******************************************************************************
    Public Function GetIniString(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Dim dicKeys As Dictionary(Of String, String) = Nothing
        Dim sValue As String = Nothing
        ' A key that is present with an empty value returns "", not sDefault; the default applies
        ' only when the section or the key is absent.
        If dicSections.TryGetValue(sSection, dicKeys) AndAlso dicKeys.TryGetValue(sKey, sValue) Then
            Return sValue
        End If
        Return sDefault
    End Function

End Class
