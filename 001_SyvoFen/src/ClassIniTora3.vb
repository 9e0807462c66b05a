Imports System.Net

'''*******************************************************************************
''' <summary>
''' 更新の設定（tora3.ini / npu.ini / MyConf: の [update] セクション）
''' </summary>
'''*******************************************************************************
Public Class ClassIniTora3
    ''' <summary>更新リストのURL（順に試す）</summary>
    Public sList1 As String
    ''' <summary>
    ''' Fallback list URLs, tried after sList1; each is empty when its key is absent from the
    ''' [update] section.
    ''' </summary>
    Public sList2 As String
    Public sList3 As String
    ''' <summary>サーバーのアカウント</summary>
    Public sUser As String
    ''' <summary>
    ''' Read from the same section as sUser. An absent key leaves it empty rather than Nothing,
    ''' because every read in New passes "" as the default.
    ''' </summary>
    Public sPassword As String
    ''' <summary>1:更新リストが取得できなくてもアプリケーションを起動する</summary>
    Public nOffline As Integer
    ''' <summary>
    ''' Empty when the appname key is absent. With duplicate keys, the first one in the file wins,
    ''' because cIni keeps only the first.
    ''' </summary>
    Public sAppName As String
    ''' <summary>起動するアプリケーション</summary>
    Public sExecute As String
    ''' <summary>更新前に確認する</summary>
    Public bDisplayUpdateConfirmation As Boolean
    ''' <summary>
    ''' Kept private and exposed only through Proxy, which turns it into an IWebProxy each time it
    ''' is read.
    ''' </summary>
    Private sProxy As String

    '''*******************************************************************************
    ''' <summary>
    ''' 設定ファイルを読み込む
    ''' </summary>
    ''' <param name="sPath">設定ファイルのパス</param>
    '''*******************************************************************************
    Public Sub New(ByVal sPath As String)
        ' An empty or missing path gives a cIni with no sections, so every field below takes its
        ' default; ClassIniTora3("") is a valid all-defaults object.
        Dim oIni As New cIni(sPath)
        sList1 = oIni.GetIniString("update", "list1", "")
        sList2 = oIni.GetIniString("update", "list2", "")
        sList3 = oIni.GetIniString("update", "list3", "")
        sUser = oIni.GetIniString("update", "user", "")
        sPassword = oIni.GetIniString("update", "password", "")
        sProxy = oIni.GetIniString("update", "proxy", "")
        ' If the value is not an integer, TryParse sets nOffline to 0. For example, "yes" gives 0,
        ' and only a parsable "1" gives 1.
        Integer.TryParse(oIni.GetIniString("update", "offline", "0"), nOffline)
        sAppName = oIni.GetIniString("update", "appname", "")
        ' Environment variables are expanded with bForUser False and no caller. A relative execute
        ' value therefore stays relative here instead of being joined to a folder.
        sExecute = Util.ParsePath(oIni.GetIniString("update", "execute", ""), False)
        ' Confirmation is off only when the value is exactly "0". An empty value, "no" or an
        ' absent key all leave it True.
        bDisplayUpdateConfirmation = (oIni.GetIniString("update", "confirm", "1") <> "0")
    End Sub

    '''*******************************************************************************
    ''' <summary>
    ''' プロキシ（host:port、空ならシステムの既定）
    ''' </summary>
    '''*******************************************************************************
    Public ReadOnly Property Proxy() As IWebProxy
        Get
            ' An empty proxy setting means the system default proxy, so callers get the same
            ' shared instance back.
            If sProxy = "" Then
                Return WebRequest.DefaultWebProxy
            End If
            ' A new WebProxy is built from the host:port text on every read of the property.
            Return New WebProxy(sProxy)
        End Get
    End Property

End Class
