' Builds task path names and HTML option lists for one project's tasks from the prm_task and
' prm_task_relation tables. getProjTaskFullName joins a task's related parent rows into a
' backslash path. getPTaskTreeHtmlOptions selects tasks that are parents of matching children and
' renders them as indented, labelled OPTION elements, marking the one equal to ovalue. Both read a
' recordset opened through Database.OpenDbRst row by row.
Imports System.Web
Partial Public Module utils
    Public Function getProjTaskFullName(ByVal pguid, ByVal tguid)
        getProjTaskFullName = ""
        Dim sql, rst
        sql = "select prm_task.name from prm_task_relation,prm_task "
        sql = sql & "where prm_task_relation.parentguid = prm_task.gguid "
        sql = sql & "and prm_task_relation.pguid='" & Replace(pguid & "", "'", "''") & "' and prm_task_relation.childguid='" & Replace(tguid & "", "'", "''") & "' "
        ' Rows come back by descending sortid and each name is prepended, so the path runs in
        ' ascending sortid order: rows "B" (sortid 2) then "A" (1) give "\A\B". With no rows the
        ' result stays empty.
        sql = sql & "order by prm_task.sortid desc"
        Database.OpenDbRst("", sql, rst, False)
        Do While Not rst.Eof
            getProjTaskFullName = "\" & rst("name").Value.ToString & getProjTaskFullName
            rst.MoveNext()
        Loop
        rst = Nothing
    End Function
    Public Function getPTaskTreeHtmlOptions(ByVal pguid As String, ByVal ovalue As String, ByVal ocaption As String, ByVal staskstates As String, Optional ByVal bOnlyShowDirectory As Boolean = False, Optional ByVal sSelectedVersion As String = "") As Object
        Dim sHtml, i, j, sql, sortcol, rst
        sHtml = vbCrLf
        ' A leading blank-value option is added only when a caption is given, and it is selected
        ' when ovalue is empty.
        If ocaption <> "" Then
            If ovalue & "" = "" Then
                sHtml = sHtml & "<OPTION value='' selected tasktp=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
            Else
                sHtml = sHtml & "<OPTION value='' tasktp=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
            End If
        End If
        Dim sGguid, sTaskTp, sName, sState, sPuGuid, sPcGuid
        Dim sWhere As String = ""
        ' The outer query keeps only tasks of this project whose gguid is the parentguid of a
        ' relation whose child passes the filters below.
        sWhere = sWhere & "where pguid='" & Replace(pguid, "'", "''") & "' and gguid in "
        sWhere = sWhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        sWhere = sWhere & vbTab & "where prm_task_relation.pguid = '" & Replace(pguid, "'", "''") & "' "
        sWhere = sWhere & vbTab & "and prm_task_relation.parentguid = parent.gguid "
        sWhere = sWhere & vbTab & "and prm_task_relation.childguid = child.gguid "
        If bOnlyShowDirectory Then
            sWhere = sWhere & vbTab & "and child.tasktp=" & SqlEncodeUnicode("") & "  "
        End If
        If sSelectedVersion & "" <> "" Then
            sWhere = sWhere & vbTab & "and child.vguid=" & SqlEncode(sSelectedVersion) & "  "
        End If
        Dim sPar
        If staskstates <> "" Then
            sPar = ""
            ' Each character of staskstates is one state code, so "AB" yields " and
            ' (child.state='A' or child.state='B' )". With no states sPar stays empty.
            For i = 1 To Len(staskstates)
                If sPar = "" Then
                    sPar = sPar & " and (child.state='" & Replace(Mid(staskstates, i, 1), "'", "''") & "' "
                Else
                    sPar = sPar & " or child.state='" & Replace(Mid(staskstates, i, 1), "'", "''") & "' "
                End If
            Next
            sPar = sPar & ")"
        End If
        ' This closing parenthesis ends the subquery opened on the gguid test.
        sWhere = sWhere & sPar & ")"
        sortcol = " order by sortid "
        sql = "select tlevel,gguid,tasktp,name,state,testuguid,checkuguid "
        sql = sql & "from prm_task " & sWhere & sortcol
        ' A nonzero return writes the database error text and ends the response, so the loop never
        ' runs.
        If Database.OpenDbRst("", sql, rst, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        Do While Not rst.eof
            j = rst("tlevel").Value.ToString & ""
            sGguid = rst("gguid").Value.ToString & ""
            sTaskTp = rst("tasktp").Value.ToString & ""
            sName = rst("name").Value.ToString & ""
            sState = rst("state").Value.ToString & ""
            sPuGuid = rst("testuguid").Value.ToString & ""
            sPcGuid = rst("checkuguid").Value.ToString & ""

            ' Each label starts with indentation derived from tlevel, followed by the state
            ' caption in brackets.
            i = PTaskLeftSpace(j) & "[" & getCollInfo("pTASKSTATE", sState, "") & "]"
            ' Tasks with a type show the type caption, the name and both users' names joined by an
            ' encoded ampersand. Tasks without one show only the name in angle brackets.
            If sTaskTp <> "" Then
                i = i & " (" & getCollInfo("pTASKTP", sTaskTp, "") & ")"
                i = i & HtmlEncode(sName) & " (" & HtmlEncode(getUserValue(sPuGuid, "uname")) & HtmlEncode("&") & HtmlEncode(getUserValue(sPcGuid, "uname")) & ")"
            Else
                i = i & "&lt;" & HtmlEncode(sName) & "&gt;"
            End If

            ' The selected option also has its text wrapped in asterisks.
            If ovalue = sGguid Then
                sHtml = sHtml & "<OPTION value='" & HtmlEncode(sGguid) & "' SELECTED  tasktp='" & sTaskTp & "'>*" & i & "*</OPTION>" & vbCrLf
            Else
                sHtml = sHtml & "<OPTION value='" & HtmlEncode(sGguid) & "' tasktp='" & sTaskTp & "'>" & i & "</OPTION>" & vbCrLf
            End If
            rst.MoveNext()
        Loop
        rst = Nothing
        getPTaskTreeHtmlOptions = sHtml
    End Function
End Module
