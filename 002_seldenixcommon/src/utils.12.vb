' Builds HTML option lists and work-category lookup values for project task pages.
' getPTaskTreeHtmlOptions2 reads a project's tasks that appear as parents in prm_task_relation
' over child tasks matching the filters. It renders each row as an option, indented by
' PTaskLeftSpace according to its tlevel. getWorkCateInfo splits a work-category code, looks it up
' in the category tree and packs nine fields into an array. getWorkCateValue2 picks one of those
' fields by name, and getWorkCateValue turns its result into a string.
Option Strict Off
Option Explicit On

Imports System.Web

Partial Public Module utils

    Function getPTaskTreeHtmlOptions2(ByVal pguid, ByVal ovalue, ByVal ocaption, ByVal uGuid, ByVal sTaskStates, ByVal ssTaskTp)
        Dim ogguid, otasktp, oName, ostate, osuname, ocuname, opstartdate, opfinishdate, opduration, oworktime, oDateInterval, objRst, strSQL, strOpt, i, tmpStr, ostcodesSQL, [or], ol, otestuguid, ocheckuguid
        'sTaskStates = state编码组合
        'ssTaskTp = tasktp编码组合
        ostcodesSQL = ""
        ' The outer filter keeps rows of project pguid whose gguid occurs as parentguid in a
        ' relation row of the same project; single quotes are doubled before they go into the
        ' literal.
        ostcodesSQL = ostcodesSQL & "where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid in "
        ostcodesSQL = ostcodesSQL & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        ostcodesSQL = ostcodesSQL & vbTab & "where prm_task_relation.pguid = '" & Replace(pguid & "", "'", "''") & "' "
        ostcodesSQL = ostcodesSQL & vbTab & "and prm_task_relation.parentguid = parent.gguid "
        ostcodesSQL = ostcodesSQL & vbTab & "and prm_task_relation.childguid = child.gguid "
        ostcodesSQL = ostcodesSQL & vbTab & "and child.tasktp <>" & SqlEncodeUnicode("") & " "
        ostcodesSQL = ostcodesSQL & vbTab & "and child.testuguid <>" & SqlEncode("") & " "
        ' Each character of sTaskStates is one state code, so "AB" adds " and (child.state='A'  or
        ' child.state='B' )"; when it is empty, tmpStr is never assigned and concatenates as
        ' nothing.
        If sTaskStates <> "" Then
            tmpStr = ""
            For i = 1 To Len(sTaskStates)
                If tmpStr = "" Then
                    tmpStr = tmpStr & " and (child.state='" & Replace(Mid(sTaskStates, i, 1), "'", "''") & "' "
                Else
                    tmpStr = tmpStr & " or child.state='" & Replace(Mid(sTaskStates, i, 1), "'", "''") & "' "
                End If
            Next
            tmpStr = tmpStr & ")"
        End If
        ' This closing parenthesis ends the "gguid in (select" subquery, whatever the state filter
        ' added.
        ostcodesSQL = ostcodesSQL & tmpStr & ")"
        oDateInterval = " order by sortid "
        strSQL = "select tlevel,gguid,tasktp,name,state,testuguid,checkuguid,pstartdate,pfinishdate,pduration,worktime "
        strSQL = strSQL & "from prm_task " & ostcodesSQL & oDateInterval

        ' A nonzero return is treated as failure: the error text is written and the response is
        ' ended, so the loop below never runs without a recordset.
        If Database.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        strOpt = vbCrLf
        ' The empty-valued leading option appears only when a caption is passed.
        If ocaption <> "" Then
            strOpt = strOpt & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        Do While Not objRst.eof
            [or] = objRst("tlevel").Value.ToString & ""
            ogguid = objRst("gguid").Value.ToString & ""
            otasktp = objRst("tasktp").Value.ToString & ""
            oName = objRst("name").Value.ToString & ""
            ostate = objRst("state").Value.ToString & ""
            otestuguid = objRst("testuguid").Value.ToString & ""
            ocheckuguid = objRst("checkuguid").Value.ToString & ""
            opstartdate = objRst("pstartdate").Value.ToString & ""
            opfinishdate = objRst("pfinishdate").Value.ToString & ""
            ' Prefixing "0" turns a null or empty column into "0" for CLng, while "12" becomes
            ' "012", which is still 12.
            opduration = CLng("0" & objRst("pduration").Value.ToString & "")
            oworktime = CLng("0" & objRst("worktime").Value.ToString & "")
            opduration = SFormatNumber(Math.Round(WorkTimeConvert(opduration, 1, 2), 2))
            oworktime = SFormatNumber(Math.Round(WorkTimeConvert(oworktime, 1, 2), 2))

            If opstartdate <> "" And opfinishdate <> "" Then
                ' Two-digit month and day come from prefixing "00" and keeping the right two
                ' characters, so a start of 5 March and a finish of 12 April give "(03-05/04-12)";
                ' both dates must be present.
                ol = "(" & Microsoft.VisualBasic.Right("00" & Month(opstartdate) & "", 2) & "-" & Microsoft.VisualBasic.Right("00" & Day(opstartdate) & "", 2) & "/" & Microsoft.VisualBasic.Right("00" & Month(opfinishdate) & "", 2) & "-" & Microsoft.VisualBasic.Right("00" & Day(opfinishdate) & "", 2) & ")"
            Else
                ol = ""
            End If

            ' Rows without a task type all get the value DIR instead of their gguid, but the
            ' selection test below still compares ovalue with gguid.
            If otasktp = "" Then
                strOpt = strOpt & "<OPTION value='DIR'"
            Else
                strOpt = strOpt & "<OPTION value='" & HtmlEncode(ogguid) & "' "
            End If

            ' The selected row is marked with SELECTED and wrapped in asterisks, the closing one
            ' being added at the end of the option.
            If ovalue = ogguid Then
                strOpt = strOpt & "SELECTED>*"
            Else
                strOpt = strOpt & ">"
            End If

            ' The option text is the indentation, then the state caption in brackets, then the
            ' encoded name; the state caption is not passed through HtmlEncode.
            strOpt = strOpt & PTaskLeftSpace([or]) & "[" & getCollInfo("pTASKSTATE", ostate, "") & "]" & HtmlEncode(oName)

            If otasktp <> "" Then
                strOpt = strOpt & " (" & getCollInfo("pTASKTP", otasktp, "") & ")"

                ' Tester and checker names are looked up only for rows that have a task type.
                osuname = getUserValue(otestuguid, "uname")
                ocuname = getUserValue(ocheckuguid, "uname")
                ' HtmlEncode("&") writes "&amp;", so the list shows a plain "&" between the two
                ' names.
                strOpt = strOpt & " (" & HtmlEncode(osuname) & HtmlEncode("&") & HtmlEncode(ocuname) & ")"
            End If

            strOpt = strOpt & " (" & HtmlEncode(opduration & "/" & oworktime) & ")" & HtmlEncode(ol)

            If ovalue = ogguid Then
                strOpt = strOpt & "*</OPTION>" & vbCrLf
            Else
                strOpt = strOpt & "</OPTION>" & vbCrLf
            End If

            objRst.MoveNext()
        Loop 'do while
        objRst = Nothing

        getPTaskTreeHtmlOptions2 = strOpt
    End Function

    ''' <summary>
    ''' Level 1 yields only the gsLeftStart resource, and level n puts n-1 copies of the first
    ''' character of gsLeftHLine before it, so level 3 gives two such characters; a level below 1
    ''' makes the String constructor throw.
    ''' </summary>
    Function PTaskLeftSpace(ByVal lcount As Integer)
        Dim s As String
        Dim strOpt
        If lcount = 1 Then
            strOpt = getRes("pub_res", "gsLeftStart")
        Else
            s = New String(CChar(getRes("pub_res", "gsLeftHLine")), lcount - 1)
            strOpt = s & getRes("pub_res", "gsLeftStart")
            s = Nothing
        End If
        PTaskLeftSpace = strOpt
    End Function
    ''' <summary>
    ''' The code must split on "_" into exactly three parts, and the second and third go to
    ''' getCateTreeInfoList, so "a_b_c" looks up "b" and "c"; any other shape returns the nine-slot
    ''' array with every slot left unset.
    ''' </summary>
    Function getWorkCateInfo(ByVal wccode)
        Dim arrInfo(8), oInfo, ss, s, oList, i, arrKey
        arrKey = Split(wccode, "_")
        If IsArray(arrKey) Then
            If UBound(arrKey) = 2 Then '3个元素
                oInfo = getCateTreeInfoList("workcate", arrKey(1), arrKey(2))
                ss = ""
                s = ""
                If IsArray(oInfo) Then
                    arrInfo(0) = oInfo(1)
                    arrInfo(1) = oInfo(2)
                    arrInfo(2) = getRes("catetree_res", oInfo(1))
                    ' The child list is fetched by the first field of the found entry, and it
                    ' stays Nothing when nothing is found.
                    oList = getCateTreeList("workcate", oInfo(0))
                    arrInfo(5) = oInfo(3)
                    arrInfo(6) = oInfo(4)
                    arrInfo(7) = oInfo(5)
                    arrInfo(8) = oInfo(6)
                Else
                    arrInfo(0) = ""
                    arrInfo(1) = ""
                    arrInfo(2) = ""
                    oList = Nothing
                    arrInfo(5) = ""
                    arrInfo(6) = ""
                    arrInfo(7) = ""
                    arrInfo(8) = ""
                End If
                ' Slots 3 and 4 hold the child codes and their resource descriptions, each joined
                ' by commas in the same order; entries that are not arrays are skipped.
                If IsArray(oList) Then
                    For Each i In oList
                        If IsArray(i) Then
                            If ss <> "" Then ss = ss & ","
                            ss = ss & i(1)

                            If s <> "" Then s = s & ","
                            s = s & getRes("catetree_res", i(1))
                        End If
                    Next
                End If
                arrInfo(3) = ss
                arrInfo(4) = s
            End If
        End If
        getWorkCateInfo = arrInfo
    End Function
    Function getWorkCateValue(ByVal wccode, ByVal scode)
        ' Appending "" turns an unset slot, as returned for a malformed code, into an empty
        ' string.
        getWorkCateValue = getWorkCateValue2(wccode, scode) & ""
    End Function
    Function getWorkCateValue2(ByVal wccode, ByVal scode)
        Dim oInfo
        oInfo = getWorkCateInfo(wccode)
        ' Field names are matched case-insensitively, and an unknown name returns an empty string.
        Select Case LCase(scode & "")
            Case "wccode"
                getWorkCateValue2 = oInfo(0)
            Case "wcorder"
                getWorkCateValue2 = oInfo(1)
            Case "wcdesc"
                getWorkCateValue2 = oInfo(2)
            Case "wcsubcodes"
                getWorkCateValue2 = oInfo(3)
            Case "wcsubdescs"
                getWorkCateValue2 = oInfo(4)
            Case "wcunit"
                getWorkCateValue2 = oInfo(5)
            Case "isworktime"
                getWorkCateValue2 = oInfo(6)
            Case "isrest"
                getWorkCateValue2 = oInfo(7)
            Case "isvalid"
                getWorkCateValue2 = oInfo(8)
            Case Else
                getWorkCateValue2 = ""
        End Select
    End Function
End Module
