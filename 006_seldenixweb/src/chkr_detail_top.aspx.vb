' Loads one checker record by its cguid, which supplies its code, version guid, state and
' assignee. It also resolves the current project and counts the bugr rows and comments linked to
' that record. Page_Load fills arrTempMenu and both counts, and DspMenu reads them to build the
' tab strip, so Page_Load must run first. Tabs whose related count is above zero get yellow
' images. The strip also has previous, next and close links that call functions on the parent
' window.
Imports System.Data.SqlClient
Imports seldenix.common

Public Class chkr_detail_top
    Inherits seldenix.business.CheckFormSetup

    Public defM, defUrl
    Public strSql, objRst
    Public sChkrGuid, msPGuid, msPName, sChkrcd, sVguid
    Public arrTempMenu(4) 'as object
    Public sFrom, sOwner, sState
    Public sAction As String
    Public sActionType As String
    Protected msgTitle As String
    Protected msgURL As String
    Public defbYellow As String
    Public bugrCount As Long
    Public commentCount As Long
    Public sWguid As String
    Public sTguid As String
    Public sWAction As String
    Public sWActionType As String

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

        'tab 背景的默认颜色
        defbYellow = "false"

        '是否从首页点击连接进入的   1-待办事项 0-个人文档   1.首页代办事项点击进入;all:首页全部任务点击进入;9：草稿;(空值为全部)        
        sFrom = Me.Request.QueryString("from")
        sAction = Me.Request.QueryString("act")
        sActionType = Me.Request.QueryString("acttype")

        sWguid = Me.Request.QueryString("wguid") & ""
        sTguid = Me.Request.QueryString("tguid") & ""
        sWAction = Me.Request.QueryString("wact")
        sWActionType = Me.Request.QueryString("wacttype")

        ' The project guid comes from pguid first, then from utils.getLastPCd(), and last from the
        ' trimmed curpguid parameter.
        msPGuid = Me.Request.QueryString("pguid") & ""
        If msPGuid = "" Then msPGuid = utils.getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Me.Request.QueryString("curpguid"))
        msPName = utils.getProjValue(msPGuid, "pname")


        defM = Me.Request.QueryString("m")
        ' defM later indexes arrTempMenu, so m is expected to be 0 to 4, with 0 as the default.
        If defM = "" Then defM = 0

        sChkrGuid = Me.Request.QueryString("cguid") & ""

        '获取菜单
        '0.编辑
        arrTempMenu(0) = New Object() {"0", ptCHKR_DETAIL, "chkr_edit.aspx?" & utils.getLastPCdUrl() & "&"}
        ' Each menu entry is {index text, caption, URL prefix}. The prefix ends in "&" so that
        ' "cguid=..." can be appended directly.
        arrTempMenu(1) = New Object() {"1", utils.getRes("ptest_res", "ptWorkFlow_TITLE"), "chkr_workflow.aspx?" & utils.getLastPCdUrl() & "&"}
        arrTempMenu(2) = New Object() {"2", utils.getRes("chkr_res", "ptCHKR_RELATEBUGR"), "chkr_link_bugr.aspx?" & utils.getLastPCdUrl() & "&"}
        arrTempMenu(3) = New Object() {"3", utils.getRes("bugr_res", "ptBTN_HISTORY"), "pprm_his_list.aspx?" & utils.getLastPCdUrl() & "&" & "objtp=CHKR" & "&"}
        arrTempMenu(4) = New Object() {"4", utils.getRes("ptest_res", "ptDiscuss"), "../lib/comment_detail.aspx?" & utils.getLastPCdUrl() & "&" & "objTp=CHKR" & "&"}
        ' The default tab's URL prefix becomes defUrl. With m=3, for example, it is the history
        ' list URL with objtp=CHKR.
        defUrl = arrTempMenu(defM)(2)

        strSql = "select chkrcd,vguid,state,assignto from chkr where gguid=" & utils.SqlEncode(sChkrGuid)
        ' A nonzero result from OpenDbRst is treated as failure: the page writes the database
        ' error text and ends the response.
        If db.OpenDbRst("", strSql, objRst, True) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' If no row matches, the code, version, state and owner fields stay unset, and msgTitle is
        ' then only the resource prefix.
        If objRst.EOF Or objRst.BOF Then
        Else
            If Not objRst.eof Then
                sChkrcd = objRst("chkrcd").Value.ToString
                sVguid = objRst("vguid").Value.ToString
                sState = objRst("state").Value.ToString
                sOwner = objRst("assignto").Value.ToString
            End If
        End If
        objRst.Close()

        msgTitle = utils.getRes("chk_res", "MSGCHK") & sChkrcd
        ' The relative detail-frame path with cguid is URL-encoded as a whole so it can travel as
        ' one parameter value.
        msgURL = Me.Server.UrlEncode("pprm/chkr_detail_frame.aspx?cguid=" & sChkrGuid)


        '获取相关BUG数

        bugrCount = db.getSQLCount2("", "select count(*) from bugr where chkrguid=" & utils.SqlEncode(sChkrGuid) & "")

        '获取相关评论数
        commentCount = db.getSQLCount2("", "select count(*) from prm_comments where objguid=" & utils.SqlEncode(sChkrGuid) & "")
        ' The flag is the text "true" or "false" for page script. With m=2 and bugrCount=3 it is
        ' "true"; with m=2 and no linked bugs it stays "false".
        If (defM = "2" And bugrCount > 0) Or (defM = "4" And commentCount > 0) Then
            defbYellow = "true"
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole tab-strip table as an HTML string. It uses the menu array and the counts
    ''' set in Page_Load.
    ''' </summary>
    Function DspMenu()
        Dim sHtml, i
        sHtml = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
        sHtml = sHtml & "<tr>" & vbCrLf
        ' Indexes 0 to 4 match the five arrTempMenu entries one to one.
        For i = 0 To 4
            ' This uses the same test as the defbYellow check, applied to each tab, so only tabs 2
            ' and 4 can turn yellow.
            If (i = 2 And bugrCount > 0) Or (i = 4 And commentCount > 0) Then
                '加载黄色背景
                sHtml = sHtml & "<td width=12>"
                sHtml = sHtml & "<img width=12 id=left" & i & " src='../images/tabyellowleft2.gif'></td>" & vbCrLf
                sHtml = sHtml & "<td id=td" & i & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>"
                ' The link opens the prefix plus the encoded cguid in the fdown frame. SetStyle
                ' receives the tab index, the URL prefix and the yellow flag, and the click
                ' returns whatever SetStyle returns.
                sHtml = sHtml & "<A href='" & arrTempMenu(i)(2) & "cguid=" & UrlArg(sChkrGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',true);"" id=font" & i & ">" & vbCrLf
                sHtml = sHtml & arrTempMenu(i)(1) & "</a>" & vbCrLf
                sHtml = sHtml & "</td>" & vbCrLf
                sHtml = sHtml & "<td width=12>"
                sHtml = sHtml & "<img width=12 id=right" & i & " src='../images/tabyellowright2.gif'>"
                sHtml = sHtml & "</td>" & vbCrLf

            Else
                '加载蓝色背景
                sHtml = sHtml & "<td width=12>"
                sHtml = sHtml & "<img width=12 id=left" & i & " src='../images/tabblueleft.gif'></td>" & vbCrLf
                sHtml = sHtml & "<td id=td" & i & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"
                sHtml = sHtml & "<A href='" & arrTempMenu(i)(2) & "cguid=" & UrlArg(sChkrGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',false);"" id=font" & i & ">" & vbCrLf
                sHtml = sHtml & arrTempMenu(i)(1) & "</a>" & vbCrLf
                sHtml = sHtml & "</td>" & vbCrLf
                sHtml = sHtml & "<td width=12>"
                sHtml = sHtml & "<img width=12 id=right" & i & " src='../images/tabblueright.gif'>"
                sHtml = sHtml & "</td>" & vbCrLf

            End If

        Next

        ' This filler cell takes the remaining width so the navigation and close cells stay at the
        ' right edge.
        sHtml = sHtml & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"

        '其它 上一条 下一条
        sHtml = sHtml & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf

        ' Previous and next call recGotoPrev and recGotoNext on the parent window.
        sHtml = sHtml & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & utils.getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf
        sHtml = sHtml & "</td>" & vbCrLf

        sHtml = sHtml & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        sHtml = sHtml & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & utils.getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
        sHtml = sHtml & "</td>" & vbCrLf

        '关闭窗口
        sHtml = sHtml & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        ' The href is empty and the handler returns false after calling parent.closeMe, so the
        ' browser does not follow the link.
        sHtml = sHtml & "<a href='' onclick='parent.closeMe();return false;' title='" & utils.getRes("pub_res", "gsCloseWindowTitle") & "'>" & utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        sHtml = sHtml & "</table>"

        DspMenu = sHtml
    End Function

    ''' <summary>
    ''' Concatenating with "" turns Nothing into an empty string. The apostrophe is then replaced
    ''' with %27 so the value cannot end the single-quoted href.
    ''' </summary>
    Private Function UrlArg(ByVal s As Object) As String
        Return Me.Server.UrlEncode(s & "").Replace("'", "%27")
    End Function
End Class
