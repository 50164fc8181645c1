' Lists the check records tied to one requirement, given by the rguid query value, in a paged,
' searchable grid. Page_Load checks login and project permission, reads filter values from the
' query string, builds a count query and a joined select over chkr with a per-row count of related
' bugr records, and hands the recordset to listlib. The grid's columns marked callb match the
' cases of getTdFieldValue, and the msguser column matches WGGetMessageContent. Each cell method
' returns plain text when listlib.gsWGShowType is set and HTML links otherwise.
Imports System
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.business
Imports seldenix.common.utils
Imports seldenix.common.db
Public Class reqr_link_chkr
   Inherits seldenix.business.CheckFormSetup


   Public sRguid
   Public msPGuid
   Public msUGuid
   Public msPName

   '- 查询参数 wg_param
   Public sKeyWord, sState, sVGuid, sMGuid, sUGuid
   ''' <summary>
   ''' strWhere is built once in Page_Load and shared by the count query and the main select, so the
   ''' total agrees with the listed rows.
   ''' </summary>
   Public strSQL, strWhere, strOrderBy
   Public mlngTotalRds, objRst
   ''' <summary>
   ''' Comma-separated gguids of the rows whose code cell was rendered as HTML, filled in
   ''' getTdFieldValue.
   ''' </summary>
   Public sGuidListString
   ''' <summary>
   ''' Grid helper holding search, column, paging and current-row state, read back by
   ''' getTdFieldValue and WGGetMessageContent.
   ''' </summary>
   Public listlib As New seldenix.common.GridPage

#Region " Web 窗体设计器生成的代码 "

   '该调用是 Web 窗体设计器所必需的。
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

   End Sub

   Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      '在此处放置用户代码以初始化页面
      InitializeComponent()
   End Sub

#End Region
   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      '在此处放置用户代码以初始化页面
      WriteAspHeader()
      LoginCheck()
      '----------------
      sRguid = Request.QueryString("rguid")
      ' Without a requirement guid there is nothing to filter on, so the response stops here.
      If sRguid = "" Then Response.End()
      msUGuid = getLoginInfo("gguid")
      msPGuid = Request.QueryString("pguid") & ""
      ' The project guid is taken from pguid, else getLastPCd, else the trimmed curpguid; the
      ' value found is the one both permission checks below use.
      If msPGuid = "" Then msPGuid = getLastPCd()
      If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
      Call NoPermEnd(msPGuid, "chkr_cbrow")
      msPName = getProjValue(msPGuid, "pname")

      '----------------
      sKeyWord = Request.QueryString("kwd") & ""
      sState = Request.QueryString("sstate") & ""
      sVGuid = Request.QueryString("vguid") & ""
      sMGuid = Request.QueryString("mguid") & ""
      sUGuid = Request.QueryString("uguid") & ""

      '- ADDED ON 20010302 FOR LIST UTILS
      listlib.WGInit()
      listlib.WGParamParse()
      ' Five search slots, one for each WGAddSearch call below; the keyword entry searches both
      ' chkrcd and chkroutline.
      listlib.WGResetSearchArray(5)

      '- 增加每个查询控件的信息
      listlib.WGAddSearch("chkrcd,chkroutline", "nkeyword", (sKeyWord), "")
      listlib.WGAddSearch("state", "text", (sState), "")
      listlib.WGAddSearch("vguid", "text", (sVGuid), "")
      listlib.WGAddSearch("mguid", "text", (sMGuid), "")
      listlib.WGAddSearch("uguid", "text", (sUGuid), "")
      ' Single quotes in rguid are doubled so the value stays inside its SQL literal; rows with an
      ' empty state are left out.
      strWhere = "reqrguid='" & Replace(sRguid & "", "'", "''") & "' and state <>''"
      ' Users without chkr_callbrow on this project see only the check records whose uguid is
      ' their own login guid.
      If NOT getPerm(msPGuid, "chkr_callbrow") Then
         strWhere = strWhere & " and uguid = '" & msUGuid & "'"
      End If
      strWhere = listlib.WGBuildSearchSQL(strWhere)
      ' chkr.btime desc is the fallback ordering, newest first.
      strOrderBy = listlib.WGBuildOrderBySQL("chkr.btime desc", "")
      strSQL = "select count(gguid) from chkr "
      If strWhere <> "" Then
         strSQL = strSQL & " where " & strWhere
      End If
      ' This total is passed to WGBindRecordSet as the row count for paging.
      mlngTotalRds = getSQLCount2("", strSQL)


      strSQL = "SELECT chkr.gguid,chkr.chkrcd,chkr.chkroutline,chkr.state,chkr.btime,chkr.attachfiles0,"
      strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
      strSQL = strSQL & " chkr.lockuguid, chkr.locktime, chkr.pausestate, chkr.pauseuguid, chkr.pausetime, chkr.priority, chkr.severity,"
      strSQL = strSQL & " chkr.testtp,sys_user.uname,sys_user.gguid as uguid "
      ' Correlated subquery counting the bugr rows whose chkrguid is this row's gguid; it feeds
      ' the bugrcount column.
      strSQL = strSQL & " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"

      strSQL = strSQL & " FROM (((( chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid) "
      strSQL = strSQL & " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)"
      strSQL = strSQL & " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)"
      strSQL = strSQL & " LEFT JOIN sys_user ON chkr.uguid = sys_user.gguid)"
      If strWhere <> "" Then
         strSQL = strSQL & " where " & strWhere
      End If
      If strOrderBy <> "" Then
         strSQL = strSQL & " order by " & strOrderBy
      End If

      ' A nonzero result from OpenDbRst is treated as failure: an error message is written and the
      ' request ends before logging or grid output.
      If OpenDbRst("", strSQL, objRst, False) <> 0 Then
         Response.Write(getRes("pub_res", "gsDataBaseError"))
         Response.End()
      End If

      WriteLog2("CHKR", ptLOG_CA, 1, "")

      ' Ten slots, one for each WGAddColumn call below.
      listlib.WGResetColumnArray(10)

      listlib.WGAddColumn("state", "callb", "chkr.state", ptCHKR_CURSTATE, "5%", "center", "noWrap")
         
      listlib.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", ptCHKR_CODE, "10%", "center", "noWrap")
      listlib.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", ptCHKR_FUN_DESC, "30%", "left", "")
      listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
      listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME, "10%", "center", "noWrap")
      listlib.WGAddColumn("priority", "info:PRIORITY", "chkr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
      listlib.WGAddColumn("severity", "info:SEVERITY", "chkr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
      listlib.WGAddColumn("bugrcount", "callb", "bugrcount", getRes("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")
      listlib.WGAddColumn("uname", "msguser", "sys_user.uname", ptCHKR_ADD_MAN, "5%", "center", "noWrap")
      listlib.WGAddColumn("btime", "callb", "chkr.btime", ptCHKR_ADDDATE, "10%", "center", "noWrap")
      ' Me is passed along with the recordset, giving the grid this page's getTdFieldValue and
      ' WGGetMessageContent for the callb and msguser columns.
      listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
      objRst = Nothing
      ' When WGExport(FALSE) returns True the response is ended at once, so nothing else is
      ' written after the export.
      If listlib.WGExport(FALSE) Then
         Response.End()
      End If
      '- END OF SECTION
   End Sub

   ''' <summary>
   ''' aField(0) is the column key; the value comes from the current row of goWGRecordSet, as plain
   ''' text when gsWGShowType is nonempty and as HTML otherwise.
   ''' </summary>
   Function getTdFieldValue(ByVal aField) As [Object]
      Dim lngCol As [Object]
      Dim field As [Object]

      lngCol = aField(0)
      Select Case lngCol
         Case "btime"
            If listlib.gsWGShowType <> "" Then
               ' getTdFieldValue is still empty at this point, so the result is just the formatted
               ' time: FmtTime100 for plain text, FmtTime2 for HTML.
               getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString())
            Else
               getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
            End If
         Case "state"
            If listlib.gsWGShowType <> "" Then
               '- for clipboard data ...
               getTdFieldValue = getCollInfo("PCHKRSTATE", listlib.goWGRecordSet(lngCol).Value.ToString, "")
            Else
               '- get html text ...
               getTdFieldValue = getStateImgHtml("PCHKRSTATE", listlib.goWGRecordSet(lngCol).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("pausetime").Value.ToString)

            End If

         Case "chkrcd"
            If listlib.gsWGShowType <> "" Then
               getTdFieldValue = listlib.goWGRecordSet(lngCol).Value.ToString
            Else
               ' The row counter giWGTRCount and the row gguid are the arguments of the
               ' showdetailchkr script call behind the code link.
               field = "<a href=""javascript:showdetailchkr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & ptMsgViewDetail & ">"
               getTdFieldValue = field & HtmlEncode(listlib.goWGRecordSet(lngCol).Value.ToString & "") & "</a>"
               ' A positive attachfiles0 adds a clip icon after the link.
               If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                  getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
               End If
               ' Each HTML code cell appends its gguid with a comma separator: rows g1 then g2
               ' leave "g1,g2".
               If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
               sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString & ""
            End If
         Case "chkroutline"
            If listlib.gsWGShowType <> "" Then
               getTdFieldValue = listlib.goWGRecordSet(lngCol).Value.ToString
            Else
               ' The full encoded outline goes in the title attribute, while the cell shows
               ' GetBrief of it with 50 as the limit.
               getTdFieldValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(lngCol).Value.ToString()) & """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(lngCol).Value.ToString() & ""), 50) & "</font>"
            End If

         Case "bugrcount"
            Dim sField
            ' Same row counter and gguid pattern as the code link, but calling showdetailchkr2,
            ' with the link text being the bugr count.
            sField = "<a href=""javascript:showdetailchkr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" title=""" & getRes("chkr_res", "RELATEBUGR_tips") & """"
            getTdFieldValue = sField & ">" & listlib.goWGRecordSet(lngCol).Value.ToString() & "</a>"
         ' Columns with no case here render as an empty cell.
         Case Else
            getTdFieldValue = ""
      End Select
   End Function

   ''' <summary>
   ''' Only the uname column sets the ByRef outputs: recipient is the row's uguid, title is the
   ''' MSGCHK resource followed by chkrcd, and the URL points at the detail frame with the row gguid
   ''' and the URL-encoded project guid; for any other column the arguments are left unchanged.
   ''' </summary>
   Function WGGetMessageContent(ByVal aField, ByRef sToUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
      Dim lngCol

      lngCol = aField(0)
      Select Case lngCol
         Case "uname"
            sToUguid = listlib.goWGRecordSet("uguid").value.ToString()
            sTitle = getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").value.ToString()
            sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").value & "&lastpcd=" & SUrlEnc(msPGuid)

      End Select
   End Function
End Class
