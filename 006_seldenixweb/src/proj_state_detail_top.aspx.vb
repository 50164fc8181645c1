' Builds the top tab strip of a project-state detail view. Page_Load reads the query string,
' resolves the project guid through fallbacks, loads the proj_state row for eguid and counts its
' linked comments. DspMenu then renders three tabs aimed at the fdown frame, plus prev, next and
' close links that call the parent frame. DspMenu reads arrTempMenu, commCount and sProjsGuid, so
' it needs Page_Load to have run first.
Imports System.Data.SqlClient
Imports seldenix.common

Public Class proj_state_detail_top
    Inherits seldenix.business.EstimateService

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

    Public defM As Object
    Public defUrl As Object
    Public strSql As Object
    Public objRst As Object

    ''' <summary>
    ''' Three entries, indices 0 to 2, each holding an id, a caption and a base URL that ends in
    ''' "&amp;" so "eguid=..." can be appended directly.
    ''' </summary>
    Public arrTempMenu(2) As Object '定义菜单数组

    Public sProjsGuid As Object
    Public msPGuid As Object
    Public msPName As Object
    Public sVguid As Object
    Public sState As Object
    Public sOwner As Object
    Public sFrom As Object
    Public sAction As String
    Public sActionType As String

    ''' <summary>
    ''' Holds the literal text "true" or "false", not a Boolean.
    ''' </summary>
    Public defbYellow As String

    Public sEstimate_chance As Object

    ''' <summary>
    ''' Number of prm_comments rows linked to this project state; it decides the yellow tab styling
    ''' here and in DspMenu.
    ''' </summary>
    Protected commCount As Integer
    Protected msgTitle As String
    Protected msgURL As String


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        utils.WriteAspHeader()
        ' The login check runs before any query value or database row is read.
        utils.LoginCheck()

        defbYellow = "false"

        sFrom = Request.QueryString("from")

        sAction = Request.QueryString("act")
        sActionType = Request.QueryString("acttype")
        ' Appending "" turns a missing query value into an empty string, so the comparison below
        ' works.
        msPGuid = Request.QueryString("pguid") & ""
        ' Fallback order for the project guid: the pguid query value, then the last selected
        ' project, then curpguid.
        If msPGuid = "" Then '没有传ProjectGuid过来,则直接使用当前选中的计划书
            msPGuid = utils.getLastPCd()
        End If
        If msPGuid = "" Then '没有传pguid过来, 并且当前没有选中的计划书
            '则可能是新建况
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If
        msPName = utils.getProjValue(msPGuid, "pname")
        defM = Request.QueryString("m")
        ' defM picks the default tab and must end up 0, 1 or 2, because arrTempMenu has no other
        ' index; an empty value becomes 0.
        If defM = "" Then defM = 0
        sProjsGuid = Request.QueryString("eguid") & ""

        '细化菜单
        arrTempMenu(0) = New Object() {"0", utils.getRes("bugr_res", "ptBUGR_DETAIL"), "proj_state_edit.aspx?" & utils.getLastPCdUrl() & "&"} '信息修改
        arrTempMenu(1) = New Object() {"1", utils.getRes("bugr_res", "ptBTN_HISTORY"), "../pprm/pprm_his_list.aspx?" & utils.getLastPCdUrl() & "&objtp=PROJ_STATE&"}
        arrTempMenu(2) = New Object() {"2", utils.getRes("ptest_res", "ptDiscuss"), "../lib/comment_detail.aspx?" & utils.getLastPCdUrl() & "&objTp=PROJ_STATE&"} '记录讨论与评说

        ' For example, m=1 makes defUrl the history list URL from the second entry.
        defUrl = arrTempMenu(defM)(2)


        strSql = "select pguid,vguid,estimate_chance,state from proj_state where gguid=" & utils.SqlEncode(sProjsGuid)

        commCount = db.getSQLCount2("", "select count(*) from prm_comments where objguid=" & utils.SqlEncode(sProjsGuid) & " and objtp='" & "PROJ_STATE" & "'") '关联讨论话题数

        ' Any non-zero return from OpenDbRst is treated as failure: a localized error is written
        ' and the response ends.
        If db.OpenDbRst("", strSql, objRst, True) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' When a row exists, its pguid replaces the guid resolved above and the name is reloaded;
        ' with no row, the earlier values stay and msgTitle and msgURL remain unset.
        If Not objRst.eof Then
            sVguid = objRst("vguid").Value.ToString()
            sEstimate_chance = objRst("estimate_chance").Value.ToString()
            sState = objRst("state").Value.ToString()
            msPGuid = objRst("pguid").Value.ToString()
            msPName = utils.getProjValue(msPGuid, "pname")
            msgTitle = utils.getRes("pman_res", "MSGESTI") & sProjsGuid
            ' The eguid is placed in a relative path, and the whole path is URL-encoded as one
            ' value.
            msgURL = Server.UrlEncode("pman/proj_state_detail_frame.aspx?eguid=" & sProjsGuid)
        End If

        ' Set to "true" only when the discussion tab is the default and has comments: m=2 with
        ' commCount 3 gives "true", while m=0 leaves "false".
        If defM & "" = "2" And commCount > 0 Then defbYellow = "true"
    End Sub
    ''' <summary>
    ''' Returns the tab bar as an HTML string. Each link is the base URL plus "eguid=" and the
    ''' encoded guid.
    ''' </summary>
    Function DspMenu()
        Dim StrRet
        StrRet = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
        StrRet = StrRet & "<tr>" & vbCrLf
        Dim i
        For i = 0 To 2
            ' Only the discussion tab, index 2, switches to yellow images when comments exist, and
            ' it passes true to SetStyle; every other case draws blue and passes false.
            If i = 2 And commCount > 0 Then
                StrRet = StrRet & "<td width=12>"
                StrRet = StrRet & "<img width=12 id=left" & i & " src='../images/tabyellowleft2.gif'></td>" & vbCrLf
                StrRet = StrRet & "<td id=td" & i & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>"
                StrRet = StrRet & "<A href='" & arrTempMenu(i)(2) & "eguid=" & UrlArg(sProjsGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',true);"" id=font" & i & ">" & vbCrLf
                StrRet = StrRet & arrTempMenu(i)(1) & "</a>" & vbCrLf
                StrRet = StrRet & "</td>" & vbCrLf
                StrRet = StrRet & "<td width=12>"
                StrRet = StrRet & "<img width=12 id=right" & i & " src='../images/tabyellowright2.gif'>"
                StrRet = StrRet & "</td>" & vbCrLf
            Else
                StrRet = StrRet & "<td width=12>"
                StrRet = StrRet & "<img width=12 id=left" & i & " src='../images/tabblueleft.gif'></td>" & vbCrLf
                StrRet = StrRet & "<td id=td" & i & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"
                StrRet = StrRet & "<A href='" & arrTempMenu(i)(2) & "eguid=" & UrlArg(sProjsGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',false);"" id=font" & i & ">" & vbCrLf
                StrRet = StrRet & arrTempMenu(i)(1) & "</a>" & vbCrLf
                StrRet = StrRet & "</td>" & vbCrLf
                StrRet = StrRet & "<td width=12>"
                StrRet = StrRet & "<img width=12 id=right" & i & " src='../images/tabblueright.gif'>"
                StrRet = StrRet & "</td>" & vbCrLf
            End If
        Next
        StrRet = StrRet & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"
        StrRet = StrRet & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        ' The navigation and close links do no work in this frame; they call recGotoPrev,
        ' recGotoNext and closeMe on the parent window.
        StrRet = StrRet & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & utils.getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf
        StrRet = StrRet & "</td>" & vbCrLf
        StrRet = StrRet & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        StrRet = StrRet & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & utils.getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
        StrRet = StrRet & "</td>" & vbCrLf
        StrRet = StrRet & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        StrRet = StrRet & "<a href='' onclick='parent.closeMe();return false;' title='" & utils.getRes("pub_res", "gsCloseWindowTitle") & "'>" & utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        StrRet = StrRet & "</table>"
        DspMenu = StrRet
    End Function

    ''' <summary>
    ''' URL-encodes the value and then turns apostrophes into %27, because the result sits inside
    ''' single-quoted href attributes. Appending "" turns Nothing into an empty string first.
    ''' </summary>
    Private Function UrlArg(ByVal value As Object) As String
        Return Server.UrlEncode(value & "").Replace("'", "%27")
    End Function
End Class
