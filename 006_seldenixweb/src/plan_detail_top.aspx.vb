' Builds the tab bar shown above a task's detail frame. Page_Load reads the project, task and menu
' index from the query string, loads the project name and the task's field array, and picks detail
' and file links by the task's type code. It then fills arrTempMenu with six caption and URL
' entries. DspMenu renders those entries into strHTML as tabs whose links open in the fdown frame,
' followed by previous, next and close links that call functions on the parent window. The menu
' must be filled before DspMenu runs, because every tab link is read from it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common

Public Class plan_detail_top
    Inherits System.Web.UI.Page
    
    ''' <summary>
    ''' Task type codes compared against element 3 of the task array; only some of them select links
    ''' below.
    ''' </summary>
    Private Const ptObjChTp As String = "CHKR"
    Private Const ptObjChTstTp As String = "CHKRT"
    Private Const ptObjBgTp As String = "BUGR"
    Private Const ptObjBgRepTp As String = "BUGRR"
    Private Const ptObjBgTstTp As String = "BUGRT"
    Private Const ptObjRhTp As String = "REQR"
    Private Const ptObjRhAnyTp As String = "REQRA"
    Private Const ptObjOtherTp As String = "OTHER"

    Protected gUguid
    Protected gPguid
    Protected gPname
    Protected sTiid
    Protected sTiidp
    Protected sTasktp
    Protected sVguid
    Protected objRst
    Protected defM, defUrl, aValue, sMaster, strtasktp, tDetaillink, tFilelink, pguid
    Protected strHTML, strTemp, k, arrTempMenu(5)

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
        gUguid = utils.getLoginInfo("gguid")
        gPguid = Request.QueryString("pguid")
        If gPguid = "" Then gPguid = utils.getLastPCd()
        sTiid = Request.QueryString("tiid")
        sTiidp = Request.QueryString("tiidp")
        sTasktp = Request.QueryString("tasktp")
        sVguid = Request.QueryString("vguid")

        '1.2 取项目名称
        gPname = utils.getProjValue(gPguid, "pname")
        pguid = gPguid

        '1.3 取当前任务
        aValue = utils.getTaskArray(gPguid, sTiid)
        ' The task array is used only when getTaskArray returns an array: element 9 is kept as
        ' sMaster and element 3 is the task type code.
        If IsArray(aValue) Then
            sMaster = aValue(9)
            ' An empty type code gets the generic resource caption; otherwise the caption is
            ' looked up in the pTASKTP collection by that code.
            If aValue(3) = "" Then
                strtasktp = utils.getRes("pub_res", "ptDirTask")
            Else
                strtasktp = utils.getCollInfo("pTASKTP", aValue(3), "")
            End If

            ' Type codes with no Case here leave tDetaillink and tFilelink unset, while OTHER sets
            ' both to empty strings.
            Select Case aValue(3)
                Case ptObjChTp '检查项
                    tDetaillink = "task_chkrdetail.aspx?" & utils.getLastPCdUrl & "&"
                    tFilelink = "task_chkrlist.aspx?" & utils.getLastPCdUrl & "&"
                Case ptObjBgRepTp '修订错误
                    tDetaillink = "task_bugrdetail.aspx?" & utils.getLastPCdUrl & "&.tp=BUGRR&"
                    tFilelink = "task_bugrlist.aspx?" & utils.getLastPCdUrl & "&.tp=BUGRR&"
                Case ptObjBgTstTp '测试报告
                    tDetaillink = "task_bugrdetail.aspx?" & utils.getLastPCdUrl & "&.tp=BUGRT&"
                    tFilelink = "task_bugrlist.aspx?" & utils.getLastPCdUrl & "&.tp=BUGRT&"
                Case ptObjRhTp '修改需求
                    tDetaillink = "task_reqrdetail.aspx?" & utils.getLastPCdUrl & "&"
                    tFilelink = "task_reqrlist.aspx?" & utils.getLastPCdUrl & "&"
                Case ptObjOtherTp '跨平台特殊任务
                    tDetaillink = ""
                    tFilelink = ""
            End Select
        End If

        '2.生成菜单
        '#############################################
        '2.1初始化菜单
        defM = Request.QueryString("m")
        ' defM indexes arrTempMenu directly, so m must be an integer from 0 through 5; any other
        ' value fails when defUrl is read.
        If defM = "" Then defM = 0
        ' Each entry is {id, caption, base URL}, and every base URL ends with "&" because DspMenu
        ' appends "tiid=" straight onto it.
        arrTempMenu(0) = New String() {"0", utils.getRes("plan_res", "ptDETAIL"), "plan_detail.aspx?" & utils.getLastPCdUrl & "&pguid=" & UrlPart(gPguid) & "&states=" & UrlPart(Request.QueryString("states")) & "&"}

        arrTempMenu(1) = New String() {"1", utils.getRes("plan_res", "ptTaskProgress"), "task_process.aspx?" & utils.getLastPCdUrl & "&pguid=" & UrlPart(pguid) & "&"}
        arrTempMenu(2) = New String() {"2", utils.getRes("plan_res", "ptTaskDailyReport"), "task_drptlist.aspx?" & utils.getLastPCdUrl & "&pguid=" & UrlPart(pguid) & "&"}
        arrTempMenu(3) = New String() {"3", utils.getRes("plan_res", "ptWorkManagement2"), "task_view_work.aspx?" & utils.getLastPCdUrl & "&pguid=" & UrlPart(pguid) & "&"} 'work
        ' This entry repeats the id "3" from the entry above, but DspMenu identifies tabs by loop
        ' position k, not by this value.
        arrTempMenu(4) = New String() {"3", utils.getRes("plan_res", "task_changehistory"), "prm_task_history.aspx?" & utils.getLastPCdUrl & "&pguid=" & UrlPart(pguid) & "&changetype=key&"}
        arrTempMenu(5) = New String() {"4", utils.getRes("ptest_res", "ptMEMO"), "../lib/comment_detail.aspx?" & utils.getLastPCdUrl & "&objTp=PLAN&"}

        '2.2初始化菜单连接
        defUrl = arrTempMenu(defM)(2)

        strHTML = DspMenu()

    End Sub

    ''' <summary>
    ''' Emits one table row: three cells per tab with ids left{k}, td{k} and right{k} and anchor id
    ''' font{k}, then a filler cell, the previous and next cells, and the close cell.
    ''' </summary>
    Function DspMenu()
        '3.生成菜单
        strTemp = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
        strTemp = strTemp & "<tr>" & vbCrLf
        ' The upper bound 5 matches the last index of arrTempMenu, so adding a tab means changing
        ' both.
        For k = 0 To 5
            strTemp = strTemp & "<td width=12>"
            strTemp = strTemp & "<img width=12 id=left" & k & " src='../images/tabblueleft.gif'></td>" & vbCrLf
            strTemp = strTemp & "<td id=td" & k & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"
            ' The onclick passes the tab index and base URL to SetStyle and returns its result, so
            ' the page script decides whether the link opens in fdown.
            strTemp = strTemp & "<A href='" & arrTempMenu(k)(2) & "tiid=" & UrlPart(sTiid) & "&.t=" & UrlPart(Request.QueryString(".t")) & "' target=fdown onclick=""return SetStyle('" & k & "','" & arrTempMenu(k)(2) & "');"" id=font" & k & ">" & vbCrLf
            strTemp = strTemp & arrTempMenu(k)(1) & "</a>" & vbCrLf
            strTemp = strTemp & "</td>" & vbCrLf
            strTemp = strTemp & "<td width=12>"
            strTemp = strTemp & "<img width=12 id=right" & k & " src='../images/tabblueright.gif'>"
            strTemp = strTemp & "</td>" & vbCrLf
        Next

        strTemp = strTemp & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"

        strTemp = strTemp & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        strTemp = strTemp & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & utils.getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf
        strTemp = strTemp & "</td>" & vbCrLf

        strTemp = strTemp & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        strTemp = strTemp & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & utils.getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
        strTemp = strTemp & "</td>" & vbCrLf

        strTemp = strTemp & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        strTemp = strTemp & "<a href='' onclick='parent.closeMe();return false;' title='" & utils.getRes("pub_res", "gsCloseWindowTitle") & "'>" & utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        strTemp = strTemp & "</table>"

        DspMenu = strTemp
    End Function

    Private Function UrlPart(ByVal s As String) As String
        If s Is Nothing Then Return ""
        ' Server.UrlEncode leaves apostrophes unencoded, so they are turned into %27 to keep
        ' values from closing the single-quoted href and onclick attributes they are written into.
        Return Server.UrlEncode(s).Replace("'", "%27")
    End Function

End Class
