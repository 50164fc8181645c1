' Two code-behind pages for a project detail view are defined here. proj_detail_frame reads the
' mode and project id, and on a postback turns the posted "guidlist" into JavaScript assignment
' lines for aGuidArray, together with the posted record number. proj_detail_top finds the current
' project id, builds a nine-entry tab table of captions and page URLs, and picks the starting URL
' from the mode. It counts the project's comments, and DspMenu uses that count to draw the last
' tab in yellow. Both pages call utils.WriteAspHeader and utils.LoginCheck before any other work.
Imports System.Data.OleDb
Imports seldenix.common
Imports seldenix.business
Public Class proj_detail_frame
    Inherits System.Web.UI.Page

    'Web 窗体设计器所必需的
#Region "Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub
#End Region
''' <summary>
''' Late-bound page fields set in Page_Load. sGuidArray builds up JavaScript statement text, and
''' lRecGuid ends as a counter value.
''' </summary>
Protected defM,sRecNum,sGuidArray,sRecGuid
Protected lRecGuid,sPguid,arrayGuid,arrGuids
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()

        
        sPguid = Request.QueryString("pguid")
        defM = Request.QueryString("m")
        ' The mode comes from the query string first, then from the posted form, and is "0" if
        ' both are empty.
        If defM & "" = "" Then defM = Request.Form("m") & ""
        If defM & "" = "" Then defM = "0"

        ' Any posted field, not only "guidlist", sends the request down this branch.
        If Request.Form.Count <> 0 Then
            sRecNum = Request.Form("recnum")
            ' Each comma-separated entry becomes one aGuidArray slot, in posted order. An empty
            ' or missing "guidlist" still yields one empty entry, written as aGuidArray[0] = ''.
            arrayGuid = (Request.Form("guidlist") & "").Split(","c)
            For lRecGuid = 0 To arrayGuid.Length - 1
                ' Only the part before the first "|" is kept, so "g1|x" gives "g1". Entries
                ' without a bar are used whole.
                If InStr(arrayGuid(lRecGuid), "|") > 0 Then
                    arrGuids = Split(arrayGuid(lRecGuid), "|")
                    ' For guidlist "a|b,c" the result is aGuidArray[0] = 'a'; followed by
                    ' aGuidArray[1] = 'c';, with each statement ending in CRLF.
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStr(arrGuids(0) & "") & "';" & vbCrLf
                Else
                    sGuidArray = sGuidArray & "aGuidArray[" & lRecGuid & "] = '" & JsStr(arrayGuid(lRecGuid) & "") & "';" & vbCrLf
                End If
            Next
            ' A For loop leaves its counter one past the last index. With two entries it exits at
            ' 2, and this line makes it 3.
            lRecGuid = lRecGuid + 1
        Else
            ' With no posted form, sGuidArray is never assigned and stays empty.
            lRecGuid = 0
            sRecNum = "0"
        End If
    End Sub

    Private Function JsStr(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        For Each c In s
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            Else
                sb.Append("\u" & AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class

Public Class proj_detail_top
    Inherits System.Web.UI.Page
Protected defM,defUrl


#Region "Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub
#End Region
Protected defbYellow,sFrom,strSql,objRst
Protected sBugrGuid,msPGuid,msPName,sBugrcd,sVguid
Protected arrTempMenu(8)
Protected commCount as integer
''' <summary>
''' Sets up the menu data that DspMenu reads, so it must run before the menu is rendered.
''' </summary>
Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()


        '如果是黄色色条模式,就是否注释了判断
        defbYellow = "false"
        sFrom=Request.QueryString("from")

        msPGuid = Request.QueryString("pguid")&""
        '如果是通过新建按钮创建项目，则循着上一个pcd
        if msPGuid="" then
        	msPGuid=seldenix.common.utils.getLastPCd()
        end if

        if msPGuid="" then
        	msPGuid=Trim(Request.QueryString("curpguid"))
        end if
        msPName=utils.getProjValue(msPGuid,"pname")
        defM = Request.QueryString("m")
        ' m must be a whole number from 0 to 8, because it indexes arrTempMenu below. Any other
        ' value fails there.
        If defM = "" Then defM = 0
        ' Each entry holds an index string, a caption from a resource, and a URL prefix. Every
        ' prefix ends in "?" or "&" so that "pguid=" can be appended directly.
        arrTempMenu(0) = New Object() {"0", utils.getRes("pman_res", "proj_prop_detail_info"), "proj_edit.aspx?lastpcd=" & UrlArg(msPGuid) & "&act=view&"}
        arrTempMenu(1) = New Object() {"1", utils.getRes("pman_res", "proj_Member_Title"), "pmem_list.aspx?"}
        arrTempMenu(2) = New Object() {"2", utils.getRes("pman_res", "proj_Version_Title"), "pver_list.aspx?"}
        arrTempMenu(3) = New Object() {"3", utils.getRes("pman_res", "proj_Module_Title"), "pmod_list.aspx?"}
        arrTempMenu(4) = New Object() {"4", utils.getRes("pman_res", "proj_Files_Title"), "pfiles_list.aspx?state=Y&"}
		arrTempMenu(5) = New Object() {"5", utils.getRes("pman_res", "proj_Report_Title"), "proj_report.aspx?"}
		arrTempMenu(6) = New Object() {"6", utils.getRes("pman_res", "proj_order_datetimes"), "porder_view.aspx?state=BP&"}
		arrTempMenu(7) = New Object() {"7", utils.getRes("pman_res", "proj_Custom_Title"), "pudfobjtp_list.aspx?"}
        arrTempMenu(8) = New Object() {"8", utils.getRes("ptest_res", "ptDiscuss"), "../lib/comment_detail.aspx?lastpcd=" & UrlArg(msPGuid) & "&objguid=" & UrlArg(msPGuid) & "&objTp=PROJ&"}
        defUrl = arrTempMenu(defM)(2)

        '设置黄色
        strSql = "select gguid from sys_project where gguid=" & utils.SqlEncode(msPGuid)
        ' Counts comment rows on this project with object type PROJ. The count drives the yellow
        ' tab, both here and in DspMenu.
        commCount=seldenix.common.db.getSQLCount2("",	"select count(*) from prm_comments where objguid=" & utils.SqlEncode(msPGuid) & " and objtp='PROJ'" ) 
        ' A nonzero return is treated as a failure: an error text is written and the response
        ' stops.
        If seldenix.common.db.OpenDbRst("", strSql, objRst, True) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' The yellow flag turns on only when the comments tab (m = 8) is the starting tab and at
        ' least one comment exists.
        If defM & "" = "8" And commCount>0  Then defbYellow = "true"

End Sub
''' <summary>
''' Returns the tab bar HTML as one string. It relies on arrTempMenu, msPGuid and commCount having
''' been set by Page_Load.
''' </summary>
Public Function DspMenu()
    Dim strReturn, n
    strReturn = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
    '顶部菜单按钮
    strReturn = strReturn & "<tr>" & vbCrLf
    For n = 0 To 8

        ' Only the comments tab switches to yellow images, and only when comments exist. It then
        ' passes true to SetStyle, while every other tab passes false.
        If n = 8 And commCount>0  Then
            strReturn = strReturn & "<td width=12>" 
            strReturn = strReturn & "<img width=12 id=left" & n & " src='../images/tabyellowleft2.gif'></td>" & vbCrLf
            strReturn = strReturn & "<td id=td" & n & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>"
            ' The link opens its page in the fdown frame. SetStyle receives the tab index and the
            ' URL prefix without the pguid.
            strReturn = strReturn & "<A href='" & arrTempMenu(n)(2) & "pguid=" & UrlArg(msPGuid) & "' target=fdown onclick=""return SetStyle('" & n & "','" & arrTempMenu(n)(2) & "',true);"" id=font" & n & ">" & vbCrLf
            strReturn = strReturn & arrTempMenu(n)(1) & "</a>" & vbCrLf
            strReturn = strReturn & "</td>" & vbCrLf
            strReturn = strReturn & "<td width=12>"
            strReturn = strReturn & "<img width=12 id=right" & n & " src='../images/tabyellowright2.gif'>"
            strReturn = strReturn & "</td>" & vbCrLf
        Else
            strReturn = strReturn & "<td width=12>" 
            strReturn = strReturn & "<img width=12 id=left" & n & " src='../images/tabblueleft.gif'></td>" & vbCrLf
            strReturn = strReturn & "<td id=td" & n & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"
            strReturn = strReturn & "<A href='" & arrTempMenu(n)(2) & "pguid=" & UrlArg(msPGuid) & "' target=fdown onclick=""return SetStyle('" & n & "','" & arrTempMenu(n)(2) & "',false);"" id=font" & n & ">" & vbCrLf
            strReturn = strReturn & arrTempMenu(n)(1) & "</a>" & vbCrLf
            strReturn = strReturn & "</td>" & vbCrLf
            strReturn = strReturn & "<td width=12>"
            strReturn = strReturn & "<img width=12 id=right" & n & " src='../images/tabblueright.gif'>"
            strReturn = strReturn & "</td>" & vbCrLf
        End If

    Next
    strReturn = strReturn & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"	
    '记录移动按钮
    strReturn = strReturn & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
    ' The previous, next and close links call functions on the parent window.
    strReturn = strReturn & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & utils.getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf
    strReturn = strReturn & "</td>" & vbCrLf
    strReturn = strReturn & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
    strReturn = strReturn & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & utils.getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
    strReturn = strReturn & "</td>" & vbCrLf
    '关闭窗口按钮
    strReturn = strReturn & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
    strReturn = strReturn & "<a href='' onclick='parent.closeMe();return false;' title='" & utils.getRes("pub_res", "gsCloseWindowTitle") & "'>" & utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
    strReturn = strReturn & "</table>"
    DspMenu = strReturn
End Function

''' <summary>
''' Encodes a value for use in URLs placed in single-quoted attributes and script arguments. The
''' extra replacement turns an apostrophe into %27, so it cannot end the quoting, and a null input
''' becomes an empty string.
''' </summary>
Private Function UrlArg(ByVal s As String) As String
    Return System.Web.HttpUtility.UrlEncode(s & "").Replace("'", "%27")
End Function


End Class
