' Builds the JavaScript record lists for a frame that steps through task records. It reads the
' task id, project guid, state filter and menu index from the request. When a form is posted, it
' splits the comma-separated guidlist into matching aGuidArray and aPGuidArray assignment
' statements. JsString escapes every value written into those script literals.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common

Public Class plan_detail_frame
    Inherits System.Web.UI.Page


    Protected gPguid As String
    Protected defM
    Protected sRecNum, sGuidArray, sRecGuid, lRecGuid, arrGuids, sPGuidArray, states, sTiid

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页面的用户代码
        '0.写入页面头
        utils.WriteAspHeader()

        '1.检查登录
        utils.LoginCheck()

        sTiid = Request.QueryString("tiid")
        gPguid = Request.QueryString("pguid")
        If gPguid = "" Then gPguid = utils.getLastPCd()

        states = Request.QueryString("states")
        If Trim(states) = "" Then states = "NP"

        defM = Request.QueryString("m")
        ' The menu index falls back from the query string to the posted field, then to "0".
        ' Appending "" turns Nothing into an empty string before each test.
        If defM & "" = "" Then defM = Request.Form("m") & ""
        If defM & "" = "" Then defM = "0"

        '遍差并写入任务数组
        If Request.Form.Count <> 0 Then
            sRecNum = Request.Form("recnum")
            ' If guidlist is absent it becomes an empty string, and Split returns one empty entry,
            ' so index 0 is still written as an empty literal.
            Dim strArray() As String = (Request.Form("guidlist") & "").Split(",")
            For lRecGuid = 0 To strArray.Length - 1
                ' An entry "taskguid|projguid" carries its own project guid, while a bare guid
                ' takes the page's gPguid, so both arrays share each index.
                If InStr(strArray(lRecGuid), "|") > 0 Then
                    arrGuids = Split(strArray(lRecGuid), "|")
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsString(arrGuids(0)) & "';" & vbCrLf
                    sPGuidArray = sPGuidArray & "aPGuidArray[" & lRecGuid & "] = '" & JsString(arrGuids(1)) & "';" & vbCrLf
                Else
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsString(strArray(lRecGuid)) & "';" & vbCrLf
                    sPGuidArray = sPGuidArray & "aPGuidArray[" & lRecGuid & "] = '" & JsString(gPguid) & "';" & vbCrLf
                End If
            Next
            lRecGuid = lRecGuid + 1
        Else
            lRecGuid = 0
            sRecNum = "0"
        End If

    End Sub

    Private Function JsString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        For i = 0 To s.Length - 1
            Dim c As Char = s.Chars(i)
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
