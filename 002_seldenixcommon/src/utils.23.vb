' Builds the hover text for a task from the current row of a recordset. Each field is looked up or
' formatted, then paired with a caller-supplied label and the separator in gsColonTip. The lines
' are joined with vbCrLf, and the whole string is HTML-encoded. Two overloads share this path; the
' wider one adds a worked-time line. Option Strict Off is needed because the parameters and locals
' are untyped and the recordset's fields are reached through late binding.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Security.Cryptography


Partial Public Module utils

    ''' <summary>
    ''' Label parameters open the lines in a fixed order: state, task, version, planned duration,
    ''' time span, worker, checker and progress. Only oRst supplies data, and its current row is
    ''' read without moving the cursor.
    ''' </summary>
    Public Function getTaskTitleByRst2(ByRef oRst, ByVal gsColonTip, ByVal msTASK_STATE, ByVal ptDirTask, ByVal ptPlanDur, ByVal ptHOUR, ByVal ptMONTHRPT_TIME, ByVal ptTASK_LIST_WORK_MAN, ByVal ptTASK_LIST_CONF_MAN, ByVal ptTaskProgress)
        Dim llProgress
        Dim sProjTaskName
        Dim s_msTASK_STATE
        Dim liStartDate
        Dim liFinishDate
        Dim sWork_Create_Man
        Dim sWork_Conf_Man
        Dim liPlanDuration
        Dim liProgress
        Dim sVerName

        ' When oRst is Nothing or at Eof, the locals stay unset but the string is still built, so
        ' the caller gets the labels with empty values.
        If Not oRst Is Nothing Then
            If Not oRst.Eof Then
                ' Appending "" after ToString makes a DBNull field compare as an empty string, and
                ' an empty progress is treated as 0.
                If oRst("progress").Value.ToString() & "" = "" Then
                    llProgress = 0
                Else
                    llProgress = oRst("progress").Value.ToString() & ""
                End If

                s_msTASK_STATE = getCollInfo("pTASKSTATE", oRst("state").Value.ToString() & "", "")
                sProjTaskName = getProjTaskFullName(oRst("pguid").Value.ToString() & "", oRst("tguid").Value.ToString() & "")
                liStartDate = oRst("startdate").Value.ToString() & ""
                liFinishDate = oRst("finishdate").Value.ToString() & ""
                ' An empty tester id shows the resource text ptAllProjPerson in place of a user
                ' name.
                If oRst("testuguid").Value.ToString() & "" = "" Then
                    sWork_Create_Man = getRes("mytask_res", "ptAllProjPerson")
                Else
                    sWork_Create_Man = getUserValue(oRst("testuguid").Value.ToString() & "", "uname")
                End If
                sWork_Conf_Man = getUserValue(oRst("checkuguid").Value.ToString() & "", "uname")
                ' Progress is stored scaled by 10000, so a stored 5000 is passed to FmtPercent as
                ' 0.5.
                liProgress = FmtPercent(CDbl(llProgress / 10000))
                ' Prefixing "0" turns an empty duration into "0" and leaves digits intact; for
                ' example "480" becomes "0480", which converts to 480.
                liPlanDuration = CType("0" & oRst("pduration").Value.ToString(), Long)
                ' WorkTimeConvert converts the duration with arguments 1 and 2, and the result is
                ' rounded to two decimals and formatted, so the variable ends up holding the
                ' display value instead of the Long.
                liPlanDuration = SFormatNumber(System.Math.Round(WorkTimeConvert(liPlanDuration, 1, 2), 2))

                sVerName = getProjVerValue(oRst("pguid").Value.ToString() & "", oRst("vguid").Value.ToString() & "", "pvname")
            End If
        End If

        ' The version line takes its label and colon from resources rather than from gsColonTip.
        ' The time span line puts each date's weekday in brackets after the formatted date.
        getTaskTitleByRst2 = HtmlEncode(msTASK_STATE & gsColonTip & s_msTASK_STATE & vbCrLf & ptDirTask & gsColonTip & sProjTaskName & vbCrLf & getRes("ptest_res", "ptVER_VALID") & getRes("pub_res", "gsColonTip") & sVerName & vbCrLf & ptPlanDur & gsColonTip & liPlanDuration & ptHOUR & vbCrLf & ptMONTHRPT_TIME & gsColonTip & FmtTime100(liStartDate) & "(" & getNameOfWeekDay(liStartDate, "") & ") - " & FmtTime100(liFinishDate) & "(" & getNameOfWeekDay(liFinishDate, "") & ")" & vbCrLf & ptTASK_LIST_WORK_MAN & gsColonTip & sWork_Create_Man & vbCrLf & ptTASK_LIST_CONF_MAN & gsColonTip & sWork_Conf_Man & vbCrLf & ptTaskProgress & gsColonTip & liProgress)
    End Function

    ''' <summary>
    ''' Same steps as the overload above, with msWork_WorkTime labelling an added worked-time line
    ''' placed right after the planned duration.
    ''' </summary>
    Public Function getTaskTitleByRst2(ByRef oRst, ByVal gsColonTip, ByVal msTASK_STATE, ByVal ptDirTask, ByVal ptPlanDur, ByVal msWork_WorkTime, ByVal ptHOUR, ByVal ptMONTHRPT_TIME, ByVal ptTASK_LIST_WORK_MAN, ByVal ptTASK_LIST_CONF_MAN, ByVal ptTaskProgress)
        Dim llProgress
        Dim sProjTaskName
        Dim s_msTASK_STATE
        Dim liStartDate
        Dim liFinishDate
        Dim sWork_Create_Man
        Dim sWork_Conf_Man
        Dim liPlanDuration
        Dim llWorkTime
        Dim liProgress
        Dim sVerName

        If Not oRst Is Nothing Then
            If Not oRst.Eof Then
                If oRst("progress").Value.ToString() & "" = "" Then
                    llProgress = 0
                Else
                    llProgress = oRst("progress").Value.ToString() & ""
                End If

                s_msTASK_STATE = getCollInfo("pTASKSTATE", oRst("state").Value.ToString() & "", "")
                sProjTaskName = getProjTaskFullName(oRst("pguid").Value.ToString() & "", oRst("tguid").Value.ToString() & "")
                liStartDate = oRst("startdate").Value.ToString() & ""
                liFinishDate = oRst("finishdate").Value.ToString() & ""
                If oRst("testuguid").Value.ToString() & "" = "" Then
                    sWork_Create_Man = getRes("mytask_res", "ptAllProjPerson")
                Else
                    sWork_Create_Man = getUserValue(oRst("testuguid").Value.ToString() & "", "uname")
                End If
                sWork_Conf_Man = getUserValue(oRst("checkuguid").Value.ToString() & "", "uname")
                liProgress = FmtPercent(CDbl(llProgress / 10000))
                liPlanDuration = CType("0" & oRst("pduration").Value.ToString(), Long)
                liPlanDuration = SFormatNumber(System.Math.Round(WorkTimeConvert(liPlanDuration, 1, 2), 2))
                ' worktime goes through the same "0" prefix, conversion and rounding as pduration,
                ' so both values show with the same ptHOUR suffix.
                llWorkTime = CType("0" & oRst("worktime").Value.ToString(), Long)
                llWorkTime = SFormatNumber(System.Math.Round(WorkTimeConvert(llWorkTime, 1, 2), 2))

                sVerName = getProjVerValue(oRst("pguid").Value.ToString() & "", oRst("vguid").Value.ToString() & "", "pvname")
            End If
        End If

        ' Apart from the inserted worked-time line, the line order matches the first overload, so
        ' the other lines keep their relative positions.
        getTaskTitleByRst2 = HtmlEncode(msTASK_STATE & gsColonTip & s_msTASK_STATE & vbCrLf & ptDirTask & gsColonTip & sProjTaskName & vbCrLf & getRes("ptest_res", "ptVER_VALID") & getRes("pub_res", "gsColonTip") & sVerName & vbCrLf & ptPlanDur & gsColonTip & liPlanDuration & ptHOUR & vbCrLf & msWork_WorkTime & gsColonTip & llWorkTime & ptHOUR & vbCrLf & ptMONTHRPT_TIME & gsColonTip & FmtTime100(liStartDate) & "(" & getNameOfWeekDay(liStartDate, "") & ") - " & FmtTime100(liFinishDate) & "(" & getNameOfWeekDay(liFinishDate, "") & ")" & vbCrLf & ptTASK_LIST_WORK_MAN & gsColonTip & sWork_Create_Man & vbCrLf & ptTASK_LIST_CONF_MAN & gsColonTip & sWork_Conf_Man & vbCrLf & ptTaskProgress & gsColonTip & liProgress)
    End Function
End Module
