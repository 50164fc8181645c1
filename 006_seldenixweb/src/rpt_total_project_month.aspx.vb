' Produces a per-project work-time report for a date range. Page_Load checks the login and reads
' txtdate1 and txtdate2 from the query string, using the current month when either is blank.
' getProjWorkTimeList then loads the projects the user may see and builds one 17-slot value array
' per project. getHtmlList turns that list into table rows and writes them straight to the
' response. The show query value switches between a pass with a loading placeholder row and a data
' pass.
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common.utils
Imports seldenix.common.db
Public Class rpt_total_project_month
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Untyped page fields. aProjWorkTimeList holds the list of per-project arrays, and
    ''' msshowpreview with strPreview carry the placeholder state.
    ''' </summary>
    Protected sDate1, sDate2, nowDate, uguid, ucode, uname, aProjWorkTimeList, msshowpreview, strPreview
    ''' <summary>
    ''' Set to False only when the query finds no rows and no valid project exists at all.
    ''' </summary>
    Protected bHasValidProject As Boolean = True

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
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The header and login check run before getLoginInfo is read below.
        WriteAspHeader()
        LoginCheck()

        sDate1 = Request.QueryString("txtdate1")
        sDate2 = Request.QueryString("txtdate2") 'yyyy-mm-dd

        nowDate = Date.Now().Date 'yyyy-mm-dd
        ' If either date is missing, getReportDuration gets today's date and both date variables,
        ' so both bounds are replaced together.
        If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then 'if no date is give, we set dates to the current month's start date and end date
            getReportDuration(nowDate, sDate1, sDate2)
        End If

        uguid = getLoginInfo("gguid")

        ' The list is built on every request, including the placeholder pass.
        aProjWorkTimeList = getProjWorkTimeList(sDate1, sDate2)

        msshowpreview = Request.QueryString("show") & ""
        ' With no show=data, the page marks the next pass as "data" and prepares a Loading row.
        ' With show=data, msshowpreview is cleared and no placeholder is set.
        If msshowpreview <> "data" Then
            msshowpreview = "data"
            strPreview = "<tr align=center><td height=100 colSpan = 10 ><font color=blue size=+2><b>Loading...</b></font></td></tr>"
        Else
            msshowpreview = ""
        End If

    End Sub

    Function getProjWorkTimeList(strDate1, strDate2)
        Dim aValueTemp(16), aValueList()
        Dim i
        Dim rs, recordCount
        Dim nWorkTime1, nActTime1, nWorkTime2, nActTime2, nWorkTime3, nActTime3, nWorkTime4, nActTime4, nSumActTime, nWorkTime5, nWorkTime6
        Dim strSql

        ' Admins, project checkers and project creators (when sys_viewotherproject is "Y") see
        ' every valid project. Everyone else sees only projects whose padmin is their own guid,
        ' with single quotes doubled to escape them.
        If getPerm("", "g_admin") Or getPerm("", "g_pcheck") Or (getPerm("", "sys_paddnew") And getConfigInfo("sys_viewotherproject") = "Y") Then
            strSql = "select gguid, pcd, pname, padmin from sys_project where isvalid='Y' order by pcd"
        Else
            strSql = "select gguid, pcd, pname, padmin from sys_project where isvalid='Y' and padmin='" & Replace(getLoginInfo("gguid") & "", "'", "''") & "' order by pcd"
        End If

        ' A nonzero return from OpenDbRst is treated as failure and ends the response.
        If OpenDbRst("", strSql, rs, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        recordCount = rs.RecordCount
        ' An empty result while valid projects exist means the user lacks permission, so the
        ' request ends. If there are no valid projects at all, the report is simply empty.
        If recordCount <= 0 Then
            If getSQLCount2("", "select count(*) from sys_project where isvalid='Y'") > 0 Then
                NoPermEnd("", "g_pcheck")
                Response.End()
            Else
                bHasValidProject = False
            End If
        End If

        ' With recordCount 0 this makes an empty array, so UBound is -1 and the loop is skipped.
        ReDim aValueList(recordCount - 1)
        For i = 0 To UBound(aValueList)
            aValueTemp(0) = rs("gguid").value.ToString
            aValueTemp(1) = rs("pcd").value.ToString
            aValueTemp(2) = rs("pname").value.ToString
            aValueTemp(3) = rs("padmin").value.ToString
            ' Takes the project guid and date range. The time variables it sets fill slots 4 to
            ' 16, with planned times in even slots and actual times in the odd slot after each.
            getUserProjDailyWorkTime("", aValueTemp(0), strDate1, strDate2, _
                      nWorkTime1, nActTime1, nWorkTime2, nActTime2, _
                      nWorkTime3, nActTime3, nWorkTime4, nActTime4, _
                      nSumActTime, nWorkTime5, nWorkTime6)

            aValueTemp(4) = nWorkTime1
            aValueTemp(5) = nActTime1
            aValueTemp(6) = nWorkTime2
            aValueTemp(7) = nActTime2
            aValueTemp(8) = nWorkTime3
            aValueTemp(9) = nActTime3
            aValueTemp(10) = nWorkTime4
            aValueTemp(11) = nActTime4
            aValueTemp(12) = nWorkTime5
            ' Slots 13 and 15 are always 0. getHtmlList passes 0 for those tooltips as well.
            aValueTemp(13) = 0
            aValueTemp(14) = nWorkTime6
            aValueTemp(15) = 0
            aValueTemp(16) = nSumActTime

            ' aValueTemp is reused for every row, so it must be cloned. Without the clone, every
            ' entry would point to one array holding the last project's values.
            aValueList(i) = aValueTemp.Clone
            rs.MoveNext()
        Next
        rs.Close()
        rs = Nothing
        getProjWorkTimeList = aValueList
    End Function


    Function getHtmlList(aValueList)
        Dim strHtml
        Dim i, nClass, sumWorkTime2, sumWorkTime1
        For i = 0 To UBound(aValueList)
            ' Rows with i = 1, 3, 5 get class td1 and even rows get none. This gives alternating
            ' stripes that Restore_bg puts back after a highlight.
            If (i + 1) Mod 2 = 0 Then
                nClass = "td1"
            Else
                nClass = ""
            End If
            sumWorkTime2 = aValueList(i)(16)

            strHtml = strHtml & "<tr class='" & nClass & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & nClass & "')"">" & vbNewLine
            ' The project name (slot 2) and the admin's uname, looked up from the guid in slot 3,
            ' are HTML-encoded.
            strHtml = strHtml & vbTab & "<td  align=left>" & Server.HtmlEncode(aValueList(i)(2) & "") & "</td>" & vbNewLine
            strHtml = strHtml & vbTab & "<td  align=middle>" & Server.HtmlEncode(getUserValue(aValueList(i)(3), "uname") & "") & "</td>" & vbNewLine
            ' Each cell shows the planned time, with the matching actual time in its tooltip.
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(aValueList(i)(5), 1, 2) & """>" & WorkTimeConvert(aValueList(i)(4), 1, 2) & "</td>" & vbNewLine
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(aValueList(i)(7), 1, 2) & """>" & WorkTimeConvert(aValueList(i)(6), 1, 2) & "</td>" & vbNewLine
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(aValueList(i)(9), 1, 2) & """>" & WorkTimeConvert(aValueList(i)(8), 1, 2) & "</td>" & vbNewLine
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(aValueList(i)(11), 1, 2) & """>" & WorkTimeConvert(aValueList(i)(10), 1, 2) & "</td>" & vbNewLine
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(0, 1, 2) & """>" & WorkTimeConvert(aValueList(i)(12), 1, 2) & "</td>" & vbNewLine
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(0, 1, 2) & """>" & WorkTimeConvert(aValueList(i)(14), 1, 2) & "</td>" & vbNewLine

            ' Adds the six planned slots. For example, 2+3+0+1+0+0 gives 6, shown with the slot 16
            ' actual total as its tooltip.
            sumWorkTime1 = aValueList(i)(4) + aValueList(i)(6) + aValueList(i)(8) + aValueList(i)(10) + aValueList(i)(12) + aValueList(i)(14)

            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(sumWorkTime2, 1, 2) & """>" & WorkTimeConvert(sumWorkTime1, 1, 2) & "</td>" & vbNewLine

            ' The last column shows the slot 16 actual total as both its value and its tooltip.
            strHtml = strHtml & vbTab & "<td  align=middle title=""" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(sumWorkTime2, 1, 2) & """>" & WorkTimeConvert(sumWorkTime2, 1, 2) & "</td>" & vbNewLine

            strHtml = strHtml & "</tr>" & vbNewLine
        Next
        ' The HTML is written to the response directly. The function returns an empty string, so
        ' inserting its result adds nothing more.
        Response.Write(strHtml)

        strHtml = ""
        getHtmlList = strHtml
    End Function
End Class
