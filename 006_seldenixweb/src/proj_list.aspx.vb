' Builds a filtered, sorted and paged project list page. On load it reads filter values from the
' query string and lets the olist grid helper add its search and sort clauses. A permission-based
' visibility clause is appended, the matching rows are counted, and the joined result set is
' opened and bound to olist with ten column definitions. getTdFieldValue formats the current row
' of olist.goWGRecordSet for the columns marked "callb". It also appends each linked project's
' gguid to sGuidListString. If olist reports an export, the response ends before the page footer
' is written.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class proj_list
    Inherits System.Web.UI.Page

    '用户信息
    Protected msUGuid
    '传输数据
    Protected sKeyWord
    Protected sPName
    Protected sPAdmin
    Protected sPStatus
    Protected sPIsValid
    Protected sIsControl_esti
    '数据定义
    Protected strSQL
    Protected strWhere
    Protected strOrderBy
    Protected mlngTotalRds
    '数据操作
    Protected objRst
    ''' <summary>
    ''' Comma-separated gguids of the project names rendered as links in getTdFieldValue; the comma
    ''' is added only once the string is non-empty, so there is no leading separator.
    ''' </summary>
    Protected sGuidListString
    '==========================
    '功能：    查询、排序、统计
    '==========================

    Protected olist As New common.GridPage

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该呼叫是 ASP.NET Web Form 设计器所必需的。
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' LoginCheck runs before getLoginInfo so that msUGuid is read only for a checked session.
        WriteAspHeader()
        '检查是否登录
        LoginCheck()
        '获得用户信息
        msUGuid = getLoginInfo("gguid")
        '获得传输数据
        sKeyWord = Request.QueryString("kwd") & ""
        ' padmin is not registered with olist as a search field; it is turned into a hand-built
        ' clause further down.
        sPAdmin = Request.QueryString("padmin") & "" '过滤
        sPStatus = Request.QueryString("pstatus") & "" '过滤
        sPIsValid = Request.QueryString("pisvalid") & ""
        sIsControl_esti = Request.QueryString("iscontrol_esti") & ""

        olist.WGInit()
        olist.WGParamParse()
        '定义可供检索的字段数组
        olist.WGResetSearchArray(4)
        olist.WGAddSearch("sys_project.pname", "nkeyword", sKeyWord, "")
        olist.WGAddSearch("sys_project.pstatus", "text", sPStatus, "")
        olist.WGAddSearch("sys_project.isvalid", "text", sPIsValid, "")
        olist.WGAddSearch("sys_project.iscontrol_esti", "text", sIsControl_esti, "")
        '获取搜索条件语句
        strWhere = ""
        '过滤
        If sPAdmin <> "" Then
            ' For padmin=X this yields "(sys_project.padmin=<encoded X> or
            ' sys_project.sadmin=<encoded X>)", so a project matches whether X is its padmin or
            ' its sadmin.
            strWhere = strWhere & " (sys_project.padmin=" & SqlEncode(sPAdmin)
            strWhere = strWhere & " or sys_project.sadmin=" & SqlEncode(sPAdmin) & ") "
        End If
        ' The hand-built clause is passed in as a prefix, and WGBuildSearchSQL returns the
        ' combined condition text.
        strWhere = olist.WGBuildSearchSQL(strWhere)
        '共享
        If Not (getPerm("", "g_pcheck") Or getPerm("", "sys_pbrow") Or getPerm("", "sys_padmin")) Then
            ' " and " is added only after an existing clause, so an empty filter leaves no
            ' dangling operator.
            If strWhere <> "" Then strWhere = strWhere & " and "
            strWhere = strWhere & " ((sys_project.padmin='" & msUGuid & "')"
            strWhere = strWhere & " or (sys_project.adduguid='" & msUGuid & "')"
            strWhere = strWhere & " or (sys_project.tadmin='" & msUGuid & "')"
            strWhere = strWhere & " or (sys_project.gguid"
            strWhere = strWhere & " in (select sys_pmember.pguid from sys_pmember where sys_pmember.uguid='" & msUGuid & "') "
            strWhere = strWhere & " and  sys_project.pstatus in ('D','T')))"
        End If

        '获取排序语句
        strOrderBy = olist.WGBuildOrderBySQL("sys_project.pname", "sys_project.pname")
        '获取统计记录数的SQL语句
        strSQL = "select count(sys_project.gguid) from sys_project "
        ' The count uses the same strWhere as the list query, so mlngTotalRds agrees with the rows
        ' bound for paging.
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        '获取总记录数
        mlngTotalRds = getSQLCount2("", strSQL)
        ' sys_user is joined twice: once for the padmin name as uname and once, aliased suser, for
        ' the sadmin name as suname. LEFT JOIN keeps projects that have no matching user.
        strSQL = "select sys_project.gguid, sys_project.pname,sys_user.uname,suser.uname as suname,sys_project.pstatus,sys_project.adduguid,"
        strSQL = strSQL & "sys_project.btime,sys_project.isvalid,sys_project.starttime,sys_project.endtime,sys_project.iscontrol_esti from "
        strSQL = strSQL & "sys_project LEFT JOIN sys_user ON sys_project.padmin = sys_user.gguid"
        strSQL = strSQL & " LEFT JOIN sys_user as suser ON sys_project.sadmin = suser.gguid"
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        '新增排序
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        '打开对象结果集
        If OpenDbRst("", strSQL, objRst) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        '记录LOG
        WriteLog2("PROJMANAGE", getRes("sysconfig_res", "strproj_list"))

        ' The column array is sized for the ten WGAddColumn calls. The "callb" columns (pname,
        ' iscontrol_esti, btime, starttime, endtime) are exactly the cases that getTdFieldValue
        ' handles.
        olist.WGResetColumnArray(10)
        olist.WGAddColumn("pname", "callb", "sys_project.pname", getRes("sysconfig_res", "strproj_lname"), "15%", "left")
        olist.WGAddColumn("uname", "", "sys_user.uname", getRes("sysconfig_res", "strproj_admin"), "10%", "center")
        olist.WGAddColumn("suname", "", "suser.uname", getRes("pman_res", "pmSuperadmin"), "10%", "center")
        olist.WGAddColumn("iscontrol_esti", "callb", "sys_project.iscontrol_esti", getRes("pman_res", "pmcontrolEstimate"), "10%", "center")
        olist.WGAddColumn("pstatus", "info:pPROJSTATE", "sys_project.pstatus", getRes("sysconfig_res", "strproj_state"), "10%", "center")
        olist.WGAddColumn("btime", "callb", "sys_project.btime", getRes("sysconfig_res", "strproj_date"), "15%", "center")
        olist.WGAddColumn("isvalid", "info:valid", "sys_project.isvalid", getRes("sysconfig_res", "strproj_valid"), "10%", "center")
        olist.WGAddColumn("starttime", "callb", "sys_project.starttime", getRes("pman_res", "plan_start_time"), "15%", "center")
        olist.WGAddColumn("endtime", "callb", "sys_project.endtime", getRes("sysconfig_res", "strproj_enddate"), "15%", "center")
        olist.WGAddColumn("adduguid", "user", "sys_project.adduguid", getRes("pman_res", "Proj_File_Adduser"), "10%", "center")
        '绑定数据集
        olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        '解放资源
        objRst = Nothing

        ' When WGExport returns True the response ends here, so WriteAspCopy is skipped for
        ' exports.
        If olist.WGExport() Then
            Response.End()
        End If

        WriteAspCopy()
    End Sub

    '转化字段,生成字段链接
    Function getTdFieldValue(ByVal aField)
        Dim afv, sRetVal, sfv, sValue
        Dim sActionList As String

        afv = aField
        sfv = afv(0)
        Select Case sfv
            Case "btime"
                sRetVal = FmtTime100((olist.goWGRecordSet(sfv).Value).ToString)
            Case "starttime"
                sRetVal = FmtTime100((olist.goWGRecordSet(sfv).Value).ToString)
            Case "endtime"
                sRetVal = FmtTime100((olist.goWGRecordSet(sfv).Value).ToString)
            Case "pname"
                ' When gsWGShowType is set, the raw name is returned without encoding or a link,
                ' and nothing is added to sGuidListString.
                If olist.gsWGShowType <> "" Then
                    sRetVal = (olist.goWGRecordSet(sfv).Value).ToString
                Else
                    sValue = Server.HtmlEncode((olist.goWGRecordSet(sfv).Value).ToString)
                    ' An empty name becomes &nbsp; so the link still has visible content.
                    If sValue & "" = "" Then
                        sValue = "&nbsp;"
                    End If
                    sActionList = GetProjMemuActionList((olist.goWGRecordSet("gguid").Value).ToString)
                    ' The right-click menu is attached only when CanMDataInput allows it;
                    ' goContext receives the gguid, the row counter, 226 and the "Y"/"N" action
                    ' flag.
                    If CanMDataInput() Then
                        sRetVal = "<a href=""javascript:showdetailproj(" & olist.giWGTRCount & ", '" & (olist.goWGRecordSet("gguid").Value).ToString & "',0);"" onContextMenu=""goContext('" & (olist.goWGRecordSet("gguid").Value).ToString & "'," & olist.giWGTRCount & ",226,'" & sActionList & "');return false;"" >" & sValue & "</a>"
                    Else
                        sRetVal = "<a href=""javascript:showdetailproj(" & olist.giWGTRCount & ", '" & (olist.goWGRecordSet("gguid").Value).ToString & "',0);"" >" & sValue & "</a>"
                    End If

                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & (olist.goWGRecordSet("gguid").Value).ToString & ""
                End If
            Case "iscontrol_esti"
                sRetVal = (olist.goWGRecordSet(sfv).Value).ToString
                ' Only "Y" maps to msPERSONAL_ONLINE; any other value, including an empty one from
                ' a null field, maps to msPERSONAL_NOTONLINE.
                If sRetVal = "Y" Then
                    sRetVal = getRes("personal_res", "msPERSONAL_ONLINE")
                Else
                    sRetVal = getRes("personal_res", "msPERSONAL_NOTONLINE")
                End If
            Case Else
                sRetVal = ""
        End Select
        getTdFieldValue = sRetVal
    End Function

    ''' <summary>
    ''' Returns "Y" when the user holds padmin permission on this project or the global sys_padmin
    ''' permission, and "N" otherwise.
    ''' </summary>
    Private Function GetProjMemuActionList(ByVal pguid)
        Dim sRetVal As String

        If getPerm(pguid, "padmin") Or getPerm("", "sys_padmin") Then
            sRetVal = "Y"
        Else
            sRetVal = "N"
        End If

        GetProjMemuActionList = sRetVal
    End Function

#Region " Web 窗体设计器生成的代码 "
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
#End Region
End Class
