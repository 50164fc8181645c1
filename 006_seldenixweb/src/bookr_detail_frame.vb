' Builds the values a frameset page needs to step through a list of book records. On load, after
' the header and login check, it reads the book id and the start tab from the query string. When
' the request is a form post, it also takes the current record number and turns the
' comma-separated id list into JavaScript assignment lines. Each id is escaped before it is
' written into a JavaScript string literal.
Imports seldenix.common
Public Class bookr_detail_frame
    Inherits System.Web.UI.Page
    Public defM
    Public sRecNum
    Public sGuidArray
    Public sRecGuid
    Public lRecGuid
    Public sBguid

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        utils.WriteAspHeader()
        utils.LoginCheck()
        sBguid = Request.QueryString("bguid")
        defM = Request.QueryString("m")
        ' Appending "" turns a missing query value into an empty string, so the default tab "0"
        ' applies whether the parameter is absent or blank.
        If defM & "" = "" Then defM = "0"
        If Request.Form.Count <> 0 Then
            sRecNum = Request.Form("recnum")
            Dim aGuidArray() As String
            ' An empty or missing guidlist still splits into one empty element, so the output is a
            ' single line: aGuidArray[0] = '';.
            aGuidArray = (Request.Form("guidlist") & "").Split(","c)
            For lRecGuid = 0 To aGuidArray.Length - 1
                sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(aGuidArray(lRecGuid)) & "';" & vbCrLf
            Next
            lRecGuid = lRecGuid + 1
        Else
            lRecGuid = 0
            sRecNum = "0"
        End If
    End Sub

    Private Shared Function JsStringEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        If s Is Nothing Then Return ""
        For Each c In s
            If (c >= "a"c And c <= "z"c) Or (c >= "A"c And c <= "Z"c) Or (c >= "0"c And c <= "9"c) Or c = "-"c Or c = "_"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
