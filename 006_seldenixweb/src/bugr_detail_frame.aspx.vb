' Reads a bug record id, mode, action and workflow values from the query string into public fields
' for the page markup, after writing the page header and checking the login. When the request
' carries form data, it turns the comma-separated guidlist into JavaScript assignment statements
' for an aGuidArray array and records how many ids there are. With no form data, the count and
' record number start at zero.
Option Strict Off
Option Explicit On 
Imports System
Imports System.Web
Imports System.Web.UI.WebControls

Imports seldenix.common.utils
Imports seldenix.common.db

Public Class bugr_detail_frame : Inherits seldenix.business.bugr
    Public defM, sRecNum, sGuidArray, sRecGuid
    Public lRecGuid, sBguid
    Public sAction, sActionType As String
    Public sWAction, sWActionType As String
    Public sWguid, sTguid, sWtype As String


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()

    End Sub
    
        <DebuggerStepThrough()> Private Sub InitializeComponent()    
        End Sub
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader

        Call LoginCheck

        sBguid = Request.QueryString("bguid")
        defM = Request.QueryString("m")
        sAction = Request.QueryString("act")
        sActionType = Request.QueryString("acttype")

        ' workflow parameters
        sWguid = Request.QueryString("wguid") & ""
        sTguid = Request.QueryString("tguid") & ""
        sWAction = Request.QueryString("wact")
        sWActionType = Request.QueryString("wacttype")
        sWtype = Request.QueryString("wtype")

        ' A missing or empty m parameter falls back to mode "0".
        if defM & "" = "" then defM = "0"


        Dim aGuidArray() As String
        If Request.form.count<>0 Then
            sRecNum = Request.form("recnum")

            aGuidArray = Request.form("guidlist").Split(","c)
            ' lRecGuid serves as the untyped loop index here and is then reused to hold the
            ' element count.
            for lRecGuid=0 to UBound(aGuidArray)
                
                ' Each id goes through JsStr so it can sit inside a single-quoted JavaScript
                ' string literal.
                sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStr(aGuidArray(cint(lRecGuid))) & "';" & vbcrlf
            next
            ' This is the number of ids, e.g. guidlist "a,b,c" gives 3. An empty guidlist still
            ' splits into one empty element, so the count is 1.
            lRecGuid = UBound(aGuidArray) + 1
        Else
            lRecGuid = 0    
            sRecNum = "0"
        End If

        
    End Sub

    Private Shared Function JsStr(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        If s Is Nothing Then Return ""
        For Each c In s
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "{"c OrElse c = "}"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
