' Renders a read-only lookup field that shows the code of a record chosen by its stored GUID. The
' control array supplies the field name, a type picking one of four tables with matching search
' and detail pages, the GUID, an input flag and two style strings. The GUID is looked up to get
' the shown code. Then a visible read-only box, a hidden input holding the GUID and per-field
' JavaScript functions suffixed with the field name are emitted. WEBuildCheckScript is called with
' the same array before the markup is returned.
Partial Public Class EditPage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' aControl(0) is the form field name: it names the hidden GUID input directly and, with "1"
    ''' appended, the visible box, so every emitted script finds both elements by that name.
    ''' </summary>
    Public Function WEShowUSelect(ByRef aControl) 'username
        Dim sValue = aControl(0)
        Dim rs, sReturnURL, sDetailURL, sHtml, sType, sSQL, sConn, sCodeName, UsernameName, UsernameCode, UsernameFrom, UsernameTo
        ' The type is upper-cased, so the match ignores case. Any type other than the four leaves
        ' the URLs and the displayed code unassigned.
        sType = UCase(aControl(3))
        UsernameCode = aControl(giWEValue)
        UsernameFrom = aControl(giWECanInput)
        UsernameName = aControl(8)
        UsernameTo = aControl(giWEValue2)
        Select Case sType
            Case "BUGR"
                ' The search page receives the form name, the hidden field name as tvalue and the
                ' display box name as ttitle.
                sReturnURL = gsWEPathRoot & "pprm/bugr_search.aspx?" & getLastPCdUrl() & "&tform=" & gsWEFormName & "&tvalue=" & sValue & "&ttitle=" & sValue & "1"
                ' The detail URL ends with its key parameter so the client script can append the
                ' current GUID.
                sDetailURL = gsWEPathRoot & "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&bguid="
                ' Single quotes in the GUID are doubled before being embedded, and concatenating
                ' "" turns a Nothing GUID into an empty string.
                sSQL = "select bugrcd from bugr where gguid='" & Replace(UsernameCode & "", "'", "''") & "'"
                sConn = ""
                Database.OpenDbRst(sConn, sSQL, rs, False)
                ' With no matching row the box shows nothing, while the hidden input still carries
                ' the GUID.
                If rs.EOF Then
                    sCodeName = ""
                Else
                    sCodeName = rs("bugrcd").Value.ToString
                End If
                rs = Nothing
            Case "CHKR"
                sReturnURL = gsWEPathRoot & "pprm/chkr_search.aspx?" & getLastPCdUrl() & "&tform=" & gsWEFormName & "&tvalue=" & sValue & "&ttitle=" & sValue & "1"
                sDetailURL = gsWEPathRoot & "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&cguid="
                sSQL = "select chkrcd from chkr where gguid='" & Replace(UsernameCode & "", "'", "''") & "'"
                sConn = ""
                Database.OpenDbRst(sConn, sSQL, rs, False)
                If rs.EOF Then
                    sCodeName = ""
                Else
                    sCodeName = rs("chkrcd").Value.ToString
                End If
                rs = Nothing
            Case "REQR"
                sReturnURL = gsWEPathRoot & "pprm/reqr_search.aspx?" & getLastPCdUrl() & "&tform=" & gsWEFormName & "&tvalue=" & sValue & "&ttitle=" & sValue & "1"
                sDetailURL = gsWEPathRoot & "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                sSQL = "select reqrcd from reqr where gguid='" & Replace(UsernameCode & "", "'", "''") & "'"
                sConn = ""
                Database.OpenDbRst(sConn, sSQL, rs, False)
                If rs.EOF Then
                    sCodeName = ""
                Else
                    sCodeName = rs("reqrcd").Value.ToString
                End If
                rs = Nothing
            Case "CUST"
                sReturnURL = gsWEPathRoot & "pcrm/cust_search.aspx?" & getLastPCdUrl() & "&tform=" & gsWEFormName & "&tvalue=" & sValue & "&ttitle=" & sValue & "1"
                sDetailURL = gsWEPathRoot & "pcrm/cust_detail_frame.aspx?" & getLastPCdUrl() & "&cguid="
                sSQL = "select custcd from cust where gguid='" & Replace(UsernameCode & "", "'", "''") & "'"
                sConn = ""
                Database.OpenDbRst(sConn, sSQL, rs, False)
                If rs.EOF Then
                    sCodeName = ""
                Else
                    sCodeName = rs("custcd").Value.ToString
                End If
                rs = Nothing
        End Select
        sHtml = ""
        ' The input flag picks the style source: when true, aControl(8) is used, otherwise the
        ' giWEValue2 entry. With gbWEAddUDF set, an empty style defaults to 70px or 120px wide.
        If UsernameFrom Then
            If gbWEAddUDF And UsernameName = "" Then UsernameName = "width:70px"

            sHtml = sHtml & "<input class=""read"" readonly name=""" & sValue & "1"" id=""" & sValue & "1"" style=""text-decoration:underline;" & UsernameName & """ value=""" & SInputEnc(sCodeName) & """ onclick=""WEshowdetail" & sValue & "('" & sDetailURL & "');"" onmousemove=""WESetCursor" & sValue & "();"">" & vbCrLf
        Else
            If gbWEAddUDF And UsernameTo = "" Then UsernameTo = "width:120px"

            sHtml = sHtml & "<input class=""read"" readonly name=""" & sValue & "1"" id=""" & sValue & "1"" style=""text-decoration:underline;" & UsernameTo & """ value=""" & SInputEnc(sCodeName) & """ onclick=""WEshowdetail" & sValue & "('" & sDetailURL & "');"" onmousemove=""WESetCursor" & sValue & "();"">" & vbCrLf
        End If
        ' Only this hidden input holds the GUID; the visible box is for display.
        sHtml = sHtml & "<input type=""hidden"" name=""" & sValue & """ id=""" & sValue & """ value=""" & SInputEnc(UsernameCode) & """>" & vbCrLf
        ' The search and clear buttons, and the Clear script they call, are emitted only when the
        ' input flag is true. Otherwise this markup offers no way to change the value.
        If UsernameFrom Then
            sHtml = sHtml & "<img style=""cursor:hand;"" alt=""" & getRes("pman_res", "msg_select") & """ border=""0"" onclick=""openwin('" & sReturnURL & "&flag=1','','880','600')"" src=""" & gsWEPathRoot & "images/test_search.gif"" WIDTH=""22"">"
            sHtml = sHtml & "<img border=""0"" style=""cursor:hand;"" src=""" & gsWEPathRoot & "images/clear.gif"" onclick=""Clear" & sValue & "()"" alt=""" & getRes("pub_res", "gsBTN_CLEAR") & """ WIDTH=""22"">"
            sHtml = sHtml & "<script language=javascript>" & vbCrLf
            sHtml = sHtml & "function Clear" & sValue & "()" & vbCrLf
            sHtml = sHtml & "{" & vbCrLf
            sHtml = sHtml & "try{" & vbCrLf
            ' Clearing empties both the display box and the hidden GUID, so they stay consistent.
            sHtml = sHtml & "	document." & gsWEFormName & "." & sValue & "1.value="""";" & vbCrLf
            sHtml = sHtml & "	document." & gsWEFormName & "." & sValue & ".value="""";" & vbCrLf
            sHtml = sHtml & "}catch(e){}" & vbCrLf
            sHtml = sHtml & "}" & vbCrLf
            sHtml = sHtml & "</script>" & vbCrLf
        End If
        sHtml = sHtml & "<script language=javascript>" & vbCrLf
        sHtml = sHtml & "function WEshowdetail" & sValue & "(sDetailURL) {" & vbCrLf
        sHtml = sHtml & "	try{" & vbCrLf
        ' The detail window opens only when a GUID is present, with that GUID appended to the
        ' detail URL.
        sHtml = sHtml & "	if(document." & gsWEFormName & "." & sValue & ".value!='')" & vbCrLf
        sHtml = sHtml & "		openwin(sDetailURL + document." & gsWEFormName & "." & sValue & ".value,'" & sValue & "Detail','880','600');" & vbCrLf
        sHtml = sHtml & "	}catch(e){}" & vbCrLf
        sHtml = sHtml & "}" & vbCrLf

        sHtml = sHtml & "function WESetCursor" & sValue & "(){" & vbCrLf
        sHtml = sHtml & "	try{" & vbCrLf
        ' The hand cursor appears only when a GUID is present, matching when a click would open
        ' the detail page.
        sHtml = sHtml & "	if(document." & gsWEFormName & "." & sValue & ".value=='')" & vbCrLf
        sHtml = sHtml & "		document." & gsWEFormName & "." & sValue & "1.style.cursor='default';" & vbCrLf
        sHtml = sHtml & "	else" & vbCrLf
        sHtml = sHtml & "		document." & gsWEFormName & "." & sValue & "1.style.cursor='hand';" & vbCrLf
        sHtml = sHtml & "	}catch(e){}" & vbCrLf
        sHtml = sHtml & "}" & vbCrLf
        sHtml = sHtml & "</script>" & vbCrLf
        ' The return value of WEBuildCheckScript is not used here.
        WEBuildCheckScript(aControl)
        WEShowUSelect = sHtml
    End Function

End Class
