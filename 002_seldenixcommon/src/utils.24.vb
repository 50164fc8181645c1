' Builds the multi-line descriptive text for a project task: state, full task name, valid version
' name, planned duration, optional actual work time, date range with weekday names, worker,
' confirmer and progress. The two getTaskTitle overloads take the field values and the label text
' as arguments, and the second one adds a work-time line. getTaskTitleByArray reads the same
' fields from fixed positions of a task row array and looks up each label through getRes. All
' three convert durations the same way, join each label, colon text and value with CR LF, and
' HTML-encode the finished string.
Imports System.Data.OleDb
Imports System.Math
Imports System.DateTime
Imports System.Web.HttpContext

Imports System.Array

Partial Public Module utils

    ''' <summary>
    ''' The label arguments, msTASK_STATE through ptTaskProgress, go verbatim in front of each
    ''' value, and gsColonTip separates label and value on every line.
    ''' </summary>
    Public Function getTaskTitle( _
    ByVal pguid, _
    ByVal tguid, _
    ByVal strstate, _
    ByVal sstartdate, _
    ByVal sfinishdate, _
    ByVal testuguid, _
    ByVal checkuguid, _
    ByVal progress, _
    ByVal pduration, _
    ByVal sVguid, _
    ByVal gsColonTip, _
    ByVal msTASK_STATE, _
    ByVal ptDirTask, _
    ByVal ptPlanDur, _
    ByVal ptHOUR, _
    ByVal ptMONTHRPT_TIME, _
    ByVal ptTASK_LIST_WORK_MAN, _
    ByVal ptTASK_LIST_CONF_MAN, _
    ByVal ptTaskProgress)
        ' Empty or null progress becomes 0, so the later division by 10000 has a number to work
        ' with.
        If progress & "" = "" Then progress = 0
        progress = progress & ""


        ' The raw state code is replaced by its display text from the pTASKSTATE collection before
        ' it enters the string.
        strstate = getCollInfo("pTASKSTATE", strstate & "", "")

        Dim ttitle = getProjTaskFullName(pguid & "", tguid & "")

        Dim testucname, checkucname
        ' With no tester assigned, the ptAllProjPerson resource text stands in for a user name.
        ' The confirmer has no such fallback and is looked up even when empty.
        If testuguid & "" = "" Then
            testucname = getRes("mytask_res", "ptAllProjPerson")
        Else
            testucname = getUserValue(testuguid & "", "uname")
        End If

        checkucname = getUserValue(checkuguid & "", "uname")
        ' Progress is scaled so that 10000 means 1, so a stored 5000 becomes 0.5 before FmtPercent
        ' formats it.
        Dim sstate = FmtPercent((progress / 10000))
        ' Prefixing "0" lets an empty duration parse as 0 and leaves a plain number unchanged:
        ' "480" becomes "0480", which is 480.
        pduration = CLng("0" & pduration)
        ' The stored duration is converted by WorkTimeConvert from unit 1 to unit 2 and rounded to
        ' two decimals before formatting. The ptHOUR label follows it in the text.
        pduration = SFormatNumber(Math.Round( _
        WorkTimeConvert(pduration, 1, 2) _
        , 2))
        Dim s
        s = _
        msTASK_STATE & gsColonTip & strstate & vbCrLf _
        & ptDirTask & gsColonTip & ttitle & vbCrLf _
            & getRes("ptest_res", "ptVER_VALID") & gsColonTip & getProjVerValue(pguid, sVguid, "pvname") & vbCrLf _
        & ptPlanDur & gsColonTip & pduration & ptHOUR & vbCrLf _
             & ptMONTHRPT_TIME & gsColonTip & FmtTime100(sstartdate) & "(" & getNameOfWeekDay(sstartdate, "") & ") - " & FmtTime100(sfinishdate) & "(" & getNameOfWeekDay(sfinishdate, "") & ")" & vbCrLf _
              & ptTASK_LIST_WORK_MAN & gsColonTip & testucname & vbCrLf _
            & ptTASK_LIST_CONF_MAN & gsColonTip & checkucname & vbCrLf _
              & ptTaskProgress & gsColonTip & sstate
        ' Encoding runs once over the whole joined text, so names or labels with markup characters
        ' are escaped while the CR LF breaks pass through.
        s = HtmlEncode(s & "")
        getTaskTitle = s

    End Function


    ''' <summary>
    ''' Same as the other overload, but it also takes worktime and its label msWork_WorkTime, and
    ''' places an extra work-time line right after the planned duration.
    ''' </summary>
    Public Function getTaskTitle( _
     ByVal pguid, _
     ByVal tguid, _
     ByVal strstate, _
     ByVal sstartdate, _
     ByVal sfinishdate, _
     ByVal testuguid, _
     ByVal checkuguid, _
     ByVal progress, _
     ByVal pduration, _
     ByVal worktime, _
     ByVal sVguid, _
     ByVal gsColonTip, _
     ByVal msTASK_STATE, _
     ByVal ptDirTask, _
     ByVal ptPlanDur, _
     ByVal msWork_WorkTime, _
     ByVal ptHOUR, _
     ByVal ptMONTHRPT_TIME, _
     ByVal ptTASK_LIST_WORK_MAN, _
     ByVal ptTASK_LIST_CONF_MAN, _
     ByVal ptTaskProgress)
        If progress & "" = "" Then progress = 0
        progress = progress & ""


        strstate = getCollInfo("pTASKSTATE", strstate & "", "")

        Dim ttitle = getProjTaskFullName(pguid & "", tguid & "")

        Dim testucname, checkucname
        If testuguid & "" = "" Then
            testucname = getRes("mytask_res", "ptAllProjPerson")
        Else
            testucname = getUserValue(testuguid & "", "uname")
        End If

        checkucname = getUserValue(checkuguid & "", "uname")
        Dim sstate = FmtPercent((progress / 10000))
        pduration = CLng("0" & pduration)
        pduration = SFormatNumber(Math.Round( _
        WorkTimeConvert(pduration, 1, 2) _
        , 2))
        ' Work time is converted exactly like the planned duration, so both lines show the same
        ' unit.
        worktime = CLng("0" & worktime)
        worktime = SFormatNumber(Math.Round( _
        WorkTimeConvert(worktime, 1, 2) _
        , 2))
        Dim s
        s = _
        msTASK_STATE & gsColonTip & strstate & vbCrLf _
        & ptDirTask & gsColonTip & ttitle & vbCrLf _
         & getRes("ptest_res", "ptVER_VALID") & gsColonTip & getProjVerValue(pguid, sVguid, "pvname") & vbCrLf _
        & ptPlanDur & gsColonTip & pduration & ptHOUR & vbCrLf _
        & msWork_WorkTime & gsColonTip & worktime & ptHOUR & vbCrLf _
             & ptMONTHRPT_TIME & gsColonTip & FmtTime100(sstartdate) & "(" & getNameOfWeekDay(sstartdate, "") & ") - " & FmtTime100(sfinishdate) & "(" & getNameOfWeekDay(sfinishdate, "") & ")" & vbCrLf _
              & ptTASK_LIST_WORK_MAN & gsColonTip & testucname & vbCrLf _
            & ptTASK_LIST_CONF_MAN & gsColonTip & checkucname & vbCrLf _
              & ptTaskProgress & gsColonTip & sstate
        s = HtmlEncode(s & "")
        getTaskTitle = s

    End Function

    ''' <summary>
    ''' The task row positions used are 2 task, 5 state, 7 project, 8 version, 10 worker, 11
    ''' confirmer, 13 and 14 start and finish, 18 planned duration, 21 progress and 30 work time.
    ''' </summary>
    Public Function getTaskTitleByArray(ByRef arrTask)
        Dim progress, strstate, testucname, checkucname, sstate, ttitle, pduration, sVguid
        Dim sstartdate, sfinishdate
        Dim worktime
        ' When arrTask is not an array, none of the values is set, and the text is still assembled
        ' from the labels with empty values.
        If IsArray(arrTask) Then
            If arrTask(21) = "" Then
                progress = 0
            Else
                progress = arrTask(21)
            End If
            strstate = getCollInfo("pTASKSTATE", arrTask(5), "")

            ttitle = getProjTaskFullName(arrTask(7), arrTask(2))

            sstartdate = arrTask(13)
            sfinishdate = arrTask(14)

            If arrTask(10) & "" = "" Then
                testucname = getRes("mytask_res", "ptAllProjPerson")
            Else
                testucname = getUserValue(arrTask(10), "uname")
            End If

            checkucname = getUserValue(arrTask(11), "uname")


            sstate = FmtPercent((progress / 10000))

            pduration = CLng("0" & arrTask(18))
            pduration = SFormatNumber(Math.Round( _
            WorkTimeConvert(pduration, 1, 2) _
            , 2))

            worktime = CLng("0" & arrTask(30))
            worktime = SFormatNumber(Math.Round( _
            WorkTimeConvert(worktime, 1, 2) _
            , 2))

            ' Despite its name, sVguid receives the version name (pvname), which is what the
            ' version line prints.
            sVguid = getProjVerValue(arrTask(7), arrTask(8), "pvname")

        End If

        ' Labels are looked up from several resource files on each call. The line order matches
        ' the overload that takes worktime.
        Dim s
        s = _
        getRes("pdaily_res", "msTASK_STATE") & getRes("pub_res", "gsColonTip") & strstate & vbCrLf
        s = s & getRes("pub_res", "ptDirTask") & getRes("pub_res", "gsColonTip") & ttitle & vbCrLf
        s = s & getRes("ptest_res", "ptVER_VALID") & getRes("pub_res", "gsColonTip") & sVguid & vbCrLf
        s = s & getRes("plan_res", "ptPlanDur") & getRes("pub_res", "gsColonTip") & pduration & getRes("plan_res", "ptHOUR") & vbCrLf
        s = s & getRes("pman_res", "msWork_WorkTime") & getRes("pub_res", "gsColonTip") & worktime & getRes("plan_res", "ptHOUR") & vbCrLf
        s = s & getRes("pdaily_res", "ptMONTHRPT_TIME") & getRes("pub_res", "gsColonTip") & FmtTime100(sstartdate) & "(" _
            & getNameOfWeekDay(sstartdate, "") & ") - " _
            & FmtTime100(sfinishdate) & "(" _
            & getNameOfWeekDay(sfinishdate, "") & ")" & vbCrLf
        s = s & getRes("plan_res", "ptTASK_LIST_WORK_MAN") & getRes("pub_res", "gsColonTip") & testucname & vbCrLf
        s = s & getRes("plan_res", "ptTASK_LIST_CONF_MAN") & getRes("pub_res", "gsColonTip") & checkucname & vbCrLf
        s = s & getRes("plan_res", "ptTaskProgress") & getRes("pub_res", "gsColonTip") & sstate

        getTaskTitleByArray = HtmlEncode(s)
    End Function

End Module
