Imports seldenix.common.utils
Imports seldenix.common.list
Imports seldenix.common.db

''' <summary>
''' Shows a paged, filterable grid of user records and lets the viewer edit each user's senior
''' member, technical level, headship level, contract price and work-time price in place. Page_Load
''' checks login and permission, applies any posted "UPDATE" through SubmitUpdateData, then builds
''' the search and order clauses, counts the matching rows, opens the recordset, defines ten columns
''' and binds the grid. GetTdFieldValue returns the HTML for the columns added with "callb", which
''' are ucd, seniormember, teclevel, headshiplevel, contractprice and worktimeprice. In edit mode
''' every row renders controls with the same names, so a post sends comma-joined lists that
''' SubmitUpdateData splits by position into one update per user.
''' </summary>
Public Class user_level_set
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' Untyped page fields shared by Page_Load, GetTdFieldValue and SubmitUpdateData;
    ''' sGuidListString builds up a comma-separated list of the gguids rendered in edit mode, and
    ''' sPerform becomes "SUCCESS" after an update pass.
    ''' </summary>
    Protected msUGuid, sKeyWord, sStatus, sValid, sAction, sPerform, strSQL, strWhere, strOrderBy, mlngTotalRds, objRst, sGuidListString
    Protected olist As New seldenix.common.GridPage, oUser As New seldenix.business.UserPage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Call WriteAspHeader()
        ' Login and the "sys_ubrow" permission check are called before any form data is read, so
        ' an update post is processed only after them.
        Call LoginCheck()
        Call NoPermEnd("", "sys_ubrow")

        ' Appending "" turns a missing form field into an empty string, so the filters below
        ' compare against "" rather than Nothing.
        sKeyWord = Request.Form("txtKwd") & ""
        sStatus = Request.Form("cboStatus") & ""
        sValid = Request.Form("cboIsvalid") & ""
        sAction = Request.Form("hidAct")
        ' The update runs before the list query, so the grid rendered in this same response
        ' already shows the saved values.
        If sAction = "UPDATE" Then SubmitUpdateData()

        sAction = ""
        olist.WGInit()
        olist.WGParamParse()
        oUser.user_edit_init("", "frmSearch", "../")

        ' Sized for three search conditions, one for each WGAddSearch call below.
        olist.WGResetSearchArray(3)
        ' The single keyword is matched across three columns: worknumber, ucd and uname.
        olist.WGAddSearch("worknumber,ucd,uname", "nkeyword", sKeyWord, "")
        olist.WGAddSearch("status", "text", sStatus, "")
        olist.WGAddSearch("isvalid", "text", sValid, "")
        strWhere = olist.WGBuildSearchSQL(strWhere)
        ' Both arguments are "ucd", so ucd is the default sort.
        strOrderBy = olist.WGBuildOrderBySQL("ucd", "ucd")

        ' The count reuses strWhere, so the total passed to the grid matches the rows the list
        ' query returns.
        strSQL = "select count(gguid) from sys_user "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere

        mlngTotalRds = getSQLCount2("", strSQL)
        '设置本页查询的SQL语句strSQL.
        strSQL = "select gguid,worknumber,ucd,uname,seniormember,teclevel,headshiplevel,contractprice,worktimeprice,status,isvalid from sys_user  "
        '设置query结果集的查询条件strWhere.
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

        '取得query结果集objRst.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '写log
        Call WriteLog2("USERMANAGE", getRes("sysconfig_res", "strsearchtitle"), 1, "")

        '定义列表
        olist.WGResetColumnArray(10)

        olist.WGAddColumn("worknumber", "", "worknumber", getRes("sysconfig_res", "usrWorkerID2"), "6%", "center", "noWrap")
        olist.WGAddColumn("ucd", "callb", "ucd", getRes("sysconfig_res", "strsys_ucd"), "10%", "center", "noWrap")
        olist.WGAddColumn("uname", "", "uname", getRes("sysconfig_res", "strsys_uname"), "10%", "left", "")
        olist.WGAddColumn("seniormember", "callb", "seniormember", getRes("sysconfig_res", "usrHeader"), "15%", "center", "noWrap")
        olist.WGAddColumn("teclevel", "callb", "teclevel", getRes("sysconfig_res", "usrWorkLevel"), "10%", "center", "noWrap")
        olist.WGAddColumn("headshiplevel", "callb", "headshiplevel", getRes("sysconfig_res", "usrPositionLevel"), "10%", "center", "noWrap")
        olist.WGAddColumn("contractprice", "callb", "contractprice", getRes("sysconfig_res", "contractprice"), "10%", "center", "noWrap")
        olist.WGAddColumn("worktimeprice", "callb", "worktimeprice", getRes("sysconfig_res", "worktimeprice"), "10%", "center", "noWrap")
        olist.WGAddColumn("status", "info:USER_STATUS", "status", getRes("sysconfig_res", "strsys_ustate"), "10%", "center", "noWrap")
        olist.WGAddColumn("isvalid", "info:VALID", "isvalid", getRes("sysconfig_res", "strisvalid"), "10%", "center", "noWrap")

        '显示列表头.
        olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        objRst = Nothing
        ' When WGExport(False) returns True the response is ended here, so nothing else is written
        ' after it.
        If olist.WGExport(False) Then Response.End()

    End Sub

    ''' <summary>
    ''' aField(0) is the column name, and the value is read from the grid's current row in
    ''' olist.goWGRecordSet. A non-empty gsWGShowType gives the plain field text. Otherwise the cell
    ''' holds a link or an edit control. Columns not listed return "".
    ''' </summary>
    Public Function GetTdFieldValue(aField)
        Dim sHtm, sName
        sName = aField(0)
        Select Case sName
            Case "ucd"
                If olist.gsWGShowType <> "" Then
                    sHtm = olist.goWGRecordSet(sName).Value.ToString() & ""
                Else
                    ' CanMDataInput only decides whether the link also gets an onContextMenu
                    ' handler (goContext with 206); the online and offline rendering is otherwise
                    ' the same in both branches.
                    If CanMDataInput() Then
                        ' A non-Nothing result from getOnlineInfobyUserGuid marks the user as
                        ' online: bold red text with the strUserOnline title, otherwise a plain
                        ' link with strUserOffline.
                        If Not getOnlineInfobyUserGuid(olist.goWGRecordSet("gguid").Value.ToString()) Is Nothing Then
                            sHtm = sHtm & "<span title=""" & getRes("sysconfig_res", "strUserOnline") & """><b><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & _
                            olist.goWGRecordSet("gguid").Value.ToString() & "',0);""  onContextMenu=""goContext('" & olist.goWGRecordSet("gguid").Value.ToString() & "'," & olist.giWGTRCount & ",206);return false;""><font color=red>" & olist.goWGRecordSet(sName).Value.ToString() & "</font></a></b></span>" & vbCrLf
                        Else
                            sHtm = sHtm & "<span title=""" & getRes("sysconfig_res", "strUserOffline") & """><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & _
                            olist.goWGRecordSet("gguid").Value.ToString() & "',0);""   onContextMenu=""goContext('" & olist.goWGRecordSet("gguid").Value.ToString() & "'," & olist.giWGTRCount & ",206);return false;"">" & olist.goWGRecordSet(sName).Value.ToString() & "</a></span>" & vbCrLf
                        End If
                    Else
                        If Not getOnlineInfobyUserGuid(olist.goWGRecordSet("gguid").Value.ToString()) Is Nothing Then
                            sHtm = sHtm & "<span title=""" & getRes("sysconfig_res", "strUserOnline") & """><b><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & _
                            olist.goWGRecordSet("gguid").Value.ToString() & "',0);"" ><font color=red>" & olist.goWGRecordSet(sName).Value.ToString() & "</font></a></b></span>" & vbCrLf
                        Else
                            sHtm = sHtm & "<span title=""" & getRes("sysconfig_res", "strUserOffline") & """><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & _
                            olist.goWGRecordSet("gguid").Value.ToString() & "',0);"" >" & olist.goWGRecordSet(sName).Value.ToString() & "</a></span>" & vbCrLf
                        End If
                    End If
                    ' A comma goes in only between entries, so rows with gguids A then B give
                    ' "A,B".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & olist.goWGRecordSet("gguid").Value.ToString() & ""
                End If
            Case "seniormember"
                If olist.gsWGShowType <> "" Then
                    sHtm = olist.goWGRecordSet(sName).Value.ToString() & ""
                Else
                    ' Every row repeats cboSeniormember and hidGguid under the same names, so the
                    ' browser posts them as comma-joined lists in row order. The hidden gguid
                    ' lives only in this cell, so this column must stay in the grid for
                    ' SubmitUpdateData to find its rows.
                    sHtm = sHtm & "<SELECT id=cboSeniormember name=cboSeniormember STYLE=""width:150px"">"" " & getHeaderListHtmlOptions(olist.goWGRecordSet(sName).Value.ToString(), "", False) & "</SELECT>"
                    sHtm = sHtm & "<input type=hidden name=hidGguid id=hidGguid value=" & olist.goWGRecordSet("gguid").Value.ToString() & ">"
                End If
            Case "teclevel"
                If olist.gsWGShowType <> "" Then
                    sHtm = olist.goWGRecordSet(sName).Value.ToString() & ""
                Else
                    sHtm = sHtm & "<SELECT id=cboTeclevel name=cboTeclevel STYLE=""width:60px"">"" " & getTechLevelListHtmlOptions(olist.goWGRecordSet(sName).Value.ToString(), "", False) & "</SELECT>"
                End If
            Case "headshiplevel"
                If olist.gsWGShowType <> "" Then
                    sHtm = olist.goWGRecordSet(sName).Value.ToString() & ""
                Else
                    sHtm = sHtm & "<SELECT id=cboHeadshiplevel name=cboHeadshiplevel STYLE=""width:120px"">"" " & getHeadShipListHtmlOptions(olist.goWGRecordSet(sName).Value.ToString(), "", False) & "</SELECT>"
                End If
            Case "contractprice"
                If olist.gsWGShowType <> "" Then
                    sHtm = olist.goWGRecordSet(sName).Value.ToString() & ""
                Else
                    ' Both price boxes share a name across rows for the same positional posting as
                    ' the dropdowns.
                    sHtm = sHtm & SFormatMoney("<INPUT id=txtContractprice name=txtContractprice type=text STYLE=""width:60px"" value=" & olist.goWGRecordSet(sName).Value.ToString() & ">")
                End If
            Case "worktimeprice"
                If olist.gsWGShowType <> "" Then
                    sHtm = olist.goWGRecordSet(sName).Value.ToString() & ""
                Else
                    sHtm = sHtm & SFormatMoney("<INPUT id=txtWorktimeprice name=txtWorktimeprice STYLE=""width:60px"" type=text value=" & olist.goWGRecordSet(sName).Value.ToString() & ">")
                End If
            Case Else
                sHtm = ""
        End Select
        GetTdFieldValue = sHtm
    End Function

    ''' <summary>
    ''' Gives "url=" plus the encoded current path and query, ending in "?" or "&amp;" so a
    ''' parameter can be appended; for /a.aspx?p=2 the encoded part is "/a.aspx?p=2&amp;", and with
    ''' no query it is "/a.aspx?".
    ''' </summary>
    Protected Function GetCurrentUrl()
        Dim strCur As String
        strCur = Request.ServerVariables("URL").ToString() & "?" & Request.QueryString.ToString()
        If Not Request.QueryString.ToString() = "" Then
            strCur = strCur & "&"
        End If
        GetCurrentUrl = "url=" & SUrlEnc(strCur)
    End Function


    ''' <summary>
    ''' Matches fields by position: element i of every posted list belongs to the user in aGguid(i),
    ''' so all the lists must come in the same row order and be at least as long as aGguid.
    ''' </summary>
    Protected Sub SubmitUpdateData()
        Dim sWorktimeprice, sContractprice, sHeadshiplevel, sTeclevel, sSeniormember, sGguid
        Dim aWorktimeprice, aContractprice, aHeadshiplevel, aTeclevel, aSeniormember, aGguid
        Dim i
        sWorktimeprice = Request.Form("txtWorktimeprice")
        sContractprice = Request.Form("txtContractprice")
        sHeadshiplevel = Request.Form("cboHeadshiplevel")
        sTeclevel = Request.Form("cboTeclevel")
        sSeniormember = Request.Form("cboSeniormember")
        sGguid = Request.Form("hidGguid")
        ' With no hidGguid posted, nothing is updated and sPerform stays unchanged.
        If sGguid <> "" Then
            ' A limit of -1 keeps every element.
            aWorktimeprice = Split(sWorktimeprice, ",", -1, CompareMethod.Text)
            aContractprice = Split(sContractprice, ",", -1, CompareMethod.Text)
            aHeadshiplevel = Split(sHeadshiplevel, ",", -1, CompareMethod.Text)
            aTeclevel = Split(sTeclevel, ",", -1, CompareMethod.Text)
            aSeniormember = Split(sSeniormember, ",", -1, CompareMethod.Text)
            aGguid = Split(sGguid, ",", -1, CompareMethod.Text)
            strSQL = ""

            For i = 1 To aGguid.length - 1
                sGguid = aGguid(i).ToString() & ""
                sWorktimeprice = aWorktimeprice(i).ToString() & ""
                sContractprice = aContractprice(i).ToString() & ""
                sHeadshiplevel = aHeadshiplevel(i).ToString() & ""
                sTeclevel = aTeclevel(i).ToString() & ""
                sSeniormember = aSeniormember(i).ToString() & ""

                ' A row is written only when both prices pass IsNumeric; a value such as "12a"
                ' leaves that user's row unchanged. Val then Str turns "12.5" into " 12.5", with
                ' the leading space Str gives non-negative numbers.
                If IsNumeric(sWorktimeprice) And IsNumeric(sContractprice) Then
                    strSQL = "update sys_user"
                    '更新基本信息
                    strSQL = strSQL & " set worktimeprice=" & Str(Val(sWorktimeprice))
                    strSQL = strSQL & ", contractprice=" & Str(Val(sContractprice))
                    ' The two level values go through SqlEncodeUnicode, while seniormember and
                    ' gguid go through SqlEncode.
                    strSQL = strSQL & ", headshiplevel=" & SqlEncodeUnicode(sHeadshiplevel)
                    strSQL = strSQL & ", teclevel=" & SqlEncodeUnicode(sTeclevel)
                    strSQL = strSQL & ", seniormember=" & SqlEncode(sSeniormember)
                    strSQL = strSQL & " where gguid=" & SqlEncode(sGguid)

                    Call ExecuteSQL("", strSQL)
                End If
                ' resetUserInfo is called for every row, including rows skipped by the numeric
                ' check.
                resetUserInfo(sGguid)
            Next
            ' Set once the loop ends, whether or not any row was skipped.
            sPerform = "SUCCESS"
        End If
    End Sub
End Class
