' Shows a searchable, paged grid of the files recorded for one project. Page_Load checks the
' user's rights, builds a single WHERE clause from the query string, and uses it for both a row
' count and the row query. It then defines the grid columns and binds the rows to the seldenix
' GridPage object, passing the page itself. getTdFieldValue turns a field name into display text
' for the grid's current record. The module fields carry state between Page_Load and
' getTdFieldValue.
Option Strict Off
Option Explicit On 
imports seldenix.common
Public Class pfiles_list
    Inherits System.Web.UI.Page

#Region " Windows 窗体设计器生成的代码 "

    '该项调用是 ASP.NET Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要使用代码编辑器修改此待删除，不更要修改
        InitializeComponent()

    End Sub

    '注意: 不要以代码编辑器修改或移动此过程。
    'Web 窗体设计器内部使用了次过程。
    '使用 Web 窗体设计器修改它。
    Protected msPGuid
    Protected msPName
    Protected sKeyWord, sPFileType, sPFileValid
    Protected sProject, strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
    Protected sGuidListString
#End Region
    Protected olist As New seldenix.common.GridPage
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        ' A missing or empty pguid falls back to the last project returned by utils.getLastPCd.
        msPGuid = Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            msPGuid = utils.getLastPCd()
        End If

        sKeyWord = Request.QueryString("kwd") & ""
        sPFileType = Request.QueryString("pftype") & ""
        sPFileValid = Request.QueryString("state") & ""

        '-- 检查权限 --
        If Not (utils.getPerm("", "g_pcheck") Or utils.getPerm("", "sys_pbrow") Or utils.getPerm("", "sys_padmin")) Then
            If Not (utils.getPerm(msPGuid, "padmin") Or utils.getPerm(msPGuid, "tadmin") Or utils.getPerm(msPGuid, "proj_files_admin") Or utils.getPerm(msPGuid, "proj_files_view")) Then
                utils.NoPermEnd(msPGuid, "proj_files_view")
            End If
        End If
        msPName = utils.getProjValue(msPGuid, "pname")
        olist.WGInit()
        olist.WGParamParse()
        ' Reserves three search slots, one for each of the three filters added next.
        olist.WGResetSearchArray(3)
        olist.WGAddSearch("pfcaption", "nkeyword", sKeyWord, "")
        olist.WGAddSearch("pftype", "text", sPFileType, "")
        olist.WGAddSearch("state", "text", sPFileValid, "")
        strWhere = ""
        strWhere = olist.WGBuildSearchSQL(strWhere)
        ' The project filter is always appended, joined by "and" only when search conditions
        ' exist.
        If strWhere <> "" Then
            strWhere = strWhere & " and "
        End If
        ' Single quotes are doubled, so a pguid of a'b becomes 'a''b' in the SQL.
        strWhere = strWhere & " pguid= '" & Replace(msPGuid & "", "'", "''") & "'"
        strOrderBy = olist.WGBuildOrderBySQL("makedate desc", "makedate desc")
        ' The count query uses the same WHERE clause as the row query, so the total passed to the
        ' grid matches the filtered rows.
        strSQL = "select count(gguid) from proj_files "

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = db.getSQLCount2("", strSQL)
        strSQL = "select gguid,pvguid,pftype,pfcaption,makeuser,checkuser,uguid,makedate ,state,attachfiles0 from proj_files "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A nonzero result from OpenDbRst is treated as failure: an error text is written and the
        ' response ends.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Nine slots, one for each WGAddColumn call below.
        olist.WGResetColumnArray(9)
        olist.WGAddColumn("pfcaption", "callb", "pfcaption", utils.getRes("pman_res", "Proj_File_Caption"), "20%", "center", "noWrap")
        olist.WGAddColumn("pvguid", "callb", "pvguid", utils.getRes("pman_res", "Proj_Version_Title"), "10%", "center", "noWrap")
        olist.WGAddColumn("pftype", "info:pfiles_cate", "pftype", utils.getRes("pman_res", "Proj_File_Type"), "10%", "center", "noWrap")
        olist.WGAddColumn("makeuser", "callb", "makeuser", utils.getRes("pman_res", "Proj_File_Makeuser"), "10%", "center", "noWrap")
        olist.WGAddColumn("checkuser", "callb", "checkuser", utils.getRes("pman_res", "Proj_File_Checkuser"), "10%", "center", "noWrap")
        olist.WGAddColumn("uguid", "callb", "uguid", utils.getRes("pman_res", "Proj_File_Adduser"), "10%", "center", "noWrap")
        olist.WGAddColumn("makedate", "callb", "makedate", utils.getRes("pman_res", "Proj_File_MakeTime"), "10%", "center", "noWrap")
        olist.WGAddColumn("attachfiles0", "", "attachfiles0", utils.getRes("pman_res", "attach_file_count"), "10%", "center", "noWrap")
        olist.WGAddColumn("state", "info:valid", "state", utils.getRes("sysconfig_res", "strproj_valid"), "10%", "center", "noWrap")
        olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        ' Clears the page's own reference after binding.
        objRst = Nothing
        ' When WGExport returns True, the response is ended here.
        If olist.WGExport(False) Then
            Response.End()
        End If
    End Sub
    ''' <summary>
    ''' aField is indexed, and its first element is the field name. Values come from the grid's
    ''' current record, and unknown names give an empty string.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField)
        Dim vi, vt, z
        vi = aField
        vt = vi(0)
        Select Case vt
            Case "makedate"
                getTdFieldValue = utils.FmtTime100(olist.goWGRecordSet(vt).Value.ToString)
            Case "pvguid"
                ' The version name is looked up within the current page's project, msPGuid.
                getTdFieldValue = utils.getProjVerValue(msPGuid, olist.goWGRecordSet(vt).Value.ToString, "pvname")
            Case "pfcaption"
                ' With a non-empty show type, the caption is returned raw. Otherwise it is
                ' HTML-encoded and wrapped in a link that passes the row's gguid. An empty caption
                ' becomes a non-breaking space so the link still shows.
                If olist.gsWGShowType <> "" Then
                    getTdFieldValue = olist.goWGRecordSet(vt).Value.ToString
                Else
                    z = Server.HtmlEncode(olist.goWGRecordSet(vt).Value.ToString)
                    If z & "" = "" Then z = "&nbsp;"
                    getTdFieldValue = "<a href=""javascript:showdetailfguid('" & olist.goWGRecordSet("gguid").Value.ToString & "');"" >" & z & "</a>"
                    ' Each linked caption adds that row's uguid to a comma-separated list, for
                    ' example "u1,u2".
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & olist.goWGRecordSet("uguid").Value.ToString & ""
                End If
            Case "makeuser"
                getTdFieldValue = utils.getUserValue(olist.goWGRecordSet(vt).Value.ToString, "uname")
            Case "checkuser"
                getTdFieldValue = utils.getUserValue(olist.goWGRecordSet(vt).Value.ToString, "uname")
            Case "uguid"
                getTdFieldValue = utils.getUserValue(olist.goWGRecordSet(vt).Value.ToString, "uname")
            Case Else
                getTdFieldValue = ""
        End Select

    End Function
    ''' <summary>
    ''' Counts the rows in prm_files whose mainguid equals fguid, with quotes doubled as above.
    ''' </summary>
    Public Function getAttachCount(ByVal fguid)
        Dim ssql
        ssql = "select count(*) from prm_files where mainguid='" & Replace(fguid & "", "'", "''") & "'"
        getAttachCount = db.getSQLCount2("", ssql)
    End Function
    ''' <summary>
    ''' Returns True at the first member entry whose first element equals svalue; an empty member
    ''' list gives False.
    ''' </summary>
    Public Function userInProj(ByVal svalue, ByVal pguid)
        Dim mems, aGuid
        mems = utils.getPMemList(pguid)
        For Each aGuid In mems
            If aGuid(0) = svalue Then
                userInProj = True
                Exit Function
            End If
        Next
        userInProj = False
    End Function
End Class
