' Renders one project's module tree as HTML table rows, and each row links to the list page for
' the current type with a record count. Page_Load checks login, reads pguid, mguid and type,
' checks the browse permission, and then fills strHtml through getPModListTreeHtml. That function
' takes nodes from utils.getPModTree, indents them with mPModLeftSpace and counts records with
' GetNum. DeleteModule refuses to delete a module that still has child modules, checklists or
' bugs; otherwise it updates the parent's child count, deletes the row, resets project module info
' and writes a log entry.
Imports System
Imports System.Data.SqlClient
Imports seldenix.common

Public Class pmod_treeshow
    Inherits System.Web.UI.Page
    Protected msMsg, sMsg, mPguid, strHtml, recNum, strMguid, sType

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意: 以下代码是 Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        utils.WriteAspHeader()
        utils.LoginCheck()
        mPguid = Request.QueryString("pguid") & ""
        strMguid = Request.QueryString("mguid") & ""
        sType = Request.QueryString("type") & ""
        ' The type is used as a table name in GetNum and in the link path, so any value with
        ' characters other than word characters is cleared. An empty type then gives the
        ' permission key "_brow".
        If Not System.Text.RegularExpressions.Regex.IsMatch(sType, "^\w*$") Then
            sType = ""
        End If

        utils.NoPermEnd(mPguid, sType & "_" & Left(sType, 1) & "brow")

        strHtml = getPModListTreeHtml(mPguid)
    End Sub

    ''' <summary>
    ''' Returns "" on success, or else the resource text for the first blocking reason. The checks
    ''' run in order: child modules, then checklists, then bugs.
    ''' </summary>
    Function DeleteModule(ByVal pguid, ByVal mguid)
        '如果有子模块,不能删除
        DeleteModule = ""
        Dim strsq, strDel

        strsq = "select count(*) from sys_pmodule where pguid=" & utils.SqlEncode(pguid) & " and mparent=" & utils.SqlEncode(mguid) & ""
        strDel = ""
        If db.getSQLCount2(strDel, strsq) > 0 Then
            DeleteModule = utils.getRes("pman_res", "msModDel_Child")
            Exit Function
        End If

        '如果有检查单,不能删除
        strsq = "select count(*) from chkr where pguid=" & utils.SqlEncode(pguid) & " and mguid=" & utils.SqlEncode(mguid) & ""
        strDel = ""
        If db.getSQLCount2(strDel, strsq) > 0 Then
            DeleteModule = utils.getRes("pman_res", "msModDel_Chkr")
            Exit Function
        End If

        '如果有bug,也不能删除
        strsq = "select count(*) from bugr where pguid=" & utils.SqlEncode(pguid) & " and mguid=" & utils.SqlEncode(mguid) & ""
        strDel = ""
        If db.getSQLCount2(strDel, strsq) > 0 Then
            DeleteModule = utils.getRes("pman_res", "msModDel_Bugr")
            Exit Function
        End If

        Dim sPGguid
        '更新父子模块子模块数
        sPGguid = utils.getProjModValue(pguid, mguid, "mparent")
        If sPGguid <> "" Then
            strsq = "update sys_pmodule set childnumber=childnumber-1 where gguid=" & utils.SqlEncode(sPGguid) & ""
            strDel = ""
            db.ExecuteSQL(strDel, strsq)
        End If

        strsq = "delete from sys_pmodule where gguid=" & utils.SqlEncode(mguid) & ""
        strDel = ""
        db.ExecuteSQL(strDel, strsq)


        ' Runs after the delete so that the reset project module info no longer includes this
        ' module.
        utils.resetProjModInfo(pguid, mguid)

        utils.WriteLog2("MODMANAGE", utils.getRes("pman_res", "LOGTP_PMODDEL"), 3, pguid)
    End Function

    Function getPModListTreeHtml(ByVal pguid)
        Dim rs
        Dim retValue
        Dim CanEdit
        CanEdit = utils.getPerm(pguid, "padmin") Or utils.getPerm(pguid, "proj_mod_admin")

        rs = utils.getPModTree(pguid)

        Dim i, elem, sTitle, j
        'rs中的数据已经排过序
        j = 0
        ' Only array elements become rows. elem(0) is the depth, elem(2) the module id used in
        ' links and counts, and elem(4) the title cut to 20 by GetBrief.
        For i = LBound(rs) To UBound(rs)
            elem = rs(i)
            If IsArray(elem) Then
                ' Striping follows i, not the count of rows written, so a skipped non-array entry
                ' shifts the pattern; for example, i=1 gets class td1.
                If i Mod 2 <> 0 Then
                    retValue = retValue & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbCrLf
                Else
                    retValue = retValue & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbCrLf
                End If

                sTitle = ""
                If elem(0) = 1 Then
                    sTitle = "<img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">&nbsp;"
                Else
                    sTitle = mPModLeftSpace(elem(0))
                End If

                ' For type "bugr" this runs "select count(gguid) from bugr where mguid=<id> and
                ' pguid=<project>".
                recNum = GetNum("gguid", sType, "mguid=" & utils.SqlEncode(elem(2)) & " and pguid=" & utils.SqlEncode(mPguid) & " ")

                retValue = retValue & vbTab & "<td nowrap align=""left"" title=""" & Server.HtmlEncode(utils.getProjModFullName(pguid, elem(2)) & "") & """>" & vbCrLf
                retValue = retValue & vbTab & vbTab & sTitle & "<a target=listmodule href='../pprm/" & sType & "_list.aspx?pguid=" & Replace(Server.UrlEncode(mPguid & ""), "'", "%27") & "&mguid=" & Replace(Server.UrlEncode(elem(2) & ""), "'", "%27") & "'>" & utils.GetBrief(elem(4), 20) & " (" & recNum & ")</a></td>" & vbCrLf

                retValue = retValue & vbTab & "</tr>" & vbCrLf
                j = j + 1
            End If
        Next
        getPModListTreeHtml = retValue
    End Function

    ''' <summary>
    ''' Depth 1 returns gsLeftStart alone. Depth 3 returns gsWSpace twice and then gsLeftStart. The
    ''' tree code shows an image instead of calling this function for depth 1.
    ''' </summary>
    Function mPModLeftSpace(ByVal lcount)
        Dim i, retValue
        If lcount = 1 Then
            retValue = utils.getRes("pub_res", "gsLeftStart")
        Else
            For i = 1 To (lcount - 1)
                retValue = retValue & utils.getRes("pub_res", "gsWSpace")
            Next
            retValue = retValue & utils.getRes("pub_res", "gsLeftStart")
        End If
        mPModLeftSpace = retValue
    End Function

    ''' <summary>
    ''' Arguments go into the SQL as they are; callers encode values with SqlEncode and check the
    ''' table name first.
    ''' </summary>
    Function GetNum(sField, sTable, sWhere)
        Dim strDel
        strDel = ""
        GetNum = db.getSQLCount2(strDel, "select count(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

End Class
