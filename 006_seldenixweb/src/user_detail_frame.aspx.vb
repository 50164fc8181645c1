Imports Microsoft.VisualBasic
Imports seldenix.common
Imports seldenix.license
Imports seldenix.business
Imports System.Web
Imports System.Web.HttpApplication
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplicationState
Imports System.Web.HttpSessionState
Imports System.Web.mail


    
''' <summary>
''' Prepares the values the page markup reads: the user guid from the query string, the tab index m,
''' the current record number, and a block of JavaScript assignments that fill aGuidArray from a
''' posted comma-separated guid list. Page_Load takes m from the query string, then from the form,
''' and defaults it to "0". It builds the guid assignments only when the request carries form
''' fields. Every guid goes through JsStringEncode before it is placed between single quotes in that
''' script.
''' </summary>
Public Class user_detail_frame
    Inherits System.Web.UI.Page

    Protected defM
    Protected sRecNum
    Protected sGuidArray, sRecGuid , lRecGuid , sUguid, arrGuids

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

        utils.WriteAspHeader()
        utils.LoginCheck()
        sUguid = Request.QueryString("uguid")
        defM = Request.QueryString("m")
        If (defM & "") = "" Then defM = Request.Form("m") & ""
        If (defM & "") = "" Then defM = "0"

        If Request.Form.Count <> 0 Then
            sRecNum = Request.Form("recnum")
            Dim sRecGuidStr As String
            sRecGuidStr = Request.Form("guidlist")
            Dim aRecGuid() As String
            aRecGuid = sRecGuidStr.Split(CChar(","))
            For lRecGuid = 0 To aRecGuid.Length - 1
                ' An entry shaped like guid|extra keeps only the text before the first bar, so
                ' "A|B" at position 0 yields aGuidArray[0] = 'A';.
                If InStr(aRecGuid(lRecGuid), "|") > 0 Then
                    arrGuids = Split(aRecGuid(lRecGuid), "|")
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(CStr(arrGuids(0))) & "';" & vbCrLf
                Else
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStringEncode(aRecGuid(lRecGuid)) & "';" & vbCrLf
                End If
            Next
            ' When the loop ends, lRecGuid equals the number of entries, so three entries leave it
            ' at 4 after this line. A request without form fields gets 0 and record number "0"
            ' instead.
            lRecGuid = lRecGuid + 1
        Else
            lRecGuid = 0 
            sRecNum = "0"
        End If

    End Sub

    Private Function JsStringEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim c As Char
        ' A Nothing input yields an empty literal rather than an exception.
        If s Is Nothing Then Return ""
        For i = 0 To s.Length - 1
            c = s.Chars(i)
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c OrElse c = "{"c OrElse c = "}"c OrElse c = "."c Then
                sb.Append(c)
            Else
                sb.Append("\u")
                sb.Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
