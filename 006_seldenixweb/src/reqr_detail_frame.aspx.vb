' Reads the requirement, work and task identifiers and the action codes for a requirement detail
' frame from the query string. When a form is posted, it turns the comma-separated guidlist into
' JavaScript array assignments in sGuidArray, escaping each value so it fits inside a quoted
' script string.
Imports seldenix.business
Imports seldenix.common
Imports System.Web

Public Class reqr_detail_frame
    Inherits RequirementForm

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

#Region " Web Form Import Codes "

    Public defM
    Public sRecNum
    Public sGuidArray
    Public sRecGuid
    Public lRecGuid
    Public sRguid
    Public sWguid
    Public sTguid 'Tguid和sTaskGuid使用了一个逻辑，必须明确区分开
    Public sAction As String, sActionType As String, sWAction As String, sWActionType As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        WriteAspHeader()
        LoginCheck()
        sRguid = Request.QueryString("rguid")
        defM = Request.QueryString("m")
        sAction = Request.QueryString("act")
        sActionType = Request.QueryString("acttype")
        sWguid = Request.QueryString("wguid") & ""
        sTguid = Request.QueryString("tguid") & ""
        sWAction = Request.QueryString("wact")
        sWActionType = Request.QueryString("wacttype")
        ' A missing or empty m becomes "0".
        If defM & "" = "" Then
            defM = "0"
        End If


        ' Any posted field makes Count nonzero, which VB treats as True.
        If Request.Form.Count Then
            sRecNum = Request.Form("recnum")
            Dim sGuidList As String
            Dim aGuidArray As String()
            sGuidList = Request.Form("guidlist")
            aGuidArray = sGuidList.Split(",")
            For lRecGuid = 0 To aGuidArray.Length - 1
                ' Example: a guidlist of "a,b" produces aGuidArray[0] = 'a'; and aGuidArray[1] =
                ' 'b';, each followed by CR LF.
                sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(aGuidArray(lRecGuid)) & "';" & Chr(13) & Chr(10)
            Next
            ' After the loop lRecGuid equals the element count, so two guids leave it at 3.
            lRecGuid = lRecGuid + 1
        Else
            lRecGuid = 0
            sRecNum = "0"
        End If
    End Sub

    Private Function JsStringEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        For Each c In s
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
#End Region


End Class
