' Reads the checker guid, the default tab index and the action and workflow parameters from the
' query string into public fields for the page markup. On a form post it turns the comma-separated
' guidlist into JavaScript statements that fill aGuidArray, and it keeps the posted recnum. Each
' guid passes through JsString before it goes into a quoted script literal.
Imports System.Data.SqlClient
Imports seldenix.common

Public Class chkr_detail_frame
    Inherits seldenix.business.CheckFormSetup

    Public sCguid
    Public defM
    Public sRecNum
    Public sGuidArray
    Public sRecGuid
    Public lRecGuid
    Public sAction As String
    Public sActionType As String
    Public sWAction As String
    Public sWActionType As String
    Public sWguid As String
    Public sTguid As String

#Region " Web Form 设计器生成的代码 "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器所必需的
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()

        sCguid = Me.Request.QueryString("cguid")
        defM = Me.Request.QueryString("m")
        sAction = Me.Request.QueryString("act")
        sActionType = Me.Request.QueryString("acttype")

        sWguid = Me.Request.QueryString("wguid") & ""
        sTguid = Me.Request.QueryString("tguid") & ""
        sWAction = Me.Request.QueryString("wact")
        sWActionType = Me.Request.QueryString("wacttype")

        ' Concatenating with "" makes a missing m parameter count as empty, so it falls back to
        ' the first tab, "0".
        If defM & "" = "" Then defM = "0"

        If Me.Request.Form.Count <> 0 Then
            sRecNum = Me.Request.Form("recnum")
            ' A missing or empty guidlist still splits into one empty element, so the loop writes
            ' one blank entry and the count becomes 1, not 0.
            Dim tGuidArray As String() = (Me.Request.Form("guidlist") & "").Split(",")
            For lRecGuid = 0 To tGuidArray.Length - 1
                sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsString(tGuidArray(lRecGuid)) & "';" & vbCrLf
            Next
            ' After the loop the counter holds the record count, so three guids give 3.
            lRecGuid = tGuidArray.Length
        Else
            lRecGuid = 0
            sRecNum = "0"
        End If

    End Sub

    Private Function JsString(ByVal s As String) As String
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
