' Builds two pieces of task-planning page output as strings, with no state shared between them.
' WritePlanCalFinishdate returns markup for a hidden post form and two JavaScript functions. The
' cal_Finishdate_ function checks fields on a host form, then passes their values to
' CalFinishdate, which fills the hidden form and posts it to sAction in the sTarget window. sName
' is appended to the form id and to both function names, so several copies can live on one page.
' OutputWorkSate turns a one-letter work state code into a localized red label.
Imports System.Data.OleDb
Imports seldenix.common.utils
Imports seldenix.common.data


Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Parameters are untyped. The s*Name arguments are names of controls on the host form
    ''' sFormName, and their values are only read in the browser when cal_Finishdate_ runs. The
    ''' emitted script calls isFloat and datecompile without defining them, so the page must provide
    ''' both.
    ''' </summary>
    Public Function WritePlanCalFinishdate(ByVal sName, ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sCalTypeName, ByVal sDurName, ByVal sDateFromName, ByVal sDateToName, ByVal sDateToControlName, ByVal sWorkUguidName, ByVal sTaskTypeName, ByVal sStateName, ByVal bHasState)
        ' The form's name and id are both FrmCalFinishdate plus sName, so sName "A" gives
        ' FrmCalFinishdateA. The generated script refers to the form by that global name.
        WritePlanCalFinishdate = "<FORM name=FrmCalFinishdate" & sName & " id=FrmCalFinishdate" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbNewLine
        ' All hidden fields start empty and are filled only by CalFinishdate immediately before it
        ' submits.
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=formname value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=caltype value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=dur value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=datefrom value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=dateto value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=datetoname value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=workuguid value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=tasktype value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<input type=hidden name=state value=''>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "</FORM>" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "<SCRIPT language=javascript>" & vbNewLine
        ' CalFinishdate copies its nine arguments into the hidden fields in declaration order and
        ' then submits. The empty catch below means any script error, such as a missing form,
        ' fails silently with no post.
        WritePlanCalFinishdate = WritePlanCalFinishdate & "function CalFinishdate" & sName & "(sFormName,sCalType,sDur,sDateFrom,sDateTo,sDateToControlName,sWorkUguid,sTaskType,sState) {" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "try{" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".formname.value=sFormName;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".caltype.value=sCalType;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".dur.value=sDur;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".datefrom.value=sDateFrom;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".dateto.value=sDateTo;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".datetoname.value=sDateToControlName;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".workuguid.value=sWorkUguid;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".tasktype.value=sTaskType;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".state.value=sState;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	FrmCalFinishdate" & sName & ".submit();" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "catch(e){}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "}" & vbNewLine
        ' cal_Finishdate_ is the validating entry point. It checks, in order, a non-empty work id,
        ' a numeric duration, a non-negative duration, a chosen calendar type and the date order.
        ' Each failure alerts and returns false before anything is posted.
        WritePlanCalFinishdate = WritePlanCalFinishdate & "function cal_Finishdate_" & sName & "(){" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "try{" & vbNewLine
        ' Controls are read with call syntax, document.form("name"), using the names passed to
        ' this method.
        WritePlanCalFinishdate = WritePlanCalFinishdate & " if (document." & sFormName & "(""" & sWorkUguidName & """).value=="""")" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	{" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		alert(""" & GetRes("plan_res", "pfinishdateerror") & """);" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		return false;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & " if (!isFloat(document." & sFormName & "(""" & sDurName & """).value))" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	{" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		alert(""" & GetRes("plan_res", "durerror") & """);" & vbNewLine
        ' Unlike its neighbours, this line gets no newline, so the return that follows lands on
        ' the same script line. JavaScript accepts this because the statement ends with a
        ' semicolon.
        WritePlanCalFinishdate = WritePlanCalFinishdate & "     document." & sFormName & "(""" & sDurName & """).focus();"
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		return false;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	}" & vbNewLine
        ' Only values below zero fail this check. A duration of 0 or 2.5 goes through, while -1 is
        ' rejected here even if isFloat accepted it.
        WritePlanCalFinishdate = WritePlanCalFinishdate & " if (parseFloat(document." & sFormName & "(""" & sDurName & """).value)<0)" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	{" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		alert(""" & GetRes("plan_res", "durerror") & """);" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "     document." & sFormName & "(""" & sDurName & """).focus();"
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		return false;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	if (document." & sFormName & "(""" & sCalTypeName & """).value=="""")" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	{" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		alert(""" & GetRes("plan_res", "ptMsg_Assign_Caltype") & """);" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		document." & sFormName & "(""" & sCalTypeName & """).focus();" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		return false;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	}" & vbNewLine
        ' The date fields are read with dot access, not call syntax, so sDateFromName and
        ' sDateToName must be valid script identifiers. Their raw text becomes the datefrom and
        ' dateto values that are posted.
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	var dtbegin = document." & sFormName & "." & sDateFromName & ".value;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	var dtend = document." & sFormName & "." & sDateToName & ".value;" & vbNewLine
        ' datecompile gets "/" as the date separator. A false result means the begin/end pair is
        ' rejected and the generic date error is shown.
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	if (datecompile(dtbegin,dtend,""/"")==false)" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	{" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		alert(""" & GetRes("pub_res", "ptMsgDateErr") & """);" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "		return false;" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "	}" & vbNewLine
        ' bHasState decides on the server which call is emitted. With state, the second option of
        ' the sStateName radio group ([1]) being checked sends state "P", and otherwise state is
        ' empty.
        If bHasState Then
            WritePlanCalFinishdate = WritePlanCalFinishdate & " if(document." & sFormName & "." & sStateName & "[1].checked)" & vbNewLine
            WritePlanCalFinishdate = WritePlanCalFinishdate & "	    CalFinishdate" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,document." & sFormName & "(""" & sDurName & """).value,dtbegin,dtend,""" & sDateToControlName & """,document." & sFormName & "(""" & sWorkUguidName & """).value,document." & sFormName & "(""" & sTaskTypeName & """).value,""P"");" & vbNewLine
            WritePlanCalFinishdate = WritePlanCalFinishdate & " else " & vbNewLine
            WritePlanCalFinishdate = WritePlanCalFinishdate & "	    CalFinishdate" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,document." & sFormName & "(""" & sDurName & """).value,dtbegin,dtend,""" & sDateToControlName & """,document." & sFormName & "(""" & sWorkUguidName & """).value,document." & sFormName & "(""" & sTaskTypeName & """).value,"""");" & vbNewLine
        Else
            ' Without state, sTaskTypeName and sStateName are ignored. The task type is fixed to
            ' "REQR" and the state to "P".
            WritePlanCalFinishdate = WritePlanCalFinishdate & "	    CalFinishdate" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,document." & sFormName & "(""" & sDurName & """).value,dtbegin,dtend,""" & sDateToControlName & """,document." & sFormName & "(""" & sWorkUguidName & """).value,""REQR"",""P"");" & vbNewLine
        End If
        WritePlanCalFinishdate = WritePlanCalFinishdate & "}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "catch(e){}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "}" & vbNewLine
        WritePlanCalFinishdate = WritePlanCalFinishdate & "</SCRIPT>" & vbNewLine
    End Function
    ''' <summary>
    ''' sdeflang is passed to every resource and collection lookup. A code that matches no case,
    ''' including an empty one, comes back unchanged and without the font wrapper.
    ''' </summary>
    Public Function OutputWorkSate(ByVal cState, Optional ByVal sdeflang = "")
        Select Case cState
            Case "P"
                cState = "<font color=red>" & GetRes("pub_res", "ptWORK_STATE1", sdeflang) & "</font>"
            ' Several codes share one label. N and Z both show ptWORK_STATE2, and the six codes Y,
            ' M, R, O, T and A all show gsPASS.
            Case "N", "Z"
                cState = "<font color=red>" & GetRes("pub_res", "ptWORK_STATE2", sdeflang) & "</font>"
            Case "Y", "M", "R", "O", "T", "A"
                cState = "<font color=red>" & GetRes("pub_res", "gsPASS", sdeflang) & "</font>"
            Case "V"
                ' V and C are looked up by their own letter in the pBUGRSTATE collection.
                cState = "<font color=red>" & GetCollInfo("pBUGRSTATE", "V", sdeflang) & "</font>"
            Case "C"
                cState = "<font color=red>" & GetCollInfo("pBUGRSTATE", "C", sdeflang) & "</font>"
            Case "L", "G", "F", "S"
                ' L, G, F and S use the code itself as the key into pREQRSTATE, so a new letter
                ' added to this case needs a matching collection entry.
                cState = "<font color=red>" & GetCollInfo("pREQRSTATE", cState, sdeflang) & "</font>"
            Case "W"
                cState = "<font color=red>" & GetRes("pub_res", "gsNOPASS", sdeflang) & "</font>"
        End Select

        ' For example, "P" returns the ptWORK_STATE1 text inside a red font tag, while "X" returns
        ' just "X".
        OutputWorkSate = cState
    End Function


End Class
