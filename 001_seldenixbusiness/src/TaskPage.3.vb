' Page helpers that build HTML fragments as strings: state icons, indented task-state labels,
' select boxes for versions, codes and members, and a hidden form with JavaScript for plan date
' checks. Display text is localized through utils.getRes or utils.getCollInfo using the language
' argument. The select builders share one opening and closing tag pattern, and utils helpers
' supply the options. The version and member selects fall back to utils.getLastPCd when no project
' guid is given.
Imports seldenix.common
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class TaskPage
    Inherits System.Web.UI.Page


    ' ViewWorkState
    ' 显示状态文字和对应的图片
    ' sWorkType 类别
    ' cState 状态
    ' sdeflang 语言
    ' 返回对应的html代码
    Public Function ViewWorkState(ByVal sWorkType As Object, ByVal cState As Object, Optional ByVal sdeflang As Object = "") As Object
        ' State "P" takes its tooltip from a fixed resource key, while every other state is looked
        ' up by work type and state code. The icon name is the lowercased state, so "X" gives
        ' state_x.gif.
        Select Case cState
            Case "P"
                ViewWorkState = "<img src='../images/state_" & LCase(cState) & ".gif' title='" & utils.getRes("pub_res", "ptWORK_STATE1", sdeflang) & "'>"
            Case Else
                ViewWorkState = "<img src='../images/state_" & LCase(cState) & ".gif' title='" & utils.getCollInfo(sWorkType, cState, sdeflang) & "'>"
        End Select
    End Function

    ' OutputMailTaskState
    ' 输出mail任务类别的状态
    ' lCount
    ' sType 类别
    ' cState 状态
    ' sdeflang 语言
    ' 返回文字描述
    Public Function OutputMailTaskState(ByVal lcount As Object, ByVal sType As Object, ByVal cState As Object, Optional ByVal sdeflang As Object = "")
        Dim i, mstr, rtnstr
        ' An unmatched state leaves mstr Empty, so only the indentation is returned.
        Select Case cState
            Case "N"
                mstr = "<font size=2>[" & utils.getRes("pub_res", "ptTASK_STATE1", sdeflang) & "]</font>"
            Case "P"
                mstr = "<font size=2>[" & utils.getRes("pub_res", "ptTASK_STATE2", sdeflang) & "]</font>"
            Case "Y"
                mstr = "<font size=2>[" & utils.getRes("pub_res", "ptTASK_STATE3", sdeflang) & "]</font>"
            Case "X"
                mstr = "<font size=2>[" & utils.getRes("pub_res", "ptTASK_STATE4", sdeflang) & "]</font>"
        End Select
        rtnstr = mstr
        ' The loop runs lcount-1 times, with one "&nbsp;&nbsp;" pair per pass. An lcount of 3
        ' gives two pairs. Empty or 1 gives none, because Val("") is 0.
        For i = 2 To Val(lcount & "")
            rtnstr = "&nbsp;&nbsp;" & rtnstr
        Next

        OutputMailTaskState = rtnstr
    End Function
    Function DspSelVersion(ByVal pguid, ByVal selNm, ByVal selID, ByVal defVal, ByVal ifAll, ByVal strClsNm, ByVal strStyle, ByVal iTabnum)
        Dim mstr
        ' An empty pguid falls back to utils.getLastPCd. DspSelPmember does the same.
        If pguid = "" Then
            pguid = utils.getLastPCd
        End If
        mstr = mstr & vbTab & "<select name='" & selNm & "' id='" & selID & "' class='" & strClsNm & "'  style='" & strStyle & "'>" & vbCrLf
        ' Any non-empty ifAll is replaced by the localized all-versions label in angle brackets.
        ' It then goes to getPVerListHtmlOptions as the label for the all choice.
        If ifAll <> "" Then
            ifAll = "<" & utils.getRes("ptest_res", "ptALL_VERSION") & ">"
        End If
        mstr = mstr & utils.getPVerListHtmlOptions(pguid, defVal, ifAll, True)
        mstr = mstr & vbTab & "</select>" & vbCrLf
        DspSelVersion = mstr
    End Function
    ' DspSysInfo
    ' 输出编码
    Function DspSysInfo(ByVal infocode, ByVal selNm, ByVal selID, ByVal defVal, ByVal ifAll, ByVal strClsNm, ByVal strStyle, ByVal iTabnum)
        Dim mstr
        If infocode = "" Then
            ' An empty infocode returns Boolean False instead of markup.
            DspSysInfo = False
            Exit Function
        End If
        mstr = mstr & vbTab & "<select name='" & selNm & "' id='" & selID & "' class='" & strClsNm & "'  style='" & strStyle & "'>" & vbCrLf
        If ifAll <> "" Then
            ' The all choice is a blank-valued option placed before the coded options, with ifAll
            ' shown between escaped angle brackets.
            mstr = mstr & vbTab & "<option value=''>&lt;" & ifAll & "&gt;</option>" & vbCrLf
        End If
        mstr = mstr & utils.getCollListHtmlOptions(infocode, defVal, "", True)
        mstr = mstr & vbTab & "</select>" & vbCrLf
        DspSysInfo = mstr
    End Function
    '
    '作成者 select
    Function DspSelPmember(ByVal pguid, ByVal selNm, ByVal selID, ByVal defVal, ByVal ifAll, ByVal strClsNm, ByVal strStyle, ByVal iTabnum)
        Dim mstr
        If pguid = "" Then
            pguid = utils.getLastPCd
        End If
        mstr = mstr & vbTab & "<select name='" & selNm & "' id='" & selID & "' class='" & strClsNm & "'  style='" & strStyle & "'>" & vbCrLf
        ' ifAll is passed through as given, unlike DspSelVersion, which swaps in a resource label.
        mstr = mstr & vbTab & utils.getPMemListHTMLOptions(pguid, defVal, ifAll, True)
        mstr = mstr & vbTab & "</select>" & vbCrLf
        DspSelPmember = mstr
    End Function
    '添加 日历控件
    Function WritePlanCheckDate(ByVal sName, ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sPGuid, ByVal sTaskGuid, _
    ByVal sParentDateFrom, ByVal sParentDateTo, ByVal sOverType)
        Dim mstr
        ' The form name and both script functions carry the sName suffix, so several instances can
        ' sit on one page without clashing.
        mstr = mstr & "<FORM name=FrmPlanDate" & sName & " id=FrmPlanDate" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbCrLf
        mstr = mstr & "<input type=hidden name=formname id=formname value=''>" & vbCrLf
        mstr = mstr & "<input type=hidden name=pguid id=pguid value=''>" & vbCrLf
        mstr = mstr & "<input type=hidden name=tguid id=tguid value=''>" & vbCrLf
        mstr = mstr & "<input type=hidden name=parentdatefromname id=parentdatefromname value=''>" & vbCrLf
        mstr = mstr & "<input type=hidden name=parentdatetoname id=parentdatetoname value=''>" & vbCrLf
        mstr = mstr & "<input type=hidden name=overtypename id=overtypename value=''>" & vbCrLf
        mstr = mstr & "</FORM>" & vbCrLf

        mstr = mstr & "<SCRIPT language=javascript>" & vbCrLf
        ' PlanCheckDate copies its arguments into the hidden fields, then posts the form to
        ' sAction in the sTarget window. Any script error is swallowed by the empty catch.
        mstr = mstr & "function PlanCheckDate" & sName & "(sFormName,sPGuid,sTaskGuid,sParentDateFrom,sParentDateTo,sOverType) {" & vbCrLf
        mstr = mstr & "try{" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".formname.value=sFormName;" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".pguid.value=sPGuid;" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".tguid.value=sTaskGuid;" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".parentdatefromname.value=sParentDateFrom;" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".parentdatetoname.value=sParentDateTo;" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".overtypename.value=sOverType;" & vbCrLf
        mstr = mstr & vbTab & "FrmPlanDate" & sName & ".submit();" & vbCrLf
        mstr = mstr & "}" & vbCrLf
        mstr = mstr & "catch(e){}" & vbCrLf
        mstr = mstr & "}" & vbCrLf
        mstr = mstr & "function CheckDate_" & sName & "(){" & vbCrLf
        mstr = mstr & "try{" & vbCrLf
        ' Every value except the task guid is fixed into the script as a literal when the page is
        ' built. The task guid is read at call time from the element named sTaskGuid inside the
        ' form named sFormName.
        mstr = mstr & vbTab & "PlanCheckDate" & sName & "('" & sFormName & "','" & sPGuid & "',document." & sFormName & "(" & Chr(34) & sTaskGuid & Chr(34) & ").value,'" & sParentDateFrom & "','" & sParentDateTo & "','" & sOverType & "');" & vbCrLf
        mstr = mstr & "}" & vbCrLf
        mstr = mstr & "catch(e){}" & vbCrLf
        mstr = mstr & "}" & vbCrLf
        mstr = mstr & "</SCRIPT>" & vbCrLf
        WritePlanCheckDate = mstr
    End Function

End Class
