' Builds HTML and text fragments for task pages: a hidden post form with a script that submits it,
' an indented state icon for a task tree, and a multi-line task summary read from one recordset
' row. The first two return markup ready to insert into a page. The summary reads its fields from
' the row and looks up names and labels through other helpers, then returns the whole text
' HTML-encoded. The functions share no state, so they can be called in any order.
Option Strict Off
Option Explicit On 

Imports System.Web.HttpContext
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports seldenix.cn
Imports System.Web.Mail

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text



Partial Public Module utils


    ''' <summary>
    ''' The script calls the form by its id, FrmShowDetail plus sName, so sName must make each id
    ''' and function name unique when several forms are on one page. Only the record number is set
    ''' at click time, while the guid list is fixed when the markup is built.
    ''' </summary>
    Function writeShowDetailNoPopup(ByVal sName, ByVal sGuidList, ByVal sActionUrl)
        Dim sGuid
        Dim sGuids
        ' An empty list gives no guidlist inputs at all. Splitting on an empty string would
        ' instead give one empty input.
        If sGuidList = "" Then
            sGuids = Nothing
        Else
            sGuids = Split(sGuidList, ",")
        End If
        Dim sHtml = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action=""" & HttpUtility.HtmlEncode(CStr(sActionUrl)) & """ method=post>" & vbCrLf
        sHtml += "<input type=hidden name=recnum value=''>" & vbCrLf
        If sGuids IsNot Nothing Then
            ' Each entry becomes its own input with the same name, so "a,b" posts guidlist twice,
            ' once per value.
            For Each sGuid In sGuids
                sHtml += "<input type=hidden name=guidlist value=""" & HttpUtility.HtmlEncode(CStr(sGuid)) & """>" & vbCrLf
            Next
        End If
        sHtml += "</FORM>" & vbCrLf

        sHtml += "<SCRIPT language=javascript>" & vbCrLf
        sHtml += "function showdetail" & sName & "(sNum, sGuid) {" & vbCrLf

        ' Setting the target sends the post to the window or frame named View rather than the
        ' current page.
        sHtml += vbTab & "FrmShowDetail" & sName & ".target='View';" & vbCrLf
        sHtml += vbTab & "FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        sHtml += vbTab & "FrmShowDetail" & sName & ".submit();" & vbCrLf
        sHtml += "}" & vbCrLf
        sHtml += "</SCRIPT>" & vbCrLf

        writeShowDetailNoPopup = sHtml
    End Function
    Function mPTaskLeftPrefix(ByVal lcount, ByVal sType, ByVal sState, Optional ByVal sdeflang = "")
        'sState:任务状态
        Dim j
        Dim lc
        Dim str
        ' An empty sType always gives the directory icon, whatever the state.
        If sType = "" Then
            str = "<img src=""../images/open.gif"" title='" & getRes("pub_res", "ptDirTask", sdeflang) & "' border=0>&nbsp;"
        Else
            '对于具体版本,还需要判断是否是审批状态\成功状态\暂停状态
            Select Case sState
                Case "N"
                    str = "<img src='../images/flowfile.gif' title='" & getRes("pub_res", "ptTASK_STATE1", sdeflang) & "' border=0>&nbsp;"
                Case "P"
                    str = "<img src='../images/quick_watch.gif' title='" & getRes("pub_res", "ptTASK_STATE2", sdeflang) & "' border=0>&nbsp;"
                Case "Y"
                    str = "<img src='../images/ok.gif' title='" & getRes("pub_res", "ptTASK_STATE3", sdeflang) & "' border=0>&nbsp;"
                Case "X"
                    str = "<img src='../images/sorry.gif' title='" & getRes("pub_res", "ptTASK_STATE4", sdeflang) & "' border=0>&nbsp;"
            End Select
        End If
        lc = str
        ' The first level gets no padding, and each further level adds two spaces. An lcount of 3
        ' adds four &nbsp; and an lcount of 1 or less adds none.
        For j = 2 To Val(lcount & "")
            lc = "&nbsp;&nbsp;" & lc
        Next
        mPTaskLeftPrefix = lc
    End Function
    Function getTaskTitleByRst(ByRef oRst)
        Dim RetStr
        Dim pduration
        Dim worktime
        Dim confuname
        Dim checkuname
        Dim pprogress
        Dim verguid
        Dim tguid
        Dim startdate
        Dim finishdate
        Dim ver_stat_type
        Dim pvname

        ' With no recordset, or one at its end, every field stays unset, but all labels are still
        ' written with empty values.
        If Not oRst Is Nothing Then
            If Not oRst.Eof Then
                If oRst("progress").Value.ToString() & "" = "" Then
                    pprogress = 0
                Else
                    pprogress = oRst("progress").Value.ToString() & ""
                End If
                ver_stat_type = getCollInfo("pTASKSTATE", oRst("state").Value.ToString() & "", "")
                verguid = oRst("pguid").Value.ToString() & ""
                tguid = getProjTaskFullName(verguid, oRst("tguid").Value.ToString() & "")

                startdate = oRst("startdate").Value.ToString() & ""
                finishdate = oRst("finishdate").Value.ToString() & ""
                If oRst("testuguid").Value.ToString() & "" = "" Then
                    confuname = getRes("mytask_res", "ptAllProjPerson")
                Else
                    confuname = getUserValue(oRst("testuguid").Value.ToString() & "", "uname")
                End If
                checkuname = getUserValue(oRst("checkuguid").Value.ToString() & "", "uname")

                ' Progress is stored scaled, and dividing by 10000 gives the fraction to format.
                ' For example, 5000 becomes 0.5.
                pprogress = FmtPercent(pprogress / 10000)

                ' Prefixing "0" turns an empty field into 0 before CLng. A value of "120" becomes
                ' "0120", which is still 120.
                pduration = CLng("0" & oRst("pduration").Value.ToString())
                pduration = SFormatNumber(Math.Round(WorkTimeConvert(pduration, 1, 2), 2))
                worktime = CLng("0" & oRst("worktime").Value.ToString())
                worktime = SFormatNumber(Math.Round(WorkTimeConvert(worktime, 1, 2), 2))
                verguid = oRst("pguid").Value.ToString() & ""
                pvname = getProjVerValue(verguid, oRst("vguid").Value.ToString() & "", "pvname")
            End If
        End If
        RetStr = getRes("pdaily_res", "msTASK_STATE") & getRes("pub_res", "gsColonTip") & ver_stat_type & vbCrLf
        RetStr = RetStr & getRes("pub_res", "ptDirTask") & getRes("pub_res", "gsColonTip") & tguid & vbCrLf
        RetStr = RetStr & getRes("ptest_res", "ptVER_VALID") & getRes("pub_res", "gsColonTip") & pvname & vbCrLf
        RetStr = RetStr & getRes("plan_res", "ptPlanDur") & getRes("pub_res", "gsColonTip") & pduration & getRes("plan_res", "ptHOUR") & vbCrLf
        RetStr = RetStr & getRes("pman_res", "msWork_WorkTime") & getRes("pub_res", "gsColonTip") & worktime & getRes("plan_res", "ptHOUR") & vbCrLf
        RetStr = RetStr & getRes("pdaily_res", "ptMONTHRPT_TIME") & getRes("pub_res", "gsColonTip") & FmtTime100(startdate) & _
                          "(" & getNameOfWeekDay(startdate, "") & ") - " & FmtTime100(finishdate) & _
                          "(" & getNameOfWeekDay(finishdate, "") & ")" & vbCrLf
        RetStr = RetStr & getRes("plan_res", "ptTASK_LIST_WORK_MAN") & getRes("pub_res", "gsColonTip") & confuname & vbCrLf
        RetStr = RetStr & getRes("plan_res", "ptTASK_LIST_CONF_MAN") & getRes("pub_res", "gsColonTip") & checkuname & vbCrLf
        RetStr = RetStr & getRes("plan_res", "ptTaskProgress") & getRes("pub_res", "gsColonTip") & pprogress
        ' The text is encoded once here, after joining, so none of the field values are encoded on
        ' their own.
        getTaskTitleByRst = HtmlEncode(RetStr)
    End Function
End Module
