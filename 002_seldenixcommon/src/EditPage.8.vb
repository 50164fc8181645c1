' Renders the state field of an edit form as HTML: an icon for the current state, plus a hidden
' input, a before-and-after pair of icons, or a draggable popup where the user picks a new state,
' writes a memo and posts the form. WEShowState reads the control's descriptor array and page-wide
' flags (add mode, pending action, form name, path root) to choose among these outputs. The
' popup's client script suffixes every element id, variable and function name with the field id.
' EncodeStateScriptValue escapes the current value for the script's string comparisons. Outside
' add mode, WEBuildCheckScript is then called with the same descriptor.
Imports System.Web.UI
Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the markup by appending to the function's own return value. It returns an empty
    ''' string in add mode, before any markup or WEBuildCheckScript call.
    ''' </summary>
    Function WEShowState(ByRef aControl) As Object
        Dim lsInfo As String = ""
        ' The colon tip is only used in the popup's new-state label, so it has no effect on the
        ' other two outputs.
        If gbWEShowColonTip Then
            lsInfo = getRes("pub_res", "gsColonTip")
        End If
        ' Index 0 becomes the suffix for every generated id and script name, so two state fields
        ' on one page get separate popups and drag variables.
        Dim liFieldId = aControl(0)
        Dim lsCollType = UCase(aControl(3))
        Dim lsFieldId
        Dim lsRes
        Dim lsValue
        Dim lsValue2
        Dim liType
        Dim lsUDFW

        ' The value at giWEValue is the current state code. It drives the icon file name, the
        ' selected option and the "unchanged" check. A value2 of "Y" turns on the change popup.
        lsValue = aControl(giWEValue)
        liType = aControl(giWECanInput)
        lsUDFW = aControl(8)
        lsValue2 = aControl(giWEValue2)
        WEShowState = ""
        If gbWEAdd Then
            Exit Function
        End If
        'state_
        WEShowState = ""
        ' Pairs the collection type with the state field passed to getCollInfo and
        ' getCollListHtmlOptions, and with the action code posted on a change. For any other type,
        ' both variables stay unassigned.
        Select Case lsCollType
            Case "BUGR"
                lsFieldId = "pBUGRSTATE"
                lsRes = "B_CHANGE"
            Case "CHKR"
                lsFieldId = "pCHKRSTATE"
                lsRes = "C_CHANGE"
            Case "REQR"
                lsFieldId = "pREQRSTATE"
                lsRes = "R_CHANGE"
            Case "WORK"
                lsFieldId = "pWORKSTATE"
                lsRes = "W_CHANGE"
            Case "ESTIMATE"
                lsFieldId = "PROAPPLYSTATE"
                lsRes = "E_CHANGE"
            Case "PROJ_STATE"
                lsFieldId = "PROJ_STATE_STATE"
                lsRes = "P_CHANGE"
        End Select
        If gbWEAddUDF And lsUDFW = "" Then lsUDFW = "width:120px"
        ' With value2 "Y" and no pending action, the output is the icon, a link that opens the
        ' popup, the popup itself and its script.
        If lsValue2 = "Y" And gsWEAction = "" Then
            ' The icon path lowercases the state code, so a value of "A" gives images/state_a.gif.
            ' The title text comes from getCollInfo for the mapped state field.
            WEShowState = WEShowState & "<img src=""" & gsWEPathRoot & "images/state_" & System.Web.HttpUtility.HtmlEncode(LCase(lsValue)) & ".gif"" title=""" & getCollInfo(lsFieldId, lsValue, "") & """>" & vbCrLf
            WEShowState = WEShowState & "<a href=""#"" Onclick=""return Remark_Dsp" & liFieldId & "();"">" & vbCrLf
            WEShowState = WEShowState & "<SPAN  name=label" & liFieldId & " id=label" & liFieldId & " style=""FONT-SIZE: 10.5pt; FONT-FAMILY: Webdings"" title="""">6</SPAN></a>" & vbCrLf
            ' The popup div starts hidden and absolutely placed. Losing focus hides it again
            ' through Remark_Ndsp.
            WEShowState = WEShowState & "<div id=""dsp1" & liFieldId & """ name=""dsp1" & liFieldId & """" & vbCrLf
            WEShowState = WEShowState & "	style=""display:'none';HEIGHT:200px;LEFT:330px;TOP:150px;POSITION:absolute;WIDTH:200px""" & vbCrLf
            WEShowState = WEShowState & "	onblur=""Remark_Ndsp" & liFieldId & "();"">" & vbCrLf
            WEShowState = WEShowState & "	<table border=0 class=tb1 borderColor=#000000 borderColorDark=#ffffff borderColorLight=#000080>" & vbCrLf
            WEShowState = WEShowState & "		<tr>" & vbCrLf
            WEShowState = WEShowState & "			<td colspan=2 align=center class=tdtitle style=""cursor:move"" onmousedown=""initializedragie" & liFieldId & "();"">" & vbCrLf
            WEShowState = WEShowState & "				" & getRes("infolist_res", "BUGRACTION_B_CHANGE") & "</td>" & vbCrLf
            WEShowState = WEShowState & "		</tr>" & vbCrLf
            WEShowState = WEShowState & "		<tr>" & vbCrLf
            WEShowState = WEShowState & "			<td>" & vbCrLf
            WEShowState = WEShowState & "				" & getRes("ptest_res", "ptALL_NEW_STATE") & lsInfo & "<font color=red>*</font>" & vbCrLf
            WEShowState = WEShowState & "			</td>" & vbCrLf
            WEShowState = WEShowState & "			<td>" & vbCrLf
            ' The select takes the field id itself as its name, so the new state posts under the
            ' same name as the hidden input rendered in the read-only branch.
            WEShowState = WEShowState & "				<select name=""" & liFieldId & """ id=""" & liFieldId & """ class=""input"">" & vbCrLf
            WEShowState = WEShowState & "" & getCollListHtmlOptions(lsFieldId, lsValue, "", True) & vbCrLf
            WEShowState = WEShowState & "				</select>" & vbCrLf
            WEShowState = WEShowState & "			</td>" & vbCrLf
            WEShowState = WEShowState & "		</tr>" & vbCrLf
            WEShowState = WEShowState & "		<tr>" & vbCrLf
            WEShowState = WEShowState & "			<td colspan=2><textarea name=Memo" & liFieldId & " id=Memo" & liFieldId & " cols=20 rows=5></textarea></td>" & vbCrLf
            WEShowState = WEShowState & "		</tr>" & vbCrLf
            WEShowState = WEShowState & "		<tr>" & vbCrLf
            WEShowState = WEShowState & "			<td align=center  colspan=2><input type=button class=""btn"" value=""" & getRes("pub_res", "gsBTN_CONF") & """" & vbCrLf
            WEShowState = WEShowState & "				 onclick=""Remark_Sdsp" & liFieldId & "();"">" & vbCrLf
            WEShowState = WEShowState & "					&nbsp;&nbsp;<input type=button class=""btn"" value=""" & getRes("pub_res", "gsBTN_CLOSE") & """" & vbCrLf
            WEShowState = WEShowState & "					 onclick=""Remark_Ndsp" & liFieldId & "();""></td>" & vbCrLf
            WEShowState = WEShowState & "		</tr>" & vbCrLf
            WEShowState = WEShowState & "	</table>" & vbCrLf
            WEShowState = WEShowState & "</div>" & vbCrLf
            WEShowState = WEShowState & "<script language=""javascript"">" & vbCrLf
            WEShowState = WEShowState & "var dragapproved" & liFieldId & "=false;" & vbCrLf
            WEShowState = WEShowState & "var	iex" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "var	iey" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "var	tempx" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "var	tempy" & liFieldId & ";" & vbCrLf
            ' Moves the popup by the mouse's offset from where the drag started. For example, with
            ' pixelLeft 330 at mouse-down and clientX going from 400 to 450, the new pixelLeft is
            ' 330 + 450 - 400 = 380.
            WEShowState = WEShowState & "function drag_dropie" & liFieldId & "()" & vbCrLf
            WEShowState = WEShowState & "{" & vbCrLf
            WEShowState = WEShowState & "	try{" & vbCrLf
            WEShowState = WEShowState & "		if (dragapproved" & liFieldId & "==true)" & vbCrLf
            WEShowState = WEShowState & "		{" & vbCrLf
            WEShowState = WEShowState & "			document.all.dsp1" & liFieldId & ".style.pixelLeft=tempx" & liFieldId & "+event.clientX-iex" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "			document.all.dsp1" & liFieldId & ".style.pixelTop=tempy" & liFieldId & "+event.clientY-iey" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "			return false;" & vbCrLf
            WEShowState = WEShowState & "		}" & vbCrLf
            WEShowState = WEShowState & "	}catch(e){}" & vbCrLf
            WEShowState = WEShowState & "}" & vbCrLf
            ' Dragging starts from the title cell. It records the start coordinates and routes
            ' document mouse moves to the drag function.
            WEShowState = WEShowState & "function initializedragie" & liFieldId & "()" & vbCrLf
            WEShowState = WEShowState & "{" & vbCrLf
            WEShowState = WEShowState & "	try{" & vbCrLf
            WEShowState = WEShowState & "		iex" & liFieldId & "=event.clientX;" & vbCrLf
            WEShowState = WEShowState & "		iey" & liFieldId & "=event.clientY;" & vbCrLf
            WEShowState = WEShowState & "		tempx" & liFieldId & "=dsp1" & liFieldId & ".style.pixelLeft;" & vbCrLf
            WEShowState = WEShowState & "		tempy" & liFieldId & "=dsp1" & liFieldId & ".style.pixelTop;" & vbCrLf
            WEShowState = WEShowState & "		dragapproved" & liFieldId & "=true;" & vbCrLf
            WEShowState = WEShowState & "		document.onmousemove=drag_dropie" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "	}catch(e){}" & vbCrLf
            WEShowState = WEShowState & "}" & vbCrLf
            ' These document-level handlers are reassigned by every field rendered in this branch,
            ' so the last such field's handlers are the ones in effect. Mouse-up ends the drag,
            ' and mouse-down may close the popup.
            WEShowState = WEShowState & "try{" & vbCrLf
            WEShowState = WEShowState & "	if (document.all)" & vbCrLf
            WEShowState = WEShowState & "	{" & vbCrLf
            WEShowState = WEShowState & "		document.onmouseup=new Function(""dragapproved" & liFieldId & "=false"");" & vbCrLf
            WEShowState = WEShowState & "		document.onmousedown=HideMemo" & liFieldId & ";" & vbCrLf
            WEShowState = WEShowState & "	}" & vbCrLf
            WEShowState = WEShowState & "}catch(e){}" & vbCrLf
            ' Walks up from the clicked element and returns as soon as a parent has the popup's
            ' id. Otherwise the click counts as outside, and the popup is hidden.
            WEShowState = WEShowState & "function HideMemo" & liFieldId & "()" & vbCrLf
            WEShowState = WEShowState & "{" & vbCrLf
            WEShowState = WEShowState & "	try{" & vbCrLf
            WEShowState = WEShowState & "		var flag=false;" & vbCrLf
            WEShowState = WEShowState & "		var o;" & vbCrLf
            WEShowState = WEShowState & "		o=event.srcElement;" & vbCrLf
            WEShowState = WEShowState & "		while((o!=null) && (o.tagName!='BODY'))" & vbCrLf
            WEShowState = WEShowState & "		{" & vbCrLf
            WEShowState = WEShowState & "			if(o.parentElement!=null)" & vbCrLf
            WEShowState = WEShowState & "				if(o.parentElement.id=='dsp1" & liFieldId & "')return;" & vbCrLf
            WEShowState = WEShowState & "			o=o.parentElement;" & vbCrLf
            WEShowState = WEShowState & "		}" & vbCrLf
            WEShowState = WEShowState & "		Remark_Ndsp" & liFieldId & "();" & vbCrLf
            WEShowState = WEShowState & "	}catch(e){}" & vbCrLf
            WEShowState = WEShowState & "}" & vbCrLf
            ' Shows the popup 10 pixels to the right of the click, offset by the page scroll, and
            ' focuses the state select.
            WEShowState = WEShowState & "function Remark_Dsp" & liFieldId & "()" & vbCrLf
            WEShowState = WEShowState & "{" & vbCrLf
            WEShowState = WEShowState & "	try{" & vbCrLf
            WEShowState = WEShowState & "		dsp1" & liFieldId & ".style.display = """";" & vbCrLf
            WEShowState = WEShowState & "		dsp1" & liFieldId & ".style.left= document.body.scrollLeft + window.event.x + 10;" & vbCrLf
            WEShowState = WEShowState & "		dsp1" & liFieldId & ".style.top= document.body.scrollTop + window.event.y;" & vbCrLf
            WEShowState = WEShowState & "		document." & gsWEFormName & "." & liFieldId & ".focus();" & vbCrLf
            WEShowState = WEShowState & "		return false;" & vbCrLf
            WEShowState = WEShowState & "	}catch(e){}" & vbCrLf
            WEShowState = WEShowState & "}" & vbCrLf
            WEShowState = WEShowState & "function Remark_Ndsp" & liFieldId & "()" & vbCrLf
            WEShowState = WEShowState & "{" & vbCrLf
            WEShowState = WEShowState & "	try{" & vbCrLf
            WEShowState = WEShowState & "		dsp1" & liFieldId & ".style.display = 'none';" & vbCrLf
            WEShowState = WEShowState & "	}catch(e){}" & vbCrLf
            WEShowState = WEShowState & "}" & vbCrLf
            ' The confirm button checks three things in order: a state is chosen, it differs from
            ' the current one, and the memo is not empty. Each failure alerts, focuses the
            ' offending control and stops.
            WEShowState = WEShowState & "function Remark_Sdsp" & liFieldId & "()" & vbCrLf
            WEShowState = WEShowState & "{" & vbCrLf
            WEShowState = WEShowState & "	try{" & vbCrLf
            WEShowState = WEShowState & "		if(document." & gsWEFormName & "." & liFieldId & ".value=="""")" & vbCrLf
            WEShowState = WEShowState & "		{" & vbCrLf
            WEShowState = WEShowState & "			alert(""[" & getRes("ptest_res", "ptALL_NEW_STATE") & "]\n" & getRes("pman_res", "msg_nonull") & """);" & vbCrLf
            WEShowState = WEShowState & "			document." & gsWEFormName & "." & liFieldId & ".focus();" & vbCrLf
            WEShowState = WEShowState & "			return;" & vbCrLf
            WEShowState = WEShowState & "		}" & vbCrLf
            ' The current value is embedded through EncodeStateScriptValue, so quotes or angle
            ' brackets in it cannot end the string literal or the script block.
            WEShowState = WEShowState & "		if(document." & gsWEFormName & "." & liFieldId & ".value==""" & EncodeStateScriptValue(lsValue) & """)" & vbCrLf
            WEShowState = WEShowState & "		{" & vbCrLf
            WEShowState = WEShowState & "			alert(""" & getRes("ptest_res", "pt_STATE_NOT_CHANGE") & """);"
            WEShowState = WEShowState & "			document." & gsWEFormName & "." & liFieldId & ".focus();" & vbCrLf
            WEShowState = WEShowState & "			return;" & vbCrLf
            WEShowState = WEShowState & "		}" & vbCrLf
            WEShowState = WEShowState & "		if(document." & gsWEFormName & ".Memo" & liFieldId & ".value=="""")" & vbCrLf
            WEShowState = WEShowState & "		{" & vbCrLf
            WEShowState = WEShowState & "			alert(""[" & getRes("infolist_res", "BUGRACTION_B_CHANGE") & "-" & getRes("pdaily_res", "msMEMO") & "]\n" & getRes("pman_res", "msg_nonull") & """);" & vbCrLf
            WEShowState = WEShowState & "			document." & gsWEFormName & ".Memo" & liFieldId & ".focus();" & vbCrLf
            WEShowState = WEShowState & "			return;" & vbCrLf
            WEShowState = WEShowState & "		}" & vbCrLf
            WEShowState = WEShowState & "		if(document." & gsWEFormName & "." & liFieldId & ".value!=""" & EncodeStateScriptValue(lsValue) & """)" & vbCrLf
            WEShowState = WEShowState & "		{" & vbCrLf
            ' On a valid change it sets the form's acttype and act fields, which must already
            ' exist in the form, and then submits. The act value is the code chosen from the
            ' collection type.
            WEShowState = WEShowState & "			document." & gsWEFormName & ".acttype.value='CHANGESTATE';" & vbCrLf
            WEShowState = WEShowState & "			document." & gsWEFormName & ".act.value='" & lsRes & "';" & vbCrLf
            WEShowState = WEShowState & "			document." & gsWEFormName & ".submit();" & vbCrLf
            WEShowState = WEShowState & "		}" & vbCrLf
            WEShowState = WEShowState & "	}catch(e){}" & vbCrLf
            WEShowState = WEShowState & "}" & vbCrLf
            WEShowState = WEShowState & "</script>" & vbCrLf
        ElseIf lsValue2 <> "Y" And gsWEAction = "" Then
            WEShowState = WEShowState & "<img src=""" & gsWEPathRoot & "images/state_" & System.Web.HttpUtility.HtmlEncode(LCase(lsValue)) & ".gif"" title=""" & getCollInfo(lsFieldId, lsValue, "") & """><input type=hidden name=""" & liFieldId & """ id=""" & liFieldId & """ value=""" & System.Web.HttpUtility.HtmlEncode("" & lsValue) & """>" & vbCrLf
        ElseIf gsWEAction <> "" Then
            WEShowState = WEShowState & "<img src=""" & gsWEPathRoot & "images/state_" & System.Web.HttpUtility.HtmlEncode(LCase(lsValue)) & ".gif"" title=""" & getCollInfo(lsFieldId, lsValue, "") & """><input type=hidden name=""" & liFieldId & """ id=""" & liFieldId & """ value=""" & System.Web.HttpUtility.HtmlEncode("" & lsValue) & """>&nbsp;=&gt;&nbsp;"
            ' For an action containing "EDITP", the target icon repeats the current state.
            ' Otherwise the last character of the action string is taken as the target state code,
            ' so an action ending in "C" shows images/state_c.gif.
            If InStr(gsWEAction, "EDITP") > 0 Then
                WEShowState = WEShowState & "<img src=""" & gsWEPathRoot & "images/state_" & System.Web.HttpUtility.HtmlEncode(LCase(lsValue)) & ".gif"" title=""" & getCollInfo(lsFieldId, lsValue, "") & """>" & vbCrLf
            Else
                WEShowState = WEShowState & "<img src=""" & gsWEPathRoot & "images/state_" & System.Web.HttpUtility.HtmlEncode(LCase(Right(gsWEAction, 1))) & ".gif"" title=""" & getCollInfo(lsFieldId, Right(gsWEAction, 1), "") & """>" & vbCrLf
            End If
        End If
        ' This runs for all three outputs but not in add mode, which exits before it. Its result
        ' is not added to the returned markup.
        WEBuildCheckScript(aControl)
    End Function

    ''' <summary>
    ''' Prepares a value for a double-quoted JavaScript string inside an HTML script block. Nothing
    ''' becomes an empty string through the concatenation.
    ''' </summary>
    Private Function EncodeStateScriptValue(ByVal aValue As Object) As String
        Dim lsText As String = "" & aValue
        ' Backslashes are doubled first so the escapes added afterwards are not doubled again. For
        ' example, a"b<c becomes a\"b\x3cc, and a line break becomes \r\n as text.
        Return lsText.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'").Replace("<", "\x3c").Replace(">", "\x3e").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function
End Class
