' Builds the HTML for one frame of a page that browses and edits rows of the sys_resource table,
' choosing the frame from the "frame" query parameter. With no frame given it returns a frameset
' that loads this same page three times, as the left, list and data frames. The left frame shows
' per-group row counts with action buttons, the list frame builds a filtered query from its own
' GET search fields, and the data frame shows one row for editing and applies a posted add or
' delete first. Every query goes through searchData into the shared objRst, so each block must
' finish reading objRst before the next searchData call replaces its contents. The arrays arrRES,
' arrMD and arrNAME are walked in step by the same index.
Imports seldenix.common.utils
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class resbuild
    Inherits System.Web.UI.Page

#Region " HTML "
    ''' <summary>
    ''' Returns the markup as a string and writes nothing itself; an unrecognised frame value yields
    ''' an empty string.
    ''' </summary>
    Public Function generateHTML()
        Dim i
        ' Appending "" turns a missing parameter into an empty string, so a bare request reaches
        ' Case "" and gets the frameset.
        Dim strframe = Request.QueryString("frame") & ""
        Dim strHTML = ""
        Dim strSQL = ""

        ' Lower-casing makes the frame names match in any letter case, for example "FList" selects
        ' the list frame.
        Select Case LCase(strframe)
            Case ""
                ' Left column is 110 pixels wide; the right column is split into the list on top
                ' and a 170-pixel data frame below. Each frame's target attribute names the frame
                ' it loads into next: left into list, list into data.
                strHTML = strHTML & "<FRAMESET border=false frameSpacing=0 cols=""110,*"">" & vbCrLf
                strHTML = strHTML & vbTab & "<FRAME name=""leftframe"" marginWidth=0 marginHeight=0 src=""resbuild.aspx?frame=fleft"" scrolling=auto target=""listframe"">" & vbCrLf
                strHTML = strHTML & vbTab & "<FRAMESET name=FormMain rows=""*,170"">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<FRAME name=""listframe"" marginWidth=0 marginHeight=0 src=""resbuild.aspx?frame=flist"" scrolling=auto target=""dataframe"">" & vbCrLf
                ' No resgroup or rescode is passed here, so the fdata branch renders the edit form
                ' with empty inputs.
                strHTML = strHTML & vbTab & vbTab & "<FRAME name=""dataframe"" marginWidth=0 marginHeight=0 src=""resbuild.aspx?frame=fdata&act=add"" scrolling=auto>" & vbCrLf
                strHTML = strHTML & vbTab & "</FRAMESET>" & vbCrLf
                strHTML = strHTML & "</FRAMESET>" & vbCrLf

            Case "fleft"
                ' One row per resgroup with the number of its rows, rendered by GetTableHtml2 with
                ' the left-frame headers and fields.
                strSQL = "select resgroup,count(*) as rescount from sys_resource group by resgroup order by resgroup"
                searchData(objRst, strSQL)
                strHTML = strHTML & "<table width=""100%"">" & vbCrLf
                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & GetTableHtml2(1, objRst, "objRst", arrLeftTableHeader2, arrLeftTableFields2, "", "", False)
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf

                ' This second query replaces objRst, so the group grid above must already be
                ' built. After it objRst holds one row whose rescount is read twice below.
                strSQL = "select count(*) as rescount from sys_resource"
                searchData(objRst, strSQL)
                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                ' giTR is written as the first figure and the total resource count as the second,
                ' both in the tooltip and in the visible text.
                strHTML = strHTML & vbTab & vbTab & "<td title=""Resource Group's Count is " & giTR & ",Resource's Count is " & objRst("rescount").value.tostring & """>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & vbTab & "Total: (<font color=red>" & giTR & "</font>)(<font color=red>" & objRst("rescount").value.tostring & "</font>)" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                strHTML = strHTML & "</table>" & vbCrLf
                ' The form and body are closed here although they are opened later in strHTMLBtn,
                ' because that block is placed in front of this text.
                strHTML = strHTML & "</form>" & vbCrLf
                strHTML = strHTML & "</body>" & vbCrLf

                Dim strHTMLBtn
                ' strHTMLBtn starts unassigned; concatenating to it gives just the appended text.
                strHTMLBtn = strHTMLBtn & "<body topmargin=0>" & vbCrLf
                strHTMLBtn = strHTMLBtn & "<form method=""get"" action=""resbuild.aspx?frame=fleft"" name=leftform id=leftform>"
                strHTMLBtn = strHTMLBtn & "<table align=""center""><tr><td><input type=button class=""btn"" value=""Refresh"" onclick=""refresh_res();"" id=button1 name=button1></td></tr>" & vbCrLf
                strHTMLBtn = strHTMLBtn & "<tr><td><input type=button class=""btn"" value=""Cache Update"" onclick=""cache_update();"" id=button1 name=button1></td></tr>" & vbCrLf
                ' The session flag decides the third button: when set it shows UnDebug and calls
                ' debug(false), otherwise Debug and debug(true), so the button always offers the
                ' opposite of the current state.
                If getSessionInfo("DEBUG", "RESOURCE") Then
                    strHTMLBtn = strHTMLBtn & "<tr><td><input type=button class=""btn"" value=""UnDebug"" onclick=""debug(false);"" id=button1 name=button1></td></tr></table>" & vbCrLf
                Else
                    strHTMLBtn = strHTMLBtn & "<tr><td><input type=button class=""btn"" value=""Debug"" onclick=""debug(true);"" id=button1 name=button1></td></tr></table>" & vbCrLf
                End If
                ' Prepending puts the opening body and form tags, and the buttons, before the
                ' table built above.
                strHTML = strHTMLBtn & strHTML


            Case "flist"
                ' Builds the extra select columns, each prefixed by a comma so it follows rescode
                ' directly. For arrRES = {x, y} and arrMD = {mx, my} the text becomes
                ' ",x,mx,y,my". arrMD is read at every index of arrRES.
                For i = 0 To UBound(arrRES)
                    strSQL = strSQL & "," & arrRES(i) & "," & arrMD(i)
                Next

                Dim strCondition = ""
                ' Inside this case the test always holds, so the condition is always built.
                If LCase(strframe) = "flist" Then
                    ' "where 1=1" lets every filter below be appended as " and ..." without
                    ' checking whether it is the first.
                    strCondition = " where 1=1"
                    ' Single quotes are doubled so the value can be placed inside a quoted SQL
                    ' literal. The group must match exactly, while the code at 74 matches any
                    ' rescode containing the text.
                    Dim sRes = Replace(Request.QueryString("search_resgroup"), "'", "''")
                    If sRes <> "" Then
                        strCondition = strCondition & " and resgroup='" & sRes & "'"
                    End If
                    sRes = Replace(Request.QueryString("search_rescode"), "'", "''")
                    If sRes <> "" Then
                        strCondition = strCondition & " and rescode like '%" & sRes & "%'"
                    End If

                    Dim sLang = Replace(Request.QueryString("search_language"), "'", "''")
                    ' Appending "" turns a missing parameter into an empty string before Replace.
                    Dim sValue = Replace(Request.QueryString("language_value") & "", "'", "''")
                    ' With no language chosen each filter is an OR across all language columns;
                    ' with one chosen, the filters use only the column equal to sLang.
                    If sLang = "" Then
                        '查询空值
                        If Not Request.QueryString("search_null") = "" Then
                            ' For arrRES = {x, y} this adds " and (x is null or x = N'' or y is
                            ' null or y = N'')", so a row matches when any language column is null
                            ' or empty.
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrRES)
                                If i <> 0 Then strCondition = strCondition & " or "
                                strCondition = strCondition & arrRES(i) & " is null or " & arrRES(i) & " = N''"
                            Next
                            strCondition = strCondition & ")"
                        End If
                        '查询值
                        If sValue <> "" Then
                            ' A row matches when any language column contains the text, for
                            ' example "ab" gives " and (x like N'%ab%' or y like N'%ab%')". The N
                            ' prefix makes the literal Unicode.
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrRES)
                                If i <> 0 Then strCondition = strCondition & " or "
                                strCondition = strCondition & arrRES(i) & " like N'%" & sValue & "%'"
                            Next
                            strCondition = strCondition & ")"
                        End If
                        '查询时间下限
                        If (Request.QueryString("timefrom") & "") <> "" Then
                            ' A row passes when any arrMD column is at or after timefrom; the text
                            ' is compared as typed, in the format shown in the list header.
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrMD)
                                If i <> 0 Then strCondition = strCondition & " or "
                                strCondition = strCondition & arrMD(i) & " >= '" & Replace(Request.QueryString("timefrom"), "'", "''") & "'"
                            Next
                            strCondition = strCondition & ")"
                        End If
                        '查询时间上限
                        If (Request.QueryString("timeto") & "") <> "" Then
                            ' This is a separate group from the lower bound, so a row can meet
                            ' timefrom through one arrMD column and timeto through another.
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrMD)
                                If i <> 0 Then strCondition = strCondition & " or "
                                strCondition = strCondition & arrMD(i) & " <= '" & Replace(Request.QueryString("timeto"), "'", "''") & "'"
                            Next
                            strCondition = strCondition & ")"
                        End If
                    Else
                        '查询空值
                        If Not Request.QueryString("search_null") = "" Then
                            ' Only the column equal to sLang goes inside the parentheses, for
                            ' example sLang "y" gives " and (y is null or y = N'')".
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrRES)
                                If arrRES(i) = sLang Then
                                    strCondition = strCondition & arrRES(i) & " is null or " & arrRES(i) & " = N''"
                                End If
                            Next
                            strCondition = strCondition & ")"
                        End If
                        '查询值
                        If Not sValue = "" Then
                            ' A single like term needs no parentheses, giving for example " and y
                            ' like N'%ab%'".
                            For i = 0 To UBound(arrRES)
                                If arrRES(i) = sLang Then
                                    strCondition = strCondition & " and " & arrRES(i) & " like N'%" & sValue & "%'"
                                End If
                            Next
                        End If
                        '查询时间下限
                        If (Request.QueryString("timefrom") & "") <> "" Then
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrMD)
                                ' The time column is taken from arrMD at the index where arrRES
                                ' equals the chosen language.
                                If arrRES(i) = sLang Then
                                    strCondition = strCondition & arrMD(i) & " >= '" & Replace(Request.QueryString("timefrom"), "'", "''") & "'"
                                End If
                            Next
                            strCondition = strCondition & ")"
                        End If
                        '查询时间上限
                        If (Request.QueryString("timeto") & "") <> "" Then
                            strCondition = strCondition & " and ("
                            For i = 0 To UBound(arrMD)
                                If arrRES(i) = sLang Then
                                    strCondition = strCondition & arrMD(i) & " <= '" & Replace(Request.QueryString("timeto"), "'", "''") & "'"
                                End If
                            Next
                            strCondition = strCondition & ")"
                        End If
                    End If
                End If

                ' For example: "select resgroup,rescode,x,mx,y,my from sys_resource where 1=1 and
                ' resgroup='g' order by resgroup,rescode".
                strSQL = "select resgroup,rescode " & strSQL & " from sys_resource" & strCondition & " order by resgroup,rescode"
                searchData(objRst, strSQL)

                strHTML = strHTML & "<body onload=""window_onload();"">" & vbCrLf
                ' The finished SQL is emitted HTML-encoded in an HTML comment and in the title
                ' tooltip, so it can be seen from the page.
                strHTML = strHTML & "<!--" & vbCrLf & Server.HtmlEncode(strSQL) & vbCrLf & "-->" & vbCrLf
                strHTML = strHTML & "<div align=""center"" class=""title"" title=""" & Server.HtmlEncode(strSQL) & """>Resource List</div>" & vbCrLf
                strHTML = strHTML & "<table width=""98%"" border=""0"" cellspacing=""0"" cellpadding=""0"" align=""center"">" & vbCrLf
                ' The form submits by GET, so each filter field comes back as the query-string
                ' value read above. Browsers drop an action's own query string on a GET submit, so
                ' the hidden frame field is what keeps the request in this branch.
                strHTML = strHTML & vbTab & "<form method=""get"" action=""resbuild.aspx?frame=flist"" name=listform id=listform>" & vbCrLf
                strHTML = strHTML & vbTab & "<input type=hidden id=frame name=frame value=flist>"
                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>ResourceGroup</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>ResourceCode</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>Language</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>Value</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>Time [YYYY-MM-DD HH:MM:SS]</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>Is Null</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td>&nbsp;</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                ' Each search field is refilled, HTML-encoded, from the current query string so
                ' the filters persist across searches and page changes.
                strHTML = strHTML & vbTab & vbTab & "<td align=center><input maxlength=200  style=""WIDTH:100px"" id=search_resgroup name=search_resgroup value=""" & Server.HtmlEncode(Request.QueryString("search_resgroup")) & """></td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center><input maxlength=200 style=""WIDTH:100px"" id=search_rescode name=search_rescode value=""" & Server.HtmlEncode(Request.QueryString("search_rescode")) & """></td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<select style=""WIDTH:100px"" id=""search_language"" name=""search_language"">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<option value="""">All</option>" & vbCrLf
                ' Option values are the arrRES entries and labels the arrNAME entries at the same
                ' index; the one equal to the current search_language is marked selected.
                For i = 0 To UBound(arrRES)
                    If Request.QueryString("search_language") = arrRES(i) Then
                        strHTML = strHTML & vbTab & vbTab & "<option value=""" & arrRES(i) & """ selected>" & arrNAME(i) & "</option>" & vbCrLf
                    Else
                        strHTML = strHTML & vbTab & vbTab & "<option value=""" & arrRES(i) & """>" & arrNAME(i) & "</option>" & vbCrLf
                    End If
                Next
                strHTML = strHTML & vbTab & vbTab & "</select>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center><input maxlength=200  style=""WIDTH:100px"" id=language_value name=language_value value=""" & Server.HtmlEncode(Request.QueryString("language_value")) & """></td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center><input style=""WIDTH:120"" id=timefrom name=timefrom value=""" & Server.HtmlEncode(Request.QueryString("timefrom")) & """>"
                strHTML = strHTML & vbTab & vbTab & vbTab & "~ <input style=""WIDTH:120"" id=timeto name=timeto value=""" & Server.HtmlEncode(Request.QueryString("timeto")) & """>"
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=center><input type=checkbox id=search_null name=search_null "
                ' Any non-empty search_null value, as sent by a ticked box, re-ticks the checkbox.
                If Not Request.QueryString("search_null") & "" = "" Then
                    strHTML = strHTML & " checked "
                End If
                strHTML = strHTML & "></td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=""right"" width=""75"">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & vbTab & "<input type=submit class=""btn"" id=submit1 name=submit1 value=""Search"">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                strHTML = strHTML & "</table>" & vbCrLf
                strHTML = strHTML & "<table width=""98%"" border=""0"" cellspacing=""0"" cellpadding=""0"" align=""center"">" & vbCrLf
                strHTML = strHTML & vbTab & "<tr height=""20"">" & vbCrLf
                ' Paging controls are tied to listform, and objRst still holds the list query from
                ' 159 at this point.
                strHTML = strHTML & GetPageControlHtml(3, objRst, "listform", "../images/go.gif") & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=""right"" width=""75"">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & vbTab & "<input type=""button"" name=""btnSingle"" id=""btnSingle"" class=""btn"" value=""Add"" onclick=""add_res();"">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                strHTML = strHTML & "</table>" & vbCrLf

                strHTML = strHTML & "<table width=""98%"" border=""0"" cellspacing=""0"" cellpadding=""0"" align=""center"">" & vbCrLf
                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td>" & vbCrLf
                ' The result grid comes from the same objRst, after the paging controls.
                strHTML = strHTML & GetTableHtml2(3, objRst, "objRst", arrTableHeader2, arrTableFields2, "", "", True)
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                strHTML = strHTML & "</table>" & vbCrLf
                strHTML = strHTML & "</form>" & vbCrLf
                strHTML = strHTML & "</body>" & vbCrLf
            Case "fdata"
                ' Keys start from the query string; a POST below replaces them with the submitted
                ' values.
                Dim sResGroup = Request.QueryString("resgroup")
                Dim sResCode = Request.QueryString("rescode")
                Dim sFieldName = Request.QueryString("fieldname")

                If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                    ' A del value of "Y" deletes the posted row and clears the keys, so the form
                    ' below renders blank. Any other post is passed to AddRes, and the form then
                    ' shows that row again.
                    If Request.Form("del") = "Y" Then
                        Call DeleteRes(Request.Form("resgroup"), Request.Form("rescode"))
                        sResGroup = ""
                        sResCode = ""
                        sFieldName = ""
                    Else
                        '判断是否有新资源加入 若有则加入
                        ReDim arrADDRES(UBound(arrRES))
                        For i = 0 To UBound(arrRES)
                            ' Browsers do not submit disabled inputs, so when fieldname restricts
                            ' editing the other columns read as Nothing here.
                            arrADDRES(i) = Request.Form.Item(arrRES(i))
                        Next
                        Call AddRes(Request.Form("resgroup"), Request.Form("rescode"), Request.Form("fieldname"), arrADDRES)

                        ' sFieldName keeps its query-string value on this path, so the same
                        ' single-column restriction stays in force after the post.
                        sResGroup = Request.Form("resgroup")
                        sResCode = Request.Form("rescode")
                    End If
                End If

                ' Reads the row named by the current keys, which after an add is the row just
                ' posted.
                strSQL = "select * from sys_resource where resgroup='" & Replace(sResGroup, "'", "''") & "' and rescode='" & Replace(sResCode, "'", "''") & "'"
                searchData(objRst, strSQL)

                strHTML = strHTML & "<body onload=""window_onload();"">" & vbCrLf
                strHTML = strHTML & "<div align=""center"" class=""title"">Resource Edit</div>" & vbCrLf
                strHTML = strHTML & "<table width=""100%"">" & vbCrLf
                strHTML = strHTML & "<form action=resbuild.aspx?frame=fdata&resgroup=" & Server.UrlEncode(sResGroup) & "&rescode=" & Server.UrlEncode(sResCode) & "&fieldname=" & Server.UrlEncode(sFieldName) & " method=post id=dataform name=dataform onsubmit=""return check_input();"">" & vbCrLf
                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<input type=hidden name=fieldname id=fieldname value=""" & Server.HtmlEncode(sFieldName) & """>" & vbCrLf
                ' del starts empty so a plain submit takes the add path; only a value of "Y" takes
                ' the delete path.
                strHTML = strHTML & vbTab & vbTab & "<input type=hidden name=del id=del value="""">" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td align=right>ResourceGroup:</td>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td><input maxlength=200 id=resgroup name=resgroup value=""" & Server.HtmlEncode(sResGroup) & """>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "&nbsp;&nbsp;ResourceCode:" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<input maxlength=200 id=rescode name=rescode value=""" & Server.HtmlEncode(sResCode) & """></td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf

                For i = 0 To UBound(arrRES)
                    strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                    strHTML = strHTML & vbTab & vbTab & "<td align=right>" & arrNAME(i) & ":</td>" & vbCrLf
                    strHTML = strHTML & vbTab & vbTab & "<td colspan=3><input maxlength=200 "
                    ' When fieldname is set, every other language input is disabled and only that
                    ' column can change. For fieldname "y" with arrRES = {x, y}, x is disabled and
                    ' y is editable; an empty fieldname leaves all editable.
                    If sFieldName <> "" And arrRES(i) <> sFieldName Then
                        strHTML = strHTML & "class=read disabled "
                    End If
                    strHTML = strHTML & "id=""" & arrRES(i) & """ name=""" & arrRES(i) & """ style=""WIDTH:650px"" value="""
                    ' Inputs are left empty when no group is given or no row was found; otherwise
                    ' the value and its change time are shown.
                    If sResGroup = "" Or objRst.EOF Then
                        strHTML = strHTML & """></td>"
                    Else
                        ' The value is HTML-encoded, so it stays inside the attribute and an entity
                        ' such as &amp; comes back unchanged on submit. The column's change time is
                        ' written after the input.
                        strHTML = strHTML & Server.HtmlEncode(objRst(arrRES(i)).value.tostring & "") & """>"
                        ' The arrMD column at the same index is written as text after the input.
                        strHTML = strHTML & objRst(arrMD(i)).value.tostring & "</td>" & vbCrLf
                    End If
                    strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                Next

                strHTML = strHTML & vbTab & "<tr>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & "<td colspan=4 align=center>" & vbCrLf
                strHTML = strHTML & vbTab & vbTab & vbTab & "<input type=submit id=submit1 class=""btn"" name=submit1 value=""Submit"">" & vbCrLf
                ' Delete is offered only when a group is loaded, behind a confirmation message
                ' read through getRes.
                If sResGroup <> "" Then
                    strHTML = strHTML & vbTab & vbTab & vbTab & "<input type=button id=submit1 class=""btn"" name=submit1 value=""Delete"" onclick=""if (confirm('" & getRes("pub_res", "gsMSG_DELCONF") & "')) {delete_res();}"">" & vbCrLf
                End If
                strHTML = strHTML & vbTab & vbTab & "</td>" & vbCrLf
                strHTML = strHTML & vbTab & "</tr>" & vbCrLf
                strHTML = strHTML & "</form>" & vbCrLf
                strHTML = strHTML & "</table>" & vbCrLf
                strHTML = strHTML & "</body>" & vbCrLf
            Case Else
                ' Any other frame value renders nothing.
                strHTML = ""
        End Select

        ' Assigning to the function name sets the return value.
        generateHTML = strHTML
    End Function
#End Region

End Class
