Imports System.Data.SqlClient
Imports seldenix.common.db
Imports seldenix.common.utils
''' <summary>
''' Rebuilds the DEFAULT progress and cost report for one project, then sends the browser to the
''' report page. Page_Load resolves the project id. CalcProjData deletes the previous DEFAULT rows
''' through UpdateOldRptCD, recomputes each task's actual duration from the logged daily work, and
''' writes one proj_report_data row for each project, version, member or task under a fresh report
''' id. It then writes the proj_report header and calls SubTotalTask, which rolls task figures up
''' into parent summary tasks level by level. The new report id comes back through the ByRef sRGuid
''' argument and goes into the redirect.
''' </summary>
Public Class proj_report_back
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page-level state set in Page_Load. UpdateOldRptCD reads sPGuid from here rather than from a
    ''' parameter, so Page_Load must assign it before CalcProjData runs.
    ''' </summary>
    Protected sPGuid, sRGuid, sRType, gUguid, objConn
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
        ' The header and login check run before any query string is read or the database is
        ' touched.
        Call WriteAspHeader()
        Call LoginCheck()
        gUguid = getLoginInfo("gguid")
        ' Doubling single quotes keeps the id usable inside the quoted SQL literals that every
        ' query below builds by concatenation.
        sPGuid = (Request.QueryString("pguid") & "").Replace("'", "''")
        If sPGuid = "" Then
            ' With no pguid in the URL, the id returned by getLastPCd is used instead.
            sPGuid = getLastPCd()
        End If
        sRType = Request.QueryString("rpttp")

        objConn = ConnectDb("")
        ' sRGuid is passed ByRef and comes back holding the id of the report created here.
        Call CalcProjData(objConn, sPGuid, gUguid, sRType, sRGuid)
        objConn = Nothing
        ' The new report id and the project id are passed on, so the report page can load exactly
        ' the rows written above.
        Response.Redirect("proj_report.aspx?rguid=" & sRGuid & "&pguid=" & sPGuid)

    End Sub
    ''' <summary>
    ''' Removes the report header and data rows tagged DEFAULT for the page's project. Because
    ''' CalcProjData always writes with that tag, each run replaces the previous report instead of
    ''' adding to it.
    ''' </summary>
    Function UpdateOldRptCD(ByVal conn)
        Dim strSQL, rstR, rstD
        strSQL = "delete proj_report where prptcd='DEFAULT' and pguid='" & sPGuid & "'"
        Call ExecuteSQL("", strSQL)
        strSQL = "delete proj_report_data  where prptcd='DEFAULT' and pguid='" & sPGuid & "'"
        Call ExecuteSQL("", strSQL)
    End Function
    ''' <summary>
    ''' The sPGuid parameter hides the page field of the same name, so changes made here do not
    ''' affect the field. The report id is returned through sRGuid.
    ''' </summary>
    Function CalcProjData(ByVal conn, ByVal sPGuid, ByVal sPUGuid, ByVal sRType, ByRef sRGuid)
        Dim strSQL, rstP, rstV, rst, rstDtl, rstUsr, rstT
        Dim sContractP, sWorkTimeP
        Dim sPContractFee, sPWorkTimeFee, sPEventFee, sRealWorkTime2, sRptDesc
        Dim hshUser As Hashtable
        Dim sEventFee, i, j, lngWT, dBDate, dEDate, sTemp, sVer, sTaskcd, sPVerCd, sTLvl, sPWorkTime, sGGuidP
        Dim sEventGGuid, sPWorkTime1, sPWorkTime2, sWorkTimeFee, sContractFee, sWorkTime, sWorkTime2, sPType, sPMguid
        Dim sPDuration, sFScale, sTProgress, sTLevel, sRealDailyDate, sProgress
        Dim aryPRptType(), sPVGuid, sPGGuid, sTcd
        Dim sTGGuid, sPEvnetGGuid, sRptUguid
        Dim lngDtl As Integer
        Dim lngTask
        Dim sTCt, sTCt2
        hshUser = New Hashtable
        ' An empty configured price becomes "0", because the value is pasted straight into the fee
        ' SQL as a number.
        sContractP = getConfigInfo("SYS_CONTRACTPRICE") & ""
        If sContractP = "" Then sContractP = "0"
        sWorkTimeP = getConfigInfo("SYS_WORKTIMEPRICE") & ""
        If sWorkTimeP = "" Then sWorkTimeP = "0"

        sVer = ""
        sPEvnetGGuid = ""
        ' The caller's user id is kept for the report header, since sPUguid is reused below as a
        ' loop variable.
        sRptUguid = sPUguid
        sPUguid = ""
        sPVerCd = "DEFAULT"
        sRptDesc = ""
        ' An empty report type means all four standard types. Otherwise only the requested type is
        ' built, which is the only way PVMEM rows get produced.
        If sRType = "" Then
            ReDim Preserve aryPRptType(3)
            aryPRptType(0) = "PROJ"
            aryPRptType(1) = "PVER"
            aryPRptType(2) = "PMEM"
            aryPRptType(3) = "PTASK"
        Else
            ReDim aryPRptType(0)
            aryPRptType(0) = sRType
        End If
        ' Old DEFAULT rows are deleted before the new id is created, so the project never holds
        ' two DEFAULT reports.
        Call UpdateOldRptCD(conn)
        sRGuid = GetGGUID()
        strSQL = "select gguid,starttime,endtime,plancontractfee,planworktimefee,planprojworktime,planeventfee "
        strSQL = strSQL & " from sys_project where gguid='" & sPGuid & "'"
        If OpenDbRst("", strSQL, rstP, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not rstP.eof Then
            ' A missing start or end date falls back to the current time, so the working-day count
            ' and the date columns always have a value.
            If rstP("starttime").value.ToString() & "" = "" Then
                dBDate = Now
            Else
                dBDate = rstP("starttime").value.ToString() & ""
            End If
            If rstP("endtime").value.ToString() & "" = "" Then
                dEDate = Now
            Else
                dEDate = rstP("endtime").value.ToString() & ""
            End If
            ' i has not been assigned yet, so it reads as 0 and the first entry of the type list
            ' decides this. With the default list that entry is PROJ, and the planned duration
            ' becomes the working days between the two dates.
            If aryPRptType(i) = "PROJ" Then
                sPWorkTime1 = CStr(WorkTimeConvert(getWorkDaysBetweenDate("", dBDate, dEDate), 3, 1))
            Else
                sPWorkTime1 = "0"
            End If
            sPContractFee = rstP("plancontractfee").value.ToString() & ""
            sPWorkTimeFee = rstP("planworktimefee").value.ToString() & ""
            sPWorkTime2 = rstP("planprojworktime").value.ToString() & ""
            sPEventFee = rstP("planeventfee").value.ToString() & ""
        End If
        ' Total event fee for the project. If no events exist, the value stays empty and is set to
        ' "0" before the insert.
        strSQL = "select sum(eventfee) eventfee from cust_event where pguid='" & sPGuid & "' group by pguid"
        If OpenDbRst("", strSQL, rstP, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not rstP.eof Then
            sEventFee = rstP("eventfee").value.ToString()
        End If


        ' Logged work is summed per task and user. Each row drives one update of a task's duration
        ' below.
        strSQL = "select tguid,uguid,sum(worktime) worktime from daily_taskcontent where pguid ='" & sPGuid
        strSQL = strSQL & "' group  by tguid,uguid"
        If OpenDbRst("", strSQL, rst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        ' Durations of tasks without a tester are zeroed first, because the loop adds to them.
        ' Without this reset, each run would pile onto the previous total.
        strSQL = "update prm_task set duration=0 where pguid='" & sPGuid & "' and  isnull(testuguid,'')=''"
        Call ExecuteSql("", strSQL)
        Do While Not rst.eof
            sPUguid = rst("uguid").value
            sTGguid = rst("tguid").value
            ' The "0" prefix lets an empty value parse as zero.
            lngWT = Integer.Parse("0" + rst("worktime").value)

            '更新任务实际工时
            If getProjTaskValue(sPGuid, rst("tguid").value & "", "testuguid") = "" Then
                ' Time that users log on tasks with no tester is tallied per user. The PMEM detail
                ' query only sees tasks where the member is tester, so this tally is added back to
                ' that member's total later.
                If hshUser.Contains(sPUguid) Then
                    hshUser(sPUguid) = Integer.Parse(hshUser(sPUguid)) + lngWT
                Else
                    Call hshUser.Add(sPUguid, lngWT)
                End If
                ' A task with no tester accumulates every user's logged time.
                strSQL = "update prm_task set duration=isnull(duration,0)+" & lngWT & " where pguid='" & sPGuid & "' and gguid='"
                strSQL = strSQL & rst("tguid").value.ToString() & "' and isnull(testuguid,'')=''"
                Call ExecuteSql("", strSQL)
            End If
            ' A task that has a tester takes its duration only from its tester's own logged time.
            ' Rows from other users match no task here.
            strSQL = "update prm_task set duration=" & lngWT & " where pguid='" & sPGuid & "' and gguid='"
            strSQL = strSQL & rst("tguid").value.ToString() & "' and testuguid='" & rst("uguid").value.ToString() & "'"
            Call ExecuteSql("", strSQL)
            rst.MoveNext()
        Loop

        ' Each report type selects the entities it reports on, and one data row is written per
        ' entity.
        For i = 0 To UBound(aryPRptType)
            sPType = aryPRptType(i)
            If sPType = "PROJ" Then
                strSQL = "select gguid from sys_project where gguid='" & sPGuid & "'"
            ElseIf sPType = "PVER" Then
                strSQL = "select gguid from sys_pver where pguid='" & sPGuid & "'"
            ElseIf sPType = "PMEM" Then
                strSQL = "select uguid from sys_pmember where pguid='" & sPGuid & "'"
                ' The union adds the project admin to the member list and removes duplicates if
                ' the admin is also a member.
                strSQL = strSQL + " union select padmin from sys_project where gguid='" & sPGuid & "'"
            ElseIf sPType = "PTASK" Then
                strSQL = "select gguid,gguidp from prm_task where pguid='" & sPGuid & "'"
            ElseIf sPType = "PVMEM" Then
                ' PVMEM pairs every version with every member and with the admin.
                strSQL = "select v.gguid,m.uguid from sys_pver v,sys_pmember m where v.pguid=m.pguid and m.pguid='" & sPGuid & "'"
                strSQL = strSQL + " union select v.gguid,p.padmin from sys_pver v,sys_project p where v.pguid=p.gguid and p.gguid='" & sPGuid & "'"
            Else
                strSQL = "select gguid from sys_project where gguid='" & sPGuid & "'"
            End If
            If OpenDbRst("", strSQL, rstV, False) <> 0 Then
                Response.Write("DataBase Error!")
                Response.End()
            End If

            ' For each entity, sTCt, sTcd and sTCt2 set the select list, the grouping and the
            ' filter of one shared aggregate query. The unused id columns are cleared so that each
            ' row carries only its own key.
            Do While Not rstV.eof
                If aryPRptType(i) = "PROJ" Then
                    sPGuid = rstV("gguid").value.ToString()
                    sPUguid = ""
                    sPGGuid = ""
                    sTCt = " t.pguid,sum( t.pduration) planworktime "
                    sTcd = " t.pguid "
                    sTCt2 = " t.tasktp<>'' and t.pguid ='" & sPGuid & "' "
                ElseIf aryPRptType(i) = "PVER" Then
                    sVer = rstV("gguid").value.ToString()
                    sPUguid = ""
                    sPGGuid = ""
                    sTCt = " t.vguid,sum( t.pduration) planworktime "
                    sTcd = " t.vguid "
                    sTCt2 = " t.tasktp<>'' and t.vguid ='" & sVer & "' "
                ElseIf aryPRptType(i) = "PMEM" Then
                    sPUguid = rstV("uguid").value.ToString()
                    sVer = ""
                    sPGGuid = ""
                    sTCt = " t.testuguid,sum( t.pduration) planworktime "
                    sTcd = " t.testuguid "
                    sTCt2 = " t.tasktp<>'' and t.testuguid ='" & sPUguid & "' "
                ElseIf aryPRptType(i) = "PTASK" Then
                    sPGGuid = rstV("gguid").value.ToString()
                    sPUguid = ""
                    sVer = ""
                    ' PTASK groups by task id and its planned duration, so each task gets its own
                    ' figures without summing.
                    sTCt = " t.gguid,t.pduration planworktime "
                    sTcd = " t.gguid,t.pduration "
                    sTCt2 = " t.tasktp<>'' and t.gguid ='" & sPGGuid & "' "
                ElseIf aryPRptType(i) = "PVMEM" Then
                    sVer = rstV("gguid").value.ToString()
                    sPUguid = rstV("uguid").value.ToString()
                    sPGGuid = ""
                    sTCt = " t.vguid,t.testuguid,sum(t.pduration) planworktime "
                    sTcd = " t.vguid,t.testuguid "
                    sTCt2 = " t.tasktp<>'' and t.testuguid ='" & sPUguid & "' and t.vguid='" & sVer & "' "
                Else
                    sPGuid = rstV("gguid").value.ToString()
                    sPUguid = ""
                    sPGGuid = ""
                    sTCt = " t.pguid,sum(t.pduration) planworktime "
                    sTcd = " t.pguid"
                    sTCt2 = " t.tasktp<>'' and t.pguid ='" & sPGuid & "' "
                End If
                ' Progress is the average weighted by planned duration; the /600 factors cancel
                ' out. For example, tasks of 600 at 50% and 1200 at 80% give (50+160)/(1+2) = 70.
                ' A zero total is replaced by a non-zero divisor, so there is no division by zero.
                strSQL = "select " & sTCt & ",sum(cast(t.pduration*t.progress as float)/600)/(case sum(cast(t.pduration as float)/600) when 0 then 1.0/600 else sum(cast(t.pduration as float)/600) end) progress,sum(t.duration) worktime,"
                ' Tasks without a tester are priced at the system rate. Tasks with a tester use
                ' that user's own rate, taken from the left join. The result is divided by 60.
                strSQL = strSQL & "sum(t.duration*(case when t.testuguid='' or t.testuguid is NULL then " & sWorkTimeP & " else u.worktimeprice end))/60 worktimefee,"
                strSQL = strSQL & "sum(t.duration*(case when t.testuguid='' or t.testuguid is NULL then " & sContractP & " else u.contractprice end))/60 contractfee"
                strSQL = strSQL & " from prm_task t left join sys_user u  on u.gguid=t.testuguid where t.pguid='" & sPGuid & "' and " & sTCt2 & " group by " & sTcd

                If OpenDbRst("", strSQL, rstDtl, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If
                lngDtl = 0
                If Not rstDtl.eof Then
                    ' lngDtl keeps the queried work time, so the fees can be rescaled when
                    ' sWorkTime is changed for members.
                    sWorkTime = Integer.Parse("0" + rstDtl("worktime").value)
                    lngDtl = sWorkTime
                    If aryPRptType(i) = "PMEM" Then
                        sWorkTime = sWorkTime + IIF(hshUser.Contains(sPUguid), hshUser(sPUguid), 0)
                    End If
                    sProgress = Double.Parse("0" + rstDtl("progress").value)
                    sWorkTime2 = sWorkTime
                    sPWorkTime = Double.Parse("0" + rstDtl("planworktime").value)
                    ' Each fee is scaled by sWorkTime/lngDtl. For a member with 120 queried, a fee
                    ' of 300 and 60 extra from the tally, sWorkTime is 180 and the fee becomes
                    ' 300/120*180 = 450. For the other types the ratio is 1.
                    sWorkTimeFee = Double.Parse("0" + rstDtl("worktimefee").value) / IIF(lngDtl = 0, 1, lngDtl) * sWorkTime
                    sContractFee = Double.Parse("0" + rstDtl("contractfee").value) / IIF(lngDtl = 0, 1, lngDtl) * sWorkTime
                Else
                    sWorkTime = 0
                    sWorkTime2 = 0
                    sPWorkTime = 0
                    sWorkTimeFee = 0
                    sContractFee = 0
                    sProgress = 0
                End If
                rstDtl = Nothing
                ' Empty values become "0" so that the numeric literals in the INSERT stay valid
                ' SQL.
                If sEventFee = "" Then sEventFee = "0"
                If sPWorkTime1 = "" Then sPWorkTime1 = "0"
                If sRealWorkTime2 = "" Then sRealWorkTime2 = "0"
                If sPContractFee = "" Then sPContractFee = "0"
                If sPWorkTimeFee = "" Then sPWorkTimeFee = "0"
                If sPWorkTime2 = "" Then sPWorkTime2 = "0"
                If sPEventFee = "" Then sPEventFee = "0"
                ' Column mapping: realduration gets sWorkTime2, finishschedule gets sProgress,
                ' planworktime gets sPWorkTime, realworktime gets sWorkTime, and planduration gets
                ' the working-day span.
                strSQL = "insert proj_report_data(prptgguid,pguid,pvguid,puguid,ptguid,prptcd,prpttp,"
                strSQL = strSQL & "plancontractfee,planworktimefee,planprojworktime,planeventfee,"
                strSQL = strSQL & "realcontractfee,realworktimefee,realeventfee,planbegindate,planfinishdate,"
                strSQL = strSQL & "planduration,curdate,realduration,finishschedule,planworktime,realworktime,realworktime2) "
                strSQL = strSQL & " values(" & SqlEncode(sRGuid) & "," & SqlEncode(sPGuid) & "," & SqlEncode(sVer) & "," & SqlEncode(sPUguid)
                strSQL = strSQL & "," & SqlEncode(sPGGuid) & "," & SqlEncodeUnicode(sPVerCd) & "," & SqlEncodeUnicode(aryPRptType(i) & "")
                strSQL = strSQL & "," & sPContractFee & "," & sPWorkTimeFee & "," & sPWorkTime2 & "," & sPEventFee
                strSQL = strSQL & "," & sContractFee & "," & sWorkTimeFee & "," & sEventFee & "," & SDateTimeEnc(dBDate)
                strSQL = strSQL & "," & SDateTimeEnc(dEDate) & "," & sPWorkTime1 & "," & SDateTimeEnc(DateTime.Now)
                strSQL = strSQL & "," & sWorkTime2 & "," & sProgress & "," & sPWorkTime & "," & sWorkTime & "," & sRealWorkTime2 & ")"
                Call ExecuteSQL("", strSQL)
                rstV.MoveNext()
            Loop
        Next
        ' The header row is written after all data rows, tagged DEFAULT, and owned by the user who
        ' requested the report.
        strSQL = "insert proj_report(gguid,pguid,prptcd,prptdesc,uguid,btime) " & _
            " values(" & SqlEncode(sRGuid) & "," & SqlEncode(sPGuid) & "," & SqlEncodeUnicode(sPVerCd) & "," & SqlEncodeUnicode(sRptDesc) & "," & SqlEncode(sRptUguid) & "," & SDateTimeEnc(DateTime.Now) & ")"
        Call ExecuteSQL("", strSQL)
        rstV = Nothing
        ' Roll-ups must run after every task row of this report exists, because SubTotalTask reads
        ' those rows back by report id.
        Call SubTotalTask(conn, sRGuid, sPGuid)
    End Function

    '刷新小计，自下往上刷新
    Function SubTotalTask(ByVal conn, ByVal rguid, ByVal pguid)
        ' Adds each task's figures into its parent summary task, identified by an empty tasktp,
        ' within one report. Leaf tasks are added first, then summaries, from the deepest level
        ' upward.
        Dim strSQL, rst, i, rstC, rstU
        Dim sContractFee, sWorkTimeFee, sPWorkTime, sWorkTime, sWorkTime2, sTProgress, sWorkTimeU, sPWorkTimeC
        Dim sTLevel, sGGuidP, sProgress

        sTLevel = 1
        ' Finds the deepest task level present in the report. When no task rows exist, MAX gives
        ' null, the string is empty, and the level defaults to 1.
        strSQL = "select max(t.tlevel) tlevel from proj_report_data r, prm_task t "
        strSQL = strSQL & "where r.pguid=t.pguid and r.ptguid=t.gguid and r.prptgguid='" & rguid & "'"
        If OpenDbRst("", strSQL, rst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not rst.EOF Then
            sTLevel = rst("tlevel").value & ""
        End If
        If sTLevel = "" Then
            sTLevel = 1
        End If
        '刷新小计，自下往上刷新
        strSQL = "select t.tlevel,t.gguidp,sum(realcontractfee) realcontractfee,sum(realworktimefee) realworktimefee,"
        ' Non-summary tasks are grouped by parent. Each group's sums are added onto the parent's
        ' existing row in a single update per parent.
        strSQL = strSQL & "sum(planduration) planduration,sum(realduration) realduration,sum(planworktime) planworktime,"
        ' The group's progress is weighted by planned work time, and the divisor falls back to 1
        ' when the total is 0.
        strSQL = strSQL & "sum(t.progress*r.planworktime)/(case sum(r.planworktime) when 0 then 1 else sum(r.planworktime) end) progress,"
        strSQL = strSQL & "sum(realworktime) realworktime,sum(realworktime2) realworktime2 from proj_report_data r, prm_task t "
        strSQL = strSQL & "where r.pguid=t.pguid and r.ptguid=t.gguid and t.tasktp<>'' and r.prptgguid='" & rguid
        strSQL = strSQL & "' group by t.tlevel,t.gguidp order by t.tlevel desc ,t.gguidp "
        If OpenDbRst("", strSQL, rst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        Do While Not rst.EOF
            strSQL = "update proj_report_data set realcontractfee=realcontractfee+" & rst("realcontractfee").value.ToString()
            strSQL = strSQL & ",realworktimefee=realworktimefee+" & rst("realworktimefee").value.ToString()
            strSQL = strSQL & ",planduration=planduration+" & rst("planduration").value.ToString()
            strSQL = strSQL & ",realduration=realduration+" & rst("realduration").value.ToString()
            strSQL = strSQL & ",planworktime=planworktime+" & rst("planworktime").value.ToString()
            strSQL = strSQL & ",realworktime=realworktime+" & rst("realworktime").value.ToString()
            strSQL = strSQL & ",realworktime2=realworktime2+" & rst("realworktime2").value.ToString()
            ' The right side of SET sees the row's values before the update, so planworktime here
            ' is the parent's old plan. Example: a parent with plan 0 and schedule 0, plus
            ' children with plan 100 and progress 60, gives (0+6000)/100 = 60. CInt rounds both
            ' factors to whole numbers first.
            strSQL = strSQL & ",finishschedule =(planworktime*finishschedule+" & CInt("0" & rst("planworktime").value.ToString()) * CInt("0" & rst("progress").value.ToString())
            strSQL = strSQL & ")/(case (planworktime+" & rst("planworktime").value.ToString() & ") when 0 then 1 else (planworktime+" & rst("planworktime").value.ToString() & ") end) "
            ' The subquery limits the target to a summary task, so a parent id that is not a
            ' summary task updates nothing.
            strSQL = strSQL & " where prptgguid='" & rguid & "' and ptguid=(select gguid from prm_task where tasktp='' and gguid='" & rst("gguidp").value.ToString() & "') "
            Call ExecuteSQL("", strSQL)
            rst.MoveNext()
        Loop
        rst = Nothing
        ' Going from the deepest level up makes sure a summary at level i+1 has received all its
        ' children before it is added into its parent at level i. For example, level 3 goes into
        ' level 2 at i=2, then level 2 into level 1 at i=1.
        For i = sTLevel To 1 Step -1
            strSQL = "select t.gguidp,sum(r.finishschedule*r.planworktime)/(case sum(r.planworktime) when 0 then 1 else sum(r.planworktime) end) finishschedule,sum(r.realworktime) realworktime,"
            strSQL = strSQL & "sum(realworktimefee) realworktimefee,sum(realworktimefee) realworktimefee,sum(planduration) planduration,"
            strSQL = strSQL & "sum(realcontractfee) realcontractfee,sum(realduration) realduration,sum(realworktime2) realworktime2,sum(planworktime) planworktime "
            strSQL = strSQL & " from proj_report_data r, prm_task t where r.pguid=t.pguid and r.ptguid=t.gguid and t.tasktp=''"
            ' Only summary rows one level below i are gathered here. Leaf tasks were already added
            ' by the pass above, so they are not counted twice.
            strSQL = strSQL & " and t.tlevel=" & i + 1 & " and r.prptgguid='" & rguid & "'  group by t.gguidp order by t.gguidp "
            If OpenDbRst("", strSQL, rst, False) <> 0 Then
                Response.Write("DataBase Error!")
                Response.End()
            End If

            Do While Not rst.EOF
                ' This is the same weighted schedule merge, using the child summaries'
                ' finishschedule in place of task progress.
                strSQL = "update proj_report_data set finishschedule =(planworktime*finishschedule+" & CInt("0" & rst("planworktime").value.ToString()) * CInt("0" & rst("finishschedule").value.ToString())
                strSQL = strSQL & ")/(case (planworktime+" & rst("planworktime").value.ToString() & ") when 0 then 1 else (planworktime+" & rst("planworktime").value.ToString() & ") end)"
                strSQL = strSQL & ",realcontractfee=realcontractfee+" & rst("realcontractfee").value.ToString()
                strSQL = strSQL & ",realworktimefee=realworktimefee+" & rst("realworktimefee").value.ToString()
                strSQL = strSQL & ",planduration=planduration+" & rst("planduration").value.ToString()
                strSQL = strSQL & ",realduration=realduration+" & rst("realduration").value.ToString()
                strSQL = strSQL & ",planworktime=planworktime+" & rst("planworktime").value.ToString()
                strSQL = strSQL & ",realworktime=realworktime+" & rst("realworktime").value.ToString()
                strSQL = strSQL & ",realworktime2=realworktime2+" & rst("realworktime2").value.ToString()
                strSQL = strSQL & " where prptgguid='" & rguid & "' and ptguid=(select gguid from prm_task where tasktp=''"
                ' The parent must be a summary task at exactly level i, which matches the children
                ' taken from level i+1.
                strSQL = strSQL & " and tlevel=" & i & " and gguid='" & rst("gguidp").value.ToString() & "') "
                Call ExecuteSQL("", strSQL)
                rst.MoveNext()
            Loop
            rst = Nothing
        Next
    End Function
End Class
