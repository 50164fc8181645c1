Option Explicit On 

''' <summary>
''' Turns a posted comma-separated guid list into JavaScript assignment lines for aGuidArray and
''' aPGuidArray, together with the page mode and record number.
''' </summary>
Public Class cust_detail_frame
    Inherits System.Web.UI.Page

    '存放于aspx中的特例
    Protected defM 'string    '页面状态
    Protected sRecNum 'string    '记录总数
    Protected sGuidArray 'string    'GUID数组
    Protected sRecGuid 'string    '第一条记录的GUID
    Protected lRecGuid
    Protected sCguid
    Protected arrayGuid
    Protected arrGuids
    Protected sPGuidArray

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub


    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '标准的asp文件头
        common.utils.WriteAspHeader()
        '检查是否登录
        common.utils.LoginCheck()

        sCguid = Request.QueryString("cguid")

        '获取所选记录号，用于控制页面显示的上条、下条
        defM = Request.QueryString("m")
        ' m is read from the query string, then from the form, and falls back to "0".
        If defM & "" = "" Then
            defM = Request.Form("m") & ""
        End If
        If defM & "" = "" Then
            defM = "0"
        End If

        ' A nonzero form field count converts to True, so this branch runs only when fields were
        ' posted.
        If Request.Form.Count Then
            sRecNum = Request.Form("recnum")

            ' An entry may be "guid|pguid"; a plain entry is paired with cguid from the query
            ' string.
            arrayGuid = (Request.Form("guidlist") & "").Split(",")	' ,已使客户名不可为逗号，分隔符若和用户名相同的话就传不到客户列表页面。
            For lRecGuid = 0 To arrayGuid.Length - 1
                If InStr(arrayGuid(lRecGuid), "|") > 0 Then
                    arrGuids = Split(arrayGuid(lRecGuid), "|")
                    ' Values go through JsStringEncode because they are placed inside
                    ' single-quoted JavaScript literals.
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(arrGuids(0)) & "';" & vbCrLf
                    sPGuidArray = sPGuidArray & "aPGuidArray[" & lRecGuid & "] = '" & JsStringEncode(arrGuids(1)) & "';" & vbCrLf
                Else
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(arrayGuid(lRecGuid)) & "';" & vbCrLf
                    sPGuidArray = sPGuidArray & "aPGuidArray[" & lRecGuid & "] = '" & JsStringEncode(sCguid) & "';" & vbCrLf
                End If
            Next
            ' A VB For loop exits with its counter one past the last index, so 3 entries leave
            ' lRecGuid at 3 and this line raises it to 4.
            lRecGuid += 1
        Else
            lRecGuid = 0
            sRecNum = "0"
        End If

    End Sub

    Private Function JsStringEncode(ByVal value As Object) As String
        Dim s As String = value & ""
        Dim sb As New System.Text.StringBuilder(s.Length)
        Dim c As Char
        For Each c In s
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c OrElse c = "."c OrElse c = "{"c OrElse c = "}"c Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
