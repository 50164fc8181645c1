' Manages project records and their membership for a web page, using ADO commands whose SQL is
' built from filter values. The two search functions build a WHERE clause of positional
' placeholders and append the matching parameters in the same order. They accept a caller-supplied
' ORDER BY only after IsSafeOrderBy approves it, and hand back an open recordset through a ByRef
' argument. DeleteData refuses removal while dependent rows exist, UpdateData inserts or updates
' depending on whether a project key is given, and UpdateProjMember applies enter, exit or delete
' actions to a member row; every write clears related utils caches and logs, and DeleteData and
' UpdateProjMember return a resource message when they change nothing and an empty string
' otherwise.
Imports seldenix.common
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions
Public Class ProjectManagementPage
    Inherits Page
    ''' <summary>
    ''' Each filter is added only when non-empty, so with all filters blank the query returns every
    ''' sys_project row; the recordset comes back in oRst and the function result is always an empty
    ''' string.
    ''' </summary>
    Function SearchData(ByRef oRst, ByVal sPName, ByVal sPAdmin, ByVal sPStatus, ByVal sPIsValid, ByVal sOrderBy)
        Dim oCmd = CreateObject("ADODB.COMMAND")
        Dim sSQL, sWhere
        Dim oConn
        sWhere = ""
        ' ADO binds "?" placeholders by position, so each condition's parameter is appended right
        ' after its text to keep both sequences aligned; e.g. only admin and status given yields
        ' "padmin = ? and pstatus = ?" with @padmin appended before @pstatus.
        If sPName <> "" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and "
            End If
            sWhere = sWhere & " pname like ?"
            oCmd.Parameters.Append(oCmd.CreateParameter("@pname", utils.getadVarWChar, 1, 255, utils.SWSQLLikeEncWithoutQuote(sPName)))
        End If
        If sPAdmin <> "" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and "
            End If
            sWhere = sWhere & " padmin = ?"
            ' 200 is adVarChar, the direction 1 is adParamInput, and the size argument caps the
            ' value at 255 characters.
            oCmd.Parameters.Append(oCmd.CreateParameter("@padmin", 200, 1, 255, sPAdmin))
        End If
        If sPStatus <> "" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and "
            End If
            sWhere = sWhere & " pstatus = ?"
            oCmd.Parameters.Append(oCmd.CreateParameter("@pstatus", utils.getadVarWChar, 1, 1, sPStatus))
        End If
        If sPIsValid <> "" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and "
            End If
            sWhere = sWhere & " isvalid = ?"
            oCmd.Parameters.Append(oCmd.CreateParameter("@isvalid", 200, 1, 1, sPIsValid))
        End If
        sSQL = "select * from sys_project"
        If sWhere <> "" Then
            sSQL = sSQL & " WHERE " & sWhere
        End If
        ' An ORDER BY that fails the pattern check is dropped without any error, so the rows then
        ' come back in no explicit order.
        If sOrderBy <> "" AndAlso IsSafeOrderBy(sOrderBy) Then
            sSQL = sSQL & " ORDER BY " & sOrderBy
        End If

        Call Database.GetDBCon(3, oConn, "")
        oCmd.ActiveConnection = oConn
        oCmd.CommandText = sSQL
        ' The option value 1 is adCmdText, telling ADO to treat CommandText as a SQL statement.
        oRst = oCmd.Execute(, , 1)
        SearchData = ""

        Call utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "strSearchSuccess"), 1, "")
    End Function
    ''' <summary>
    ''' Accepts one or more comma-separated names made of letters, digits, underscores or dots, each
    ''' optionally followed by asc or desc in any case; "pname desc, sys_project.btime" passes,
    ''' while text with a semicolon, quote, parenthesis or extra words fails.
    ''' </summary>
    Private Function IsSafeOrderBy(ByVal sOrderBy) As Boolean
        IsSafeOrderBy = Regex.IsMatch(CStr(sOrderBy), "^\s*[\w.]+(\s+(asc|desc))?(\s*,\s*[\w.]+(\s+(asc|desc))?)*\s*$", RegexOptions.IgnoreCase)
    End Function
    ''' <summary>
    ''' Builds a column-header link that calls the page script sb with the next sort expression,
    ''' toggling between sn and "sn desc" depending on the current sort so.
    ''' </summary>
    Public Function DspSort(so, sn, title)
        Dim sFLE, sDLE
        sFLE = "<span style='font-family:Marlett;'>5</span>"
        sDLE = "<span style='font-family:Marlett;'>6</span>"
        Dim strRes
        strRes = ""
        ' For so = "pname" and sn = "pname" the link requests "pname desc" and adds the first
        ' Marlett indicator; for so = "pname desc" it requests "pname" and adds the second; any
        ' other so gives a plain link to "pname" with no indicator.
        If so = sn Then
            strRes = strRes & "<a href=""javascript:sb('" & sn & " desc');"">"
            strRes = strRes & title
            strRes = strRes & sFLE
        ElseIf so = sn & " desc" Then
            strRes = strRes & "<a href=""javascript:sb('" & sn & "');"">"
            strRes = strRes & title
            strRes = strRes & sDLE
        Else
            strRes = strRes & "<a href=""javascript:sb('" & sn & "');"">"
            strRes = strRes & title
        End If
        strRes = strRes & "</a>"
        DspSort = strRes
    End Function
    ''' <summary>
    ''' Checks dependent tables in a fixed order and stops at the first with rows for this project,
    ''' returning that table's message without deleting anything; e.g. a project with both modules
    ''' and members reports only the module message.
    ''' </summary>
    Function DeleteData(ByVal pguid)
        Dim strSQL, strTmp1, pname
        strSQL = "select count(*) from sys_pmodule where pguid=" & utils.SqlEncode(pguid) & ""

        strTmp1 = ""
        If Database.getSQLCount2(strTmp1, strSQL) > 0 Then
            DeleteData = utils.getRes("sysconfig_res", "strProj_DErr_Module")
            Exit Function
        End If
        strSQL = "select count(*) from sys_pver where pguid=" & utils.SqlEncode(pguid) & ""
        strTmp1 = ""
        If Database.getSQLCount2(strTmp1, strSQL) > 0 Then
            DeleteData = utils.getRes("sysconfig_res", "strProj_DErr_Version")
            Exit Function
        End If
        strSQL = "select count(*) from sys_pmember where pguid=" & utils.SqlEncode(pguid) & ""
        strTmp1 = ""
        If Database.getSQLCount2(strTmp1, strSQL) > 0 Then
            DeleteData = utils.getRes("sysconfig_res", "strProj_DErr_Member")
            Exit Function
        End If
        strSQL = "select count(*) from chkr where pguid=" & utils.SqlEncode(pguid) & ""
        strTmp1 = ""
        If Database.getSQLCount2(strTmp1, strSQL) > 0 Then
            DeleteData = utils.getRes("sysconfig_res", "strProj_DErr_Chkr")
            Exit Function
        End If
        strSQL = "select count(*) from bugr where pguid=" & utils.SqlEncode(pguid) & ""
        strTmp1 = ""
        If Database.getSQLCount2(strTmp1, strSQL) > 0 Then
            DeleteData = utils.getRes("sysconfig_res", "strProj_DErr_Bugr")
            Exit Function
        End If
        ' The name is read before the row is deleted so the log entry can still show it.
        pname = utils.getProjValue(pguid, "pname")
        ' The project row is keyed by gguid, while the dependent tables checked above refer to it
        ' through their pguid column.
        strSQL = "delete from sys_project where gguid=" & utils.SqlEncode(pguid) & ""
        strTmp1 = ""
        Call Database.ExecuteSQL(strTmp1, strSQL)
        DeleteData = ""
        Call utils.resetProjInfo(pguid)
        Call utils.WriteLog2(utils.getRes("sysconfig_res", "LOGTP_PROJMANAGES"), utils.getRes("sysconfig_res", "strproj_modititle") & " " & pname, 3, pguid)
    End Function

    ''' <summary>
    ''' An empty fspguid means a new project: a fresh key from utils.GetGGUID is inserted with
    ''' creation and modification times; otherwise the existing row is updated and only mtime
    ''' changes. The result is always an empty string.
    ''' </summary>
    Function UpdateData(ByVal fspguid, ByVal fspname, ByVal fspadmin, ByVal fspstatus, ByVal fspdesc, ByVal fsisvalid)
        Dim oCmd, strSQL, sGUID
        If fspguid = "" Then
            ' pcd is not a placeholder; its value is written into the SQL text, so it takes no
            ' parameter below.
            strSQL = "insert into sys_project(gguid, pcd,pname,padmin,pstatus,pdesc, isvalid,btime,mtime) values(?," & utils.SqlEncodeUnicode("") & ",?,?,?,?, ?,?,?)"
        Else
            strSQL = "update sys_project set pname=?,padmin=?,pstatus=?,pdesc=?,isvalid=?,mtime=? where gguid=?"
        End If
        oCmd = CreateObject("ADODB.Command")
        oCmd.CommandText = strSQL

        ' Parameters are appended conditionally so their order matches each statement: insert
        ' needs gguid, the five fields, btime, mtime; update needs the five fields, mtime, then
        ' gguid for the WHERE clause.
        If fspguid = "" Then
            sGUID = utils.GetGGUID()
            oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, sGUID))
        End If
        oCmd.Parameters.Append(oCmd.CreateParameter(, utils.getadVarWChar, 1, 50, fspname))
        oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, fspadmin))
        oCmd.Parameters.Append(oCmd.CreateParameter(, utils.getadVarWChar, 1, 1, fspstatus))
        oCmd.Parameters.Append(oCmd.CreateParameter(, utils.getadVarWChar, 1, 255, fspdesc))
        oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 1, fsisvalid))
        If fspguid = "" Then
            ' 135 is adDBTimeStamp; this first timestamp fills btime on insert only.
            oCmd.Parameters.Append(oCmd.CreateParameter(, 135, 1, 8, Now))
        End If
        oCmd.Parameters.Append(oCmd.CreateParameter(, 135, 1, 8, Now))
        If fspguid <> "" Then
            oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, fspguid))
        End If
        oCmd.ActiveConnection = Database.ConnectDb("")
        oCmd.Execute(, , 1)
        oCmd = Nothing

        utils.resetProjInfo(fspguid)
        If fspguid <> "" Then
            Call utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "strmodifytitle"), 3, fspguid)
        Else
            Call utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "straddtitle"), 3, sGUID)
        End If
        UpdateData = ""
    End Function
    ''' <summary>
    ''' Same placeholder-and-parameter pattern as SearchData applied to sys_pmember; a blank sPGuid
    ''' lists members of all projects.
    ''' </summary>
    Function SearchProjMember(ByRef oRst, ByVal sPGuid, ByVal sOrderBy)
        Dim oCmd = CreateObject("ADODB.COMMAND")
        Dim sSQL, sWhere
        Dim oConn
        sWhere = ""
        If sPGuid <> "" Then
            If sWhere <> "" Then
                sWhere = sWhere & " and "
            End If
            sWhere = sWhere & " pguid = ?"
            oCmd.Parameters.Append(oCmd.CreateParameter("@pguid", 200, 1, 50, sPGuid))
        End If
        sSQL = "select * from sys_pmember"
        If sWhere <> "" Then
            sSQL = sSQL & " WHERE " & sWhere
        End If
        If sOrderBy <> "" AndAlso IsSafeOrderBy(sOrderBy) Then
            sSQL = sSQL & " ORDER BY " & sOrderBy
        End If

        Call Database.GetDBCon(3, oConn, "")
        oCmd.ActiveConnection = oConn
        oCmd.CommandText = sSQL
        oRst = oCmd.Execute(, , 1)
        SearchProjMember = ""

        Call utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "strSearchSuccess"), 1, "")
    End Function
    ''' <summary>
    ''' Looks up uguid in the project's member list first, because each action depends on whether a
    ''' row already exists; returns an empty string when SQL ran or a resource hint when it did not.
    ''' </summary>
    Function UpdateProjMember(ByVal sType, ByVal pguid, ByVal uguid, ByVal enterDate, ByVal memberPosition, ByVal exitDate)
        Dim oList
        Dim oUserItem
        Dim bFound, bNewOne
        Dim sSQL
        Dim oCmd
        Dim sHint
        bFound = False
        oList = utils.getPMemList(pguid)
        ' Each list item is indexed, and its first element is compared with uguid.
        For Each oUserItem In oList
            If oUserItem(0) = uguid Then
                bFound = True
                Exit For
            End If
        Next
        bNewOne = True
        oCmd = CreateObject("ADODB.COMMAND")
        ' Entering an existing member reactivates the same row instead of inserting a duplicate,
        ' clearing exitdate and resetting isvalid to 'Y'.
        If sType = "enter" Then
            '新增member
            If bFound Then
                '重新修改member
                sSQL = "update sys_pmember set enterdate=?,memberposition=?,isvalid='Y',exitdate=null where pguid=? and uguid=?"
                oCmd.Parameters.Append(oCmd.CreateParameter(, 135, 1, 8, enterDate))
                oCmd.Parameters.Append(oCmd.CreateParameter(, utils.getadVarWChar, 1, 50, memberPosition))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, pguid))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, uguid))
            Else
                sSQL = "insert into sys_pmember(pguid, uguid, enterdate, memberposition, exitdate, isvalid) values(?,?,?,?,null,'Y')"
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, pguid))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, uguid))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 135, 1, 8, enterDate))
                oCmd.Parameters.Append(oCmd.CreateParameter(, utils.getadVarWChar, 1, 50, memberPosition))
            End If
        ElseIf sType = "exit" Then
            ' Exit keeps the row and marks it invalid with the exit date, so a later enter can
            ' reactivate it.
            If bFound Then
                '离开
                sSQL = "update sys_pmember set exitdate=?,isvalid='N' where pguid=? and uguid=?"
                oCmd.Parameters.Append(oCmd.CreateParameter(, 135, 1, 8, exitDate))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, pguid))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, uguid))
            Else
                sHint = utils.getRes("sysconfig_res", "cPMem_Err_Exit")
                bNewOne = False
            End If

        Else
            ' Any sType other than "enter" or "exit" is handled as a delete, so a blank or
            ' misspelled action removes the membership row.
            If bFound Then
                '删除
                sSQL = "delete from sys_pmember where pguid=? and uguid=?"
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, pguid))
                oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, uguid))
            Else
                sHint = utils.getRes("sysconfig_res", "cPMem_Err_Delete")
                bNewOne = False
            End If

        End If
        ' bNewOne is false only when exit or delete finds no row; then no SQL runs, no cache is
        ' cleared, nothing is logged and the hint is returned.
        If bNewOne Then
            oCmd.CommandText = sSQL
            oCmd.ActiveConnection = Database.ConnectDb("")
            oCmd.Execute(, , 1)
            oCmd = Nothing
            ' Member list, user project and permission caches are cleared after the write so later
            ' lookups reread the changed membership.
            utils.resetPMemList(pguid)
            utils.resetUProj(uguid)
            utils.resetPermInfo(uguid, pguid)
            If sType = "enter" Then
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Enter") & utils.getUserValue(uguid, "uname") & "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            ElseIf sType = "exit" Then
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Exit") & utils.getUserValue(uguid, "uname") & "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            Else
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Delete") & utils.getUserValue(uguid, "uname") & "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            End If
            sHint = ""
        End If
        UpdateProjMember = sHint
    End Function
End Class
