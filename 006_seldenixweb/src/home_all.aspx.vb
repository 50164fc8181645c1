' Code-behind for a home page that lists every valid project the user in sUGuid belongs to or
' administers, one HTML table row per project. WriteProjectList runs one joined query over
' sys_project. For each project it calls GetNum four times and writes links that route to other
' pages through main2.aspx. Page_Load only writes the header and runs the login check. SFormatSize
' shows byte counts as megabytes.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class home_all
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These are untyped Object fields; sUGuid is the user id that the project query and the
    ''' per-user work counts compare against.
    ''' </summary>
    Protected sUGuid
    Protected sUserName
    Protected sIp
    Protected sTime
    Protected strWelcome
    Protected olist As New seldenix.common.GridPage

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        '登录校验
        LoginCheck()
    End Sub

    ''' <summary>
    ''' Builds "select count(field) from table where condition" and returns what getSQLCount2 yields
    ''' for it, e.g. GetNum("gguid", "sys_pver", "pguid='x'") counts the versions of project x;
    ''' sWhere must hold a condition, since WHERE is always added.
    ''' </summary>
    Function GetNum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSql = ""
        GetNum = getSQLCount2(sSql, "select count(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

    ''' <summary>
    ''' Same shape as GetNum, but the query uses sum(field).
    ''' </summary>
    Function GetSum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSql = ""
        GetSum = getSQLCount2(sSql, "select sum(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

    Function SFormat3(ByVal str, ByVal var1, ByVal var2, ByVal var3)
        SFormat3 = SFormat(str, var1, var2, var3)
    End Function

    ''' <summary>
    ''' Converts a byte count to megabytes: 1048576 gives 1, and any value that SFormatDouble
    ''' renders as "0.00", such as 0, becomes "0"; "M" is then appended. CLng throws on text that is
    ''' not numeric.
    ''' </summary>
    Function SFormatSize(ByVal num)
        Dim tmp, str
        tmp = CLng(num) / (1024 * 1024)
        If SFormatDouble(tmp) & "" = "0.00" Then
            str = "0"
        Else
            str = SFormatDouble(tmp)
        End If
        str = str & "M"
        SFormatSize = str
    End Function

    Function WriteProjectList()
        Dim sSql, rs, gguid, padmin, pname, sadmin, padminid, sadminid
        sSql = "select p.gguid, p.pname, upadmin.uname as padmin, utadmin.uname as tadmin, "
        sSql = sSql & "upadmin.gguid as padminid, utadmin.gguid as tadminid,usadmin.gguid as sadminid,usadmin.uname as sadmin "
        sSql = sSql & "from sys_project p "
        sSql = sSql & "left join sys_user upadmin on p.padmin=upadmin.gguid "
        sSql = sSql & "left join sys_user utadmin on p.tadmin=utadmin.gguid "
        sSql = sSql & "left join sys_user usadmin on p.sadmin=usadmin.gguid "
        ' A project qualifies if the user has a sys_pmember row for it or is its padmin, tadmin or
        ' sadmin, and its isvalid is 'Y'.
        sSql = sSql & "where (p.gguid in (select sys_pmember.pguid from sys_pmember where sys_pmember.uguid='" & sUGuid & _
        "') or (p.padmin='" & sUGuid & _
        "') or (p.tadmin='" & sUGuid & _
        "') or (p.sadmin='" & sUGuid & "')) and p.isvalid='Y' "
        Dim n, m, iPlanNum, iTaskNum
        Response.Write("<br><br>")
        OpenDbRst("", sSql, rs, False)
        While Not rs.eof
            gguid = rs("gguid").Value.ToString()
            sadminid = rs("sadminid").Value.ToString()
            padminid = rs("padminid").Value.ToString()
            sadmin = rs("sadmin").Value.ToString()
            padmin = rs("padmin").Value.ToString()
            pname = rs("pname").Value.ToString()
            ' n counts the project's versions; m counts its tasks in state P whose tasktp is not
            ' empty.
            n = GetNum("gguid", "sys_pver", "pguid='" & gguid & "'")
            m = GetNum("gguid", "prm_task", "pguid='" & gguid & "' and tasktp<>'' and state='P' ")
            ' These count works in state P or X on tasks this user tests, and works in state N on
            ' tasks this user checks.
            iPlanNum = GetNum("prm_works.gguid", "prm_works join prm_task on prm_works.tguid=prm_task.gguid", "(prm_works.state='P' or prm_works.state='X') and prm_task.pguid='" & gguid & "' and prm_task.testuguid='" & sUGuid & "'")
            iTaskNum = GetNum("prm_works.gguid", "prm_works join prm_task on prm_works.tguid=prm_task.gguid", "prm_works.state='N' and prm_task.pguid='" & gguid & "' and prm_task.checkuguid='" & sUGuid & "'")
            Response.Write("<tr align=center height=20>")
            Response.Write("<td align=left><a href=../main2.aspx?u=" & SUrlEnc("pman/proj_list.aspx?m=0&pguid=" & gguid) & " target=_top>" & Server.HtmlEncode(pname) & "</a></td>")

            Response.Write("<td><A href='#' onclick=""openwin('../personal/message_send.aspx?uguid=" & padminid & "','',640,480);return false;"">" & Server.HtmlEncode(padmin) & "</a></td>")

            ' With no sadmin, the cell holds dealEmptyStr's output and no message link, while
            ' padmin always gets a link.
            If sadmin & "" = "" Then
                Response.Write("<td>" & dealEmptyStr(sadmin) & "</td>")
            Else
                Response.Write("<td><A href='#' onclick=""openwin('../personal/message_send.aspx?uguid=" & sadminid & "','',640,480);return false;"">" & dealEmptyStr(Server.HtmlEncode(sadmin)) & "</a></td>")
            End If

            Response.Write("<td><a href=../main2.aspx?u=" & SUrlEnc("pman/proj_list.aspx?m=2&pguid=" & gguid) & " target=_top>" & n & "</a></td>")
            Response.Write("<td><a href=../main2.aspx?u=" & SUrlEnc("pprm/plan_list.aspx?taskstate=NP&lastpcd=" & gguid) & " target=_top>" & m & "</a></td>")
            ' Here lastpcd sits outside the SUrlEnc value, so it reaches main2.aspx as its own
            ' parameter, unlike the pguid and lastpcd in the two links above.
            Response.Write("<td><a href=../main2.aspx?u=" & SUrlEnc("pprm/myworks.aspx") & "&lastpcd=" & gguid & " target=_top>" & iPlanNum & "</a></td>")
            Response.Write("<td><a href=../main2.aspx?u=" & SUrlEnc("pprm/myworks.aspx") & "&lastpcd=" & gguid & " target=_top>" & iTaskNum & "</a></td>")
            Response.Write("</tr>")
            rs.MoveNext()
        End While
        rs.Close()
    End Function


End Class
