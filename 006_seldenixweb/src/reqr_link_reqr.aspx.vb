' Lists, in a paged grid, the requirement records whose reqrguid equals the rguid query value,
' joined with project, version, module and user names and counts of related chkr and reqr rows.
' Page_Load checks login and permission, settles the project guid, loads filters and columns into
' the shared listlib grid, builds a count query and a select that share one WHERE clause, then
' opens and binds the recordset. The page passes itself to WGBindRecordSet, and its public
' functions getTdFieldValue and WGGetMessageContent format cells from the row that
' listlib.goWGRecordSet is on. An export request ends the response after binding.
Imports seldenix.common

''' <summary>
''' Column headers come from pt members reached through Me. Two of them need a DirectCast to
''' ProjectParamsPage, so this page's base chain must include that type or the cast fails at run
''' time.
''' </summary>
Public Class reqr_link_reqr
    Inherits seldenix.business.RequirementForm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' These fields are untyped (Object) and public. sGuidListString collects a comma-separated
    ''' list of row gguids while cells are rendered.
    ''' </summary>
    Public sRguid, msPGuid, msUGuid, msPName, sKeyWord, sState, sVGuid, sMGuid, sUGuid
    Public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
    Public sGuidListString
    
    ''' <summary>
    ''' listlib holds all grid state: search and column arrays, the bound recordset, the current row
    ''' counter and the show type read by the cell formatters.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage
    
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()

        ' Without an rguid nothing can be listed, so the response stops after only the header from
        ' WriteAspHeader.
        sRguid = Request.QueryString("rguid")
        If sRguid = "" Then
            Response.End()
        End If

        msUGuid = utils.getLoginInfo("gguid")
        ' Appending "" turns a missing query value into an empty string, so the empty tests below
        ' also catch an absent key.
        msPGuid = Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            ' The project guid falls back in a fixed order: the pguid query value, then
            ' getLastPCd, then the trimmed curpguid query value.
            msPGuid = utils.getLastPCd()
        End If
        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If

        ' The browse permission is checked against the resolved project before its name or any
        ' rows are read.
        utils.NoPermEnd(msPGuid, "reqr_rbrow")
        
        msPName = utils.getProjValue(msPGuid, "pname")        
        ' The filter values are also made non-null with & "". An empty value is passed to
        ' WGAddSearch as is.
        sKeyWord = Request.QueryString("kwd") & ""
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""
        
        '----------------------------------------------------
        '2.从querystring中读出参数，（通用）
        '----------------------------------------------------
        Call listlib.WGInit()
        ' WGInit must run before WGParamParse, and both before the search and column arrays are
        ' reset and filled.
        Call listlib.WGParamParse()

        '----------------------------------------------------
        '3.设置查询条件（专用）
        '----------------------------------------------------
        Call listlib.WGResetSearchArray(5)
        ' Five filters match the size of 5 given to WGResetSearchArray. The keyword filter covers
        ' both reqrcd and reqroutline.
        Call listlib.WGAddSearch("reqrcd,reqroutline", "nkeyword", sKeyWord, "")
        Call listlib.WGAddSearch("state", "text", sState, "")
        Call listlib.WGAddSearch("vguid", "text", sVGuid, "")
        Call listlib.WGAddSearch("mguid", "text", sMGuid, "")
        Call listlib.WGAddSearch("uguid", "text", sUGuid, "")

        '----------------------------------------------------
        '4.从查询条件数组生成SQL语句
        '----------------------------------------------------
        strWhere = "reqrguid='" & Replace(CStr(sRguid), "'", "''") & "' and state <>''"
        ' Single quotes in rguid were doubled above. A user without reqr_rallbrow sees only their
        ' own rows, for example reqrguid='R' and state <>'' and uguid = 'U'.
        If Not utils.getPerm(msPGuid, "reqr_rallbrow") Then
            strWhere = strWhere & " and uguid = '" & msUGuid & "'"
        End If
        ' WGBuildSearchSQL takes the fixed condition and returns it with the user's filters
        ' appended.
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        '----------------------------------------------------
        '5.生成排序SQL语句
        '----------------------------------------------------
        strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc", "")
        
        '----------------------------------------------------
        '获得记录总数，用于生成翻页栏
        '----------------------------------------------------
        strSQL = "select count(gguid) from reqr "
        ' The count uses the same WHERE as the select, so the paging total matches the listed
        ' rows.
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' mlngTotalRds is later passed to WGBindRecordSet for the paging bar.
        mlngTotalRds = db.getSQLCount2("", strSQL)

        '----------------------------------------------------
        '生成SQL语句
        '----------------------------------------------------
        strSQL = "SELECT reqr.gguid,reqr.reqrcd,reqr.reqroutline,reqr.state,reqr.btime,reqr.attachfiles0,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        ' The lock and pause columns are selected only for the state icon built in
        ' getTdFieldValue.
        strSQL = strSQL & " reqr.lockuguid, reqr.locktime, reqr.pausestate, reqr.pauseuguid, reqr.pausetime, reqr.priority, reqr.severity,"
        ' The alias uguid is what WGGetMessageContent reads as the message recipient.
        strSQL = strSQL & " sys_user.uname,sys_user.gguid as uguid "
        ' Correlated subqueries give each row its number of chkr rows and of child reqr rows that
        ' point back to it through reqrguid.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"
        ' LEFT JOINs keep a requirement even when its module, project, version or user is missing;
        ' the names then come back null.
        strSQL = strSQL & " FROM ((((reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid) "
        strSQL = strSQL & " LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)"

        '----------------------------------------------------
        '查询条件
        '----------------------------------------------------
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        '----------------------------------------------------
        '排序条件
        '----------------------------------------------------
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        '----------------------------------------------------
        '生成记录集
        '----------------------------------------------------
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            ' A nonzero return from OpenDbRst is treated as failure: a localized error is written
            ' and the page stops.
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '----------------------------------------------------
        '访问记录日志
        '----------------------------------------------------
        utils.WriteLog2("REQR", Me.ptLOG_CA, 1, "")
        '----------------------------------------------------
        '设置表格栏
        '----------------------------------------------------
        Call listlib.WGResetColumnArray(11) '设置要显示的列数

        ' Eleven columns match WGResetColumnArray(11). The six keys marked callb are exactly the
        ' cases getTdFieldValue handles, and the msguser key uname is the one case in
        ' WGGetMessageContent.
        Call listlib.WGAddColumn("state", "callb", "reqr.state", Me.ptREQR_CURSTATE, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcd", "callb", "reqr.reqrcd", Me.ptREQR_CODE, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("reqroutline", "callb", "reqr.reqroutline", Me.ptREQR_FUN_DESC, "30%", "left", "")
        Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", DirectCast(Me, seldenix.business.ProjectParamsPage).ptVER_VALID(), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", DirectCast(Me, seldenix.business.ProjectParamsPage).ptMD_NAME(), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("priority", "info:PRIORITY", "reqr.priority", utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("severity", "info:SEVERITY", "reqr.severity", utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("chkrcount", "callb", "chkrcount", utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcount", "callb", "reqrcount", utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("uname", "msguser", "sys_user.uname", Me.ptREQR_ADD_MAN, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("btime", "callb", "reqr.btime", Me.ptREQR_ADDDATE, "10%", "center", "noWrap")
        '----------------------------------------------------
        '把记录集绑定到表格
        '----------------------------------------------------
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        ' The grid keeps its own reference in goWGRecordSet, which the formatters read, so the
        ' page's field is cleared after binding.
        objRst = Nothing
        '----------------------------------------------------
        '输出到word
        '----------------------------------------------------
        If listlib.WGExport(False) Then
            ' When WGExport returns True the export has been produced, and ending here stops the
            ' normal page markup from being added.
            Response.End()
        End If
    End Sub

    '*******************************************************************
    Public Function getTdFieldValue(ByVal aField)
        ' sRtnStr starts as Nothing; concatenating it with & gives a string, so the btime branch
        ' can append to it directly.
        Dim sRtnStr, sField
        sField = aField(0)
        Select Case sField
            Case "btime"
                ' A non-empty gsWGShowType marks an export, which gets plain values; an empty one
                ' marks the HTML grid.
                If listlib.gsWGShowType <> "" Then
                    sRtnStr = sRtnStr & utils.FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
                Else
                    sRtnStr = sRtnStr & utils.FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    sRtnStr = utils.getCollInfo("PREQRSTATE", listlib.goWGRecordSet(sField).Value.ToString, "")
                Else
                    ' On screen the state becomes an image built from the state code plus the
                    ' row's lock and pause fields.
                    sRtnStr = utils.getStateImgHtml("PREQRSTATE", listlib.goWGRecordSet(sField).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("pausetime").Value.ToString)
                End If
            Case "reqrcd"       '结果信息
                If (listlib.gsWGShowType <> "") Then
                    sRtnStr = listlib.goWGRecordSet(sField).Value().ToString()
                Else
                    ' The link passes the grid's current row counter and the row gguid to the
                    ' client-side showdetailreqr.
                    sRtnStr = "<a href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '"
                    sRtnStr = sRtnStr & listlib.goWGRecordSet("gguid").Value.ToString()
                    sRtnStr = sRtnStr & "');"" alt=" & ptMsgViewDetail() & ">"
                    sRtnStr = sRtnStr & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString() & "")
                    sRtnStr = sRtnStr & "</a>"
                    ' A clip icon is shown when attachfiles0 is greater than zero.
                    If (listlib.goWGRecordSet("attachfiles0").Value > 0) Then
                        sRtnStr = sRtnStr & "<img src=../images/clip.gif>"
                    End If

                    ' The gguid is added only in HTML mode, once per rendered reqrcd cell, so rows
                    ' a then b give "a,b".
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString() & ""
                End If
            Case "reqroutline"            '功能描述
                ' CSV gets the raw outline and other exports get it HTML-encoded. On screen the
                ' full encoded text sits in the title and the cell shows GetBrief of it with 50.
                If listlib.gsWGShowType = "CSV" Then
                    sRtnStr = listlib.goWGRecordSet(sField).Value.ToString()
                ElseIf (listlib.gsWGShowType <> "") Then
                    sRtnStr = utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString())
                Else
                    sRtnStr = "<font title=""" & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString()) & """>"
                    sRtnStr = sRtnStr & utils.GetBrief(utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString() & ""), 50)
                    sRtnStr = sRtnStr & "</font>"
                End If
            Case "chkrcount"'引用检点表
                If listlib.gsWGShowType <> "" Then
                    sRtnStr = listlib.goWGRecordSet(sField).Value.ToString()
                Else
                    ' The count links to showdetailreqr2 with the row counter and gguid. The
                    ' tooltip comes from reqr_res.
                    sRtnStr = "<a href=""javascript:showdetailreqr2(" & listlib.giWGTRCount & ",'"
                    sRtnStr = sRtnStr & listlib.goWGRecordSet("gguid").value.ToString() & "');"" "
                    sRtnStr = sRtnStr & "title=""" & utils.getRes("reqr_res", "RELATECHKR_tips") & """>"
                    sRtnStr = sRtnStr & listlib.goWGRecordSet(sField).Value.ToString()
                    sRtnStr = sRtnStr & "</a>"
                End If
            Case "reqrcount"'引用需求
                If listlib.gsWGShowType <> "" Then
                    sRtnStr = listlib.goWGRecordSet(sField).Value.ToString()
                Else
                    ' Same pattern as chkrcount, but it calls showdetailreqr3 for child
                    ' requirements.
                    sRtnStr = "<a href=""javascript:showdetailreqr3(" & listlib.giWGTRCount & ",'"
                    sRtnStr = sRtnStr & listlib.goWGRecordSet("gguid").value.ToString() & "');"" "
                    sRtnStr = sRtnStr & "title=""" & utils.getRes("reqr_res", "RELATEREQR_tips") & """>"
                    sRtnStr = sRtnStr & listlib.goWGRecordSet(sField).Value.ToString()
                    sRtnStr = sRtnStr & "</a>"
                End If
            Case Else
                ' Any other key yields an empty cell.
                sRtnStr = ""
        End Select
        Return sRtnStr
    End Function


    '------------------------------------------------------------------------------------
    ' Function WGGetMessageContent(aField,sUguid,sTitle,sContent,sURL)
    ' 功能：得到指定记录的消息内容
    ' 参数：aField ---   字段名
    '       sUguid ---   消息的发送人guid
    '       sTitle ---   消息标题
    '       sContent--   消息内容
    '       sURL   ---   连接网址
    ' 时间：2003.10.9
    '------------------------------------------------------------------------------------
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        ' The results come back through the ByRef parameters and are set only for the uname
        ' column. sContent is not assigned.
        Dim sField, sRtnStr
        sField = aField(0)
        Select Case sField
            Case "uname"
                ' The recipient is the row's user, read through the uguid alias from the select.
                sUguid = listlib.goWGRecordSet("uguid").Value.ToString()
                sTitle = utils.getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString()
                ' The URL opens the detail frame for the row's gguid and carries the current
                ' project guid, URL-encoded, as lastpcd.
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)
        End Select
    End Function
End Class
