Imports System.Data.SqlClient
Imports seldenix.business
Imports seldenix.common

''' <summary>
''' Finds the project that owns a state record and rebuilds the submitted record ids as script
''' lines.
''' </summary>
Public Class proj_state_detail_frame
    Inherits EstimateService

    Public sPguid, defM, sRecNum, sGuidArray, sRecGuid, lRecGuid, strSql, objRst, sProjsGuid As Object
    Public sAction, sActionType, sWAction, sWActionType, sWguid, sTguid, sWtype As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        sProjsGuid = Request.QueryString("eguid")
        strSql = "select pguid from proj_state where gguid=" & SqlEncode(sProjsGuid)
        ' A nonzero result means the query failed, so the page writes the error and stops.
        If OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' If no state record matches, sPguid stays unset.
        If Not objRst.Eof Then
            sPguid = objRst("pguid").Value.ToString
        End If
        defM = Request.QueryString("m")
        sAction = Request.QueryString("act")
        sActionType = Request.QueryString("acttype")
        '根据不同的调用事件选择页面的块状态,默认是显示所有
        If defM & "" = "" Then
            defM = "0"
        End If

        If Request.Form.Count <> 0 Then
            sRecNum = Request.Form("recnum") '记录数
            Dim sGuidList As String = Request.Form("guidlist") '获取guidlist
            ' An empty list still yields one element, so aGuidArray[0] becomes ''.
            Dim aGuidArray() As String = sGuidList.Split(","c) 'GuidArray用逗号分隔
            For lRecGuid = 0 To aGuidArray.Length - 1
                sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(aGuidArray(lRecGuid)) & "';" & vbNewLine
            Next
            ' The loop leaves the counter at the array length. Three ids end here as 3.
            lRecGuid = aGuidArray.Length
        Else
            lRecGuid = 0
            sRecNum = "0"
        End If
    End Sub

    Private Function JsStringEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        For Each c In s
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c OrElse c = "{"c OrElse c = "}"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
End Class
