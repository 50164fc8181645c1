Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Math

Imports seldenix.common

''' <summary>
''' Backs the tab strip at the top of a requirement detail view. Page_Load reads the query string,
''' resolves the project, loads the requirement row and counts its linked records. DspMenu then uses
''' arrTempMenu and those counts to build the tab HTML.
''' </summary>
Public Class reqr_detail_top
    Inherits business.RequirementForm

    ''' <summary>
    ''' defM is the default tab index taken from "m", and defUrl is the link base that arrTempMenu
    ''' holds at that index.
    ''' </summary>
    Public defM, defUrl
    Public strSql, objRst
    ''' <summary>
    ''' sReqrGuid comes from "rguid" and keys every query and tab link on this page; concatenating
    ''' with "" turns a missing value into an empty string.
    ''' </summary>
    Public sReqrGuid, msPGuid, msPName, sReqrcd, sVguid As Object
    ''' <summary>
    ''' Six slots, each holding an array of tab key, caption and link base; the keys of slots 4 and
    ''' 5 are "5" and "6", so they do not equal the index.
    ''' </summary>
    Public arrTempMenu(5)
    Public sFrom, sOwner, sState As Object
    Public sAction, sActionType As String
    'wf begin
    Public defbYellow As String
    ''' <summary>
    ''' Counts of linked chkr rows, child reqr rows and comments for the requirement; both Page_Load
    ''' and DspMenu use them to decide which tabs are shown in yellow.
    ''' </summary>
    Public chkrCount, reqrCount, commentCount As Long
    Public sWguid, sTguid, sWAction, sWActionType As String

    'wf end
    'add for transfer flow
    Protected msgTitle As String
    ''' <summary>
    ''' Set only when the requirement row is found, so both stay Nothing for an unknown rguid.
    ''' </summary>
    Protected msgURL As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '求必要的
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        ' The header and the login check run before any query string value is read or any database
        ' call is made.
        LoginCheck()

        ' A string flag rather than a Boolean; it becomes "true" only when the default tab has
        ' linked records.
        defbYellow = "false"

        sFrom = Request.QueryString("from")
        sAction = Request.QueryString("act")
        sActionType = Request.QueryString("acttype")

        'wf begin
        sWguid = Request.QueryString("wguid")
        sTguid = Request.QueryString("tguid")

        sWAction = Request.QueryString("wact")
        sWActionType = Request.QueryString("wacttype")
        'wf end

        msPGuid = "" & Request.QueryString("pguid")
        ' The project id comes from the pguid parameter, then getLastPCd, then curpguid, in that
        ' order.
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        If msPGuid = "" Then
            ' Only this last fallback is trimmed; the pguid value and the getLastPCd result are
            ' used as they are.
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If

        ' The name is looked up with whichever id the three steps above produced, including an
        ' empty one.
        msPName = getProjValue(msPGuid, "pname")
        defM = Request.QueryString("m")
        ' A missing or empty m falls back to the first tab.
        If defM = "" Then defM = 0
        sReqrGuid = "" & Request.QueryString("rguid")

        '初始化Menu
        arrTempMenu(0) = New Object() {"0", ptREQR_DETAIL(), "reqr_edit.aspx?" & getLastPCdUrl() & "&"}
        ' Each link base carries the current project parameters from getLastPCdUrl; DspMenu
        ' appends rguid to it when rendering.
        arrTempMenu(1) = New Object() {"1", getRes("ptest_res", "ptWorkFlow_TITLE"), "reqr_workflow.aspx?" & getLastPCdUrl() & "&"}
        arrTempMenu(2) = New Object() {"2", getRes("chkr_res", "ptREQR_RELATECHKR"), "reqr_link_chkr.aspx?" & getLastPCdUrl() & "&"}
        arrTempMenu(3) = New Object() {"3", getRes("chkr_res", "ptREQR_RELATEREQR"), "reqr_link_reqr.aspx?" & getLastPCdUrl() & "&"}

        ' Besides rguid, the history and discussion links also pass an object type of REQR.
        arrTempMenu(4) = New Object() {"5", getRes("bugr_res", "ptBTN_HISTORY"), "pprm_his_list.aspx?" & getLastPCdUrl() & "&objtp=REQR&"}
        arrTempMenu(5) = New Object() {"6", getRes("ptest_res", "ptDiscuss"), "../lib/comment_detail.aspx?" & getLastPCdUrl() & "&objTp=REQR&"}

        ' m picks the default tab by array index, so it must be 0 to 5, or CInt or the index
        ' fails. Every link base ends with "&", so a parameter can be appended directly.
        Me.defUrl = arrTempMenu(CInt(defM))(2)

        '-----------------------------------------
        'wf begin

        strSql = "select reqrcd,vguid,state,assignto from reqr where gguid=" & SqlEncode(sReqrGuid)
        ' On a database error the response is ended, so nothing below runs.
        If OpenDbRst("", strSql, objRst, True) <> 0 Then

            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()

        End If
        ' With no matching row, the code, version, state, owner and message fields stay unset.
        If Not objRst.eof Then
            ' A null column gives an empty string here, since DBNull.Value.ToString returns empty.
            sReqrcd = objRst("reqrcd").Value.ToString()
            sVguid = objRst("vguid").Value.ToString()
            sState = objRst("state").Value.ToString()
            sOwner = objRst("assignto").Value.ToString()

            'transfer flow begin
            msgTitle = getRes("req_res", "MSGREQ") & sReqrcd
            ' Encoded so that the relative path, with its own query, can be carried as a single
            ' parameter value.
            msgURL = Server.UrlEncode("pprm/reqr_detail_frame.aspx?rguid=" & sReqrGuid)
            'transfer flow end
        End If

        ' The three counts use the same requirement id; the reqr count takes the rows whose
        ' reqrguid points at this requirement.
        chkrCount = getSQLCount2("", "select count(*) from chkr where reqrguid=" & SqlEncode(sReqrGuid) & "")
        reqrCount = getSQLCount2("", "select count(*) from reqr where reqrguid=" & SqlEncode(sReqrGuid) & "")
        commentCount = getSQLCount2("", "select count(*) from prm_comments where objguid=" & SqlEncode(sReqrGuid) & "")
        'wf end
        If ("" & defM = "2" And chkrCount > 0) Or ("" & defM = "3" And reqrCount > 0) Or ("" & defM = "5" And commentCount > 0) Then

            ' The checks compare defM as a string against array indexes, so "5" means slot 5, the
            ' discussion tab. For example, m=2 with chkrCount 3 gives "true", while m=2 with
            ' chkrCount 0 leaves "false".
            defbYellow = "true"
        End If

    End Sub

    ''' <summary>
    ''' Builds the whole tab table as one string and returns it without writing to the response: six
    ''' tabs, a filler cell, previous/next links and a close link.
    ''' </summary>
    Function DspMenu()
        '直接写在页面上吧。。

        Dim i
        Dim str As Object

        ' The width is written as "98" & "%", which concatenates to 98%.
        str = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98" & "%"">" & vbCrLf
        str = str & "<tr>" & vbCrLf

        ' The loop bound matches the six entries of arrTempMenu.
        For i = 0 To 5
            'wf begin
            If ((i = 2 And chkrCount > 0) Or (i = 3 And reqrCount > 0) Or (i = 5 And commentCount > 0)) Then
                'wf end
                str = str & "<td width=12>"
                ' The yellow branch passes true as the third SetStyle argument and the blue branch
                ' passes false, so the script can tell which tabs have linked records.
                str = str & "<img width=12 id=left" & i & " src='../images/tabyellowleft2.gif'></td>" & vbCrLf
                str = str & "<td id=td" & i & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>"

                '如果要传新的参数，就加在onClick里面(会同时传给iframe和mouseover),如果只给iframe传，就加到defUrl(2)，
                'defURL(2)是在输出td头时加的。而这输出改变背景有用到onClick里的参数（只有一个：本身的i）
                '这里也是为了迎合输出菜单时把真正要的html写在DefUrlm_sUrl(2)..的

                str = str & "<A href='" & arrTempMenu(i)(2) & "rguid=" & UrlParam(sReqrGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',true);"" id=font" & i & ">" & vbCrLf
                ' The caption is inserted as returned by getRes, without HTML encoding.
                str = str & arrTempMenu(i)(1) & "</a>" & vbCrLf

                str = str & "</td>" & vbCrLf
                str = str & "<td width=12>"
                str = str & "<img width=12 id=right" & i & " src='../images/tabyellowright2.gif'>"
                str = str & "</td>" & vbCrLf
            Else
                str = str & "<td width=12>"
                str = str & "<img width=12 id=left" & i & " src='../images/tabblueleft.gif'></td>" & vbCrLf
                str = str & "<td id=td" & i & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"

                '如果要传新的参数，就加在onClick里面(会同时传给iframe和mouseover),如果只给iframe传，就加到defUrl(2)，
                'defURL(2)是在输出td头时加的。而这输出改变背景有用到onClick里的参数（只有一个：本身的i）
                '这里也是为了迎合输出菜单时把真正要的html写在DefUrlm_sUrl(2)..的

                str = str & "<A href='" & arrTempMenu(i)(2) & "rguid=" & UrlParam(sReqrGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',false);"" id=font" & i & ">" & vbCrLf
                str = str & arrTempMenu(i)(1) & "</a>" & vbCrLf

                str = str & "</td>" & vbCrLf
                str = str & "<td width=12>"
                str = str & "<img width=12 id=right" & i & " src='../images/tabblueright.gif'>"
                str = str & "</td>" & vbCrLf
            End If
        Next

        ' The filler cell takes the remaining width, so the tabs stay left-aligned.
        str = str & "<td width='100" & "%' background='../images/tabback.gif'>&nbsp;</td>"

        str = str & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        ' The previous and next links call functions in the parent frame, recGotoPrev and
        ' recGotoNext, rather than navigating this page.
        str = str & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf

        str = str & "</td>" & vbCrLf
        str = str & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        str = str & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
        str = str & "</td>" & vbCrLf

        str = str & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        ' onclick returns false, so the empty href never navigates and only parent.closeMe runs.
        str = str & "<a href='' onclick='parent.closeMe();return false;' title='" & getRes("pub_res", "gsCloseWindowTitle") & "'>" & getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        str = str & "</table>"
        ' The result is returned by assigning to the function name.
        DspMenu = str
    End Function

    ''' <summary>
    ''' Server.UrlEncode leaves apostrophes as they are, so they become %27 here, because the result
    ''' goes inside single-quoted href attributes.
    ''' </summary>
    Private Function UrlParam(ByVal value As Object) As String
        ' Concatenating with "" turns Nothing into an empty string before encoding.
        Return Server.UrlEncode("" & value).Replace("'", "%27")
    End Function
End Class
