' Shows a filterable, paged list of the changes recorded for a project's tasks. Page_Load builds a
' three-control search form and combines its values with query-string parameters into a WHERE
' clause. It then counts the matching rows in prm_task_history, opens them ordered by mtime and
' binds them to the grid. While the grid renders, getTdFieldValue formats each tracked cell and
' compares the raw value with the same column of the previous row, using the page-level old*
' fields as shared state. Any value that differs from the row above is wrapped in red, so the
' result depends on row order.
Imports System.Web.UI.WebControls
Imports seldenix.common.utils
Imports seldenix.common.db
Public Class prm_task_history
    Inherits System.Web.UI.Page

    '变量定义区
    Public msPGuid, msUGuid As Object  '当前用户，当前任务基本信息的GUID
    Public sTiid As Object
    Public changetype As Object
    Public changesource As Object
    Public sUGuid As Object
    Public sFromDate, sToDate, sChecked As Object '开始、结束时间
    Public strSQL, strWhere, strOrderBy As Object '数据库操作变量
    Public mlngTotalRds As Object '表的总行数
    Public objRst As Object '数据集指针
    Public objList As New seldenix.common.GridPage
    Public objEdit As New seldenix.common.EditPage
    ''' <summary>
    ''' Raw value of each tracked column from the previously rendered row; the sentinel "old" means
    ''' no row has been rendered yet, so nothing in the first row is shown in red.
    ''' </summary>
    Public oldworkuguid, oldpduration, oldpstartdate, oldpfinishdate, oldpspandate, oldprogress, oldstate, oldworktime As Object

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '以下占位符声明是 Web 窗体设计器所必需的。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行代码。
        InitializeComponent()
    End Sub

#End Region

    '装载过程
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        seldenix.common.utils.WriteAspHeader()
        seldenix.common.utils.LoginCheck()
        '取得登录数据
        msUGuid = getLoginInfo("gguid")
        ' Appending an empty string turns a missing query parameter into an empty string, so the
        ' empty checks below work.
        msPGuid = Request.QueryString("pguid") & ""
        sTiid = Request.QueryString("tiid") & ""
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        ' Reset the comparison state for this request before any row is rendered; getTdFieldValue
        ' reads and updates these fields.
        oldworkuguid = "old"
        oldpduration = "old"
        oldpstartdate = "old"
        oldpfinishdate = "old"
        oldpspandate = "old"
        oldprogress = "old"
        oldstate = "old"
        oldworktime = "old"
        objEdit.WEInit(msPGuid, "frmSearch", "../", Me)
        ' Sized for the three controls added next.
        objEdit.WEResetControlsArray(3)
        objEdit.WEAddControlExt("changesource", "changesource", "SELECT", "INFO", "NVARCHAR", getRes("plan_res", "task_changesource"), "", False, "width:120px", "", True, True, "", "task_changesource", "", "", "")
        objEdit.WEAddControlExt("uguid", "uguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("plan_res", "task_changer"), "", False, "width:120px", "", True, True, msUGuid, "", "", "", "")
        objEdit.WEAddControlExt("mtime", "mtime", "UCONTROL", "TWODATE", "DATE", "&nbsp;&nbsp;" & getRes("plan_res", "task_changetime"), "", False, "", "", True, True, "", "", "", "", "")
        objEdit.WEParseData()

        objEdit.WEParseTwoDate()
        ' Indexes 16, 12 and 13 of the two-date control are read into sChecked, sFromDate and
        ' sToDate.
        sChecked = objEdit.WEGetControlValue("mtime", 16)

        sFromDate = objEdit.WEGetControlValue("mtime", 12)

        sToDate = objEdit.WEGetControlValue("mtime", 13)

        sUGuid = objEdit.WEGetControlValue("uguid", 12)
        changetype = Request.QueryString("changetype") & ""
        changesource = objEdit.WEGetControlValue("changesource", 12)
        objList.WGInit()
        objList.WGParamParse()
        ' Seven slots cover the most terms added below: pguid, tguid, two mtime bounds, uguid,
        ' changetype and changesource.
        objList.WGResetSearchArray(7)
        objList.WGAddSearch("pguid", "text", msPGuid, "")
        objList.WGAddSearch("tguid", "text", sTiid, "")
        ' The date bounds filter only when sChecked is "Y"; the upper bound is passed through
        ' GetMaxTime.
        If sChecked = "Y" Then
            objList.WGAddSearch("mtime", "mindate", sFromDate, "")
            objList.WGAddSearch("mtime", "maxdate", GetMaxTime(sToDate), "")
        End If
        objList.WGAddSearch("uguid", "text", sUGuid, "")
        ' The value "key" builds a raw condition for the WORKTIME, WORKUGUID and ADDTASK change
        ' types, which WGBuildSearchSQL receives as its starting clause; any other value,
        ' including empty, goes through the ordinary changetype search.
        If changetype = "key" Then
            strWhere = " (changetype=" & SqlEncodeUnicode("WORKTIME") & " or changetype=" & SqlEncodeUnicode("WORKUGUID") & " or changetype=" & SqlEncodeUnicode("ADDTASK") & ") "
        Else
            objList.WGAddSearch("changetype", "ntext", changetype, "")
        End If

        objList.WGAddSearch("changesource", "ntext", changesource, "")

        '创建条件语句
        strWhere = objList.WGBuildSearchSQL(strWhere)
        strOrderBy = objList.WGBuildOrderBySQL("mtime", "mtime")

        '获取总行数mlngTotalRds
        strSQL = "select count(gguid) from prm_task_history "
        ' The count uses the same WHERE clause as the data query, so the total passed to the grid
        ' matches the rows it pages through.
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = getSQLCount2("", strSQL)
        '设置查询语句
        strSQL = "SELECT gguid,tguid,pguid,changetype,changesource,workuguid,pduration,pstartdate,pfinishdate,pspandate,worktime,worktime2,progress,state,memo,uguid,mtime from prm_task_history "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A nonzero result means the recordset could not be opened; the error text is written and
        ' the request stops.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        objList.gsTRFieldName = "mtime"
        objList.gsTRString = getRes("plan_res", "task_changetime") & getRes("pub_res", "gsColonTip") & "%s"
        ' Twelve columns; each one marked callb has a matching case in getTdFieldValue, while memo
        ' has no callb marker.
        objList.WGResetColumnArray(12)
        objList.WGAddColumn("changetype", "info:task_changetype", "", getRes("plan_res", "task_changetype"), "1%", "left", "noWrap")
        objList.WGAddColumn("changesource", "info:task_changesource", "", getRes("plan_res", "task_changesource"), "1%", "left", "noWrap")
        objList.WGAddColumn("uguid", "callb", "", getRes("plan_res", "task_changer"), "1%", "center", "noWrap")
        objList.WGAddColumn("workuguid", "callb", "", getRes("plan_res", "ptTASK_WORK_MAN"), "1%", "center", "noWrap")
        objList.WGAddColumn("pduration", "callb", "", getRes("plan_res", "ptPlanDur"), "1%", "right", "noWrap")
        objList.WGAddColumn("worktime", "callb", "", getRes("pman_res", "msWork_WorkTime"), "1%", "right", "noWrap")
        objList.WGAddColumn("pstartdate", "callb", "", getRes("plan_res", "ptPlanStartDT"), "1%", "center", "noWrap")
        objList.WGAddColumn("pfinishdate", "callb", "", getRes("plan_res", "ptPlanEndDT"), "1%", "center", "noWrap")
        objList.WGAddColumn("pspandate", "callb", "", getRes("infolist_res", "DATESTYLE_DSNORMAL"), "1%", "right", "noWrap")
        objList.WGAddColumn("progress", "callb", "", getRes("plan_res", "ptActualProgrss"), "1%", "right", "noWrap")
        objList.WGAddColumn("state", "callb", "", getRes("plan_res", "ptTASK_STATE"), "1%", "left", "noWrap")
        objList.WGAddColumn("memo", "", "", getRes("plan_res", "task_changecause"), "100%", "left", "")
        objList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing
        ' When WGExport(False) returns True the response ends here, so nothing further is
        ' rendered.
        If objList.WGExport(False) Then
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Builds the HTML for one cell: aField(0) is the column name and the value comes from the
    ''' current row of goWGRecordSet; a column without a case gives an empty string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Dim sTmpValue, sTmp2, sFieldName, sTmp, sValue
        sFieldName = aField(0)
        sValue = objList.goWGRecordSet(sFieldName).Value.ToString()
        Select Case sFieldName
            Case "uguid"
                sTmp = getUserValue(sValue, "uname")
                If sTmp & "" <> "" Then
                    ' The changer's name gets a tooltip with the row's change time and weekday; if
                    ' no name is found the cell stays empty.
                    sTmp = "<label title=""" & getRes("plan_res", "task_changetime") & getRes("pub_res", "gsColonTip") & FmtTime100(objList.goWGRecordSet("mtime").Value.ToString()) & "(" & getNameOfWeekDay(objList.goWGRecordSet("mtime").Value.ToString(), "") & ")"">" & sTmp & "</label>"
                End If
            Case "workuguid"
                sTmp = getUserValue(sValue, "uname")
                ' With no user name found, the cell falls back to the all-project-members resource
                ' text.
                If sTmp & "" = "" Then
                    sTmp = getRes("mytask_res", "ptAllProjPerson")
                End If
                ' The check compares raw values, so for rows whose previous value was u1 and
                ' current value is u2 the cell turns red; storing sValue afterwards makes the next
                ' row compare against this one.
                If oldworkuguid & "" <> "old" And oldworkuguid & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldworkuguid = sValue
            Case "pduration"
                ' Converted with WorkTimeConvert(sValue, 1, 2) and rounded to two decimals when
                ' numeric, so 7.456 becomes 7.46, then followed by the hour unit text; the red
                ' check still uses the unconverted value.
                sTmp2 = WorkTimeConvert(sValue, 1, 2)
                If IsNumeric(sTmp2) Then
                    sTmp2 = Math.Round(sTmp2, 2)
                End If
                sTmp = SFormatNumber(sTmp2) & getRes("pdaily_res", "msHOUR")
                If oldpduration & "" <> "old" And oldpduration & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldpduration = sValue
            Case "worktime"
                ' Same conversion, rounding and unit suffix as pduration, tracked through
                ' oldworktime.
                sTmp2 = WorkTimeConvert(sValue, 1, 2)
                If IsNumeric(sTmp2) Then
                    sTmp2 = Math.Round(sTmp2, 2)
                End If
                sTmp = SFormatNumber(sTmp2) & getRes("pdaily_res", "msHOUR")
                If oldworktime & "" <> "old" And oldworktime & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldworktime = sValue
            Case "pstartdate"
                sTmp = FmtTime100(sValue)
                If oldpstartdate & "" <> "old" And oldpstartdate & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldpstartdate = sValue
            Case "pfinishdate"
                ' sTmp is still empty here, so this yields just the formatted date.
                sTmp = sTmp & FmtTime100(sValue)
                If oldpfinishdate & "" <> "old" And oldpfinishdate & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldpfinishdate = sValue
            Case "progress"
                sTmpValue = sValue
                If Trim(sTmpValue & "") <> "" Then
                    ' The stored progress is scaled down by 10000 before FmtPercent, so 7500
                    ' becomes 0.75; a blank value is shown as 0.
                    sTmpValue = sTmpValue / 10000
                Else
                    sTmpValue = 0
                End If
                sTmp = FmtPercent(sTmpValue)
                ' A blank raw value differs from "0", so a change between blank and 0 is still
                ' highlighted even though both display the same.
                If oldprogress & "" <> "old" And oldprogress & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldprogress = sValue
            Case "pspandate"
                ' The span value is shown as stored, followed by the unit text from infolist_res.
                sTmp = sValue & getRes("infolist_res", "WORKFMT_WORKFMT3")
                If oldpspandate & "" <> "old" And oldpspandate & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldpspandate = sValue
            Case "state"
                ' The state code is turned into display text through the pTASKSTATE collection.
                sTmp = getCollInfo("pTASKSTATE", sValue, "")
                If oldstate & "" <> "old" And oldstate & "" <> sValue Then
                    sTmp = "<font color=red>" & sTmp & "</font>"
                End If
                oldstate = sValue
            Case Else
                sTmp = ""
        End Select
        ' Returns the cell HTML, empty for any column without a case.
        getTdFieldValue = sTmp
    End Function

End Class
