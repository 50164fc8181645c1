' Reads fields of task and work-content rows, sums a task's normal and overtime work hours, finds
' the latest working day, and builds HTML option lists for work categories and their subtypes.
' Each database read puts the guid into a query with its single quotes doubled and opens it
' through Database.OpenDbRst. On a non-zero return it writes the localized database error and ends
' the HTTP response. Results come back through ByRef outputs or the return value, and the methods
' here keep no shared state.
Imports seldenix.common

Partial Public Class daily

    ''' <summary>
    ''' Fills the six outputs from the first daily_taskcontent row whose gguid equals tcguid. With
    ''' no match, oprogress becomes 0 and every other output becomes an empty string.
    ''' </summary>
    Public Function GetTaskContentValue4(ByVal tcguid, _
                                       ByRef ocaltype, _
                                       ByRef oprogress, _
                                       ByRef ochecker, _
                                       ByRef odatecheck, _
                                       ByRef ocheckstate, _
                                       ByRef ocheckmemo)
        Dim orst, SQL, NewId
        ' Appending "" turns Nothing into an empty string, and doubling single quotes keeps a
        ' quote in tcguid from closing the SQL literal.
        SQL = "select caltype,progress,ucheck,datecheck,checkstate,checkmemo from daily_taskcontent where gguid='" & Replace(tcguid & "", "'", "''") & "'"
        NewId=""
        ' A non-zero result means the open failed, and Response.End stops the request before orst
        ' is read.
        If Database.OpenDbRst(NewId,SQL,orst,True) <> 0 Then
          System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
          System.Web.HttpContext.Current.Response.End()
        End If
        Dim sValue
        If Not orst.Eof Then
            ocaltype = orst("caltype").value.ToString()
            sValue = orst("progress").value.ToString()
            ' progress is stored as a percentage, so "75" gives 0.75, while empty or non-numeric
            ' text gives 0.
            If IsNumeric(sValue) Then
                oprogress = sValue / 100
            Else
                oprogress = 0
            End If
            ochecker = orst("ucheck").value.ToString()
            odatecheck = orst("datecheck").value.ToString()
            ocheckstate = orst("checkstate").value.ToString()
            ocheckmemo = orst("checkmemo").value.ToString()
        Else
            ocaltype = ""
            oprogress = 0
            ochecker = ""
            odatecheck = ""
            ocheckstate = ""
            ocheckmemo = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the text of column scode from the matching daily_workcontent row, or an empty string
    ''' when no row matches.
    ''' </summary>
    Public Function GetWorkContentValue(ByVal wcguid, ByVal scode)
        Dim orst, SQL, NewId, vValue
        vValue=""
        ' scode goes into the select list as is, so it must start with a letter or underscore and
        ' hold only letters, digits and underscores. Any other text ends the response with the
        ' database error.
        If Not System.Text.RegularExpressions.Regex.IsMatch(scode & "", "^[A-Za-z_][A-Za-z0-9_]*$") Then
          System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
          System.Web.HttpContext.Current.Response.End()
        End If
        SQL = "select " & scode & " from daily_workcontent where gguid='" & Replace(wcguid & "", "'", "''") & "'"
        NewId=""
        If Database.OpenDbRst(NewId,SQL,orst,True) <> 0 Then
          System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
          System.Web.HttpContext.Current.Response.End()
        End If
        If Not orst.Eof Then
            vValue = orst(scode).value.ToString()
        End If
        GetWorkContentValue = vValue
    End Function

    ''' <summary>
    ''' Runs one sum query for isovertime 'N' into oTime and another for 'Y' into oOverTime. Both
    ''' outputs start at 0, so they stay 0 when a query yields no row.
    ''' </summary>
    Public Function GetSumTimeFromWorkContent(ByVal tcguid, _
                                             ByRef oTime, _
                                             ByRef oOverTime)
        Dim orst, sSQL, NewId

        oTime = 0
        oOverTime = 0

        sSQL = "SELECT sum(daily_workcontent.worktime) as sumworktime  FROM daily_workcontent  where isovertime='N' and daily_workcontent.tcguid ='" & Replace(tcguid & "", "'", "''") & "'"
        NewId=""
        If Database.OpenDbRst(NewId,sSQL,orst,True) <> 0 Then
          System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
          System.Web.HttpContext.Current.Response.End()
        End If
        If Not orst.EOF Then
            Dim vSum
            vSum = orst("sumworktime").value.ToString()
            ' SUM over no matching rows returns NULL, whose text is empty, so that case gives 0
            ' instead of being passed to WorkTimeConvert.
            If vSum = "" Then
                oTime = 0
            Else
                oTime = utils.WorkTimeConvert(vSum, 1, 2)
            End If
        End If

        sSQL = "SELECT sum(daily_workcontent.worktime) as sumworktime  FROM daily_workcontent  where isovertime='Y'and daily_workcontent.tcguid ='" & Replace(tcguid & "", "'", "''") & "'"
        NewId=""
        If Database.OpenDbRst(NewId,sSQL,orst,True) <> 0 Then
          System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
          System.Web.HttpContext.Current.Response.End()
        End If
        If Not orst.EOF Then
            Dim vSum
            vSum = orst("sumworktime").value.ToString()
            If vSum = "" Then
                oOverTime = 0
            Else
                oOverTime = utils.WorkTimeConvert(vSum, 1, 2)
            End If
        End If

    End Function

    ''' <summary>
    ''' Starts from today when the login setting drptdate is "TODAY" in any case, otherwise from
    ''' yesterday. It steps back one day at a time until the CAL_DEFAULT calendar marks the day
    ''' DSNORMAL.
    ''' </summary>
    Public Function GetLastDateOfWork()
        Dim tmpDate, LastDateOfWork

        If UCase(utils.getLoginInfo("drptdate") & "") = "TODAY" Then
            tmpDate = Date.Now.Date
        Else
            tmpDate = Date.Now.Date.AddDays(-1)
        End If
        ' For example, if yesterday is Sunday and neither Sunday nor Saturday is DSNORMAL, the
        ' loop stops on Friday.
        While utils.getDateStyleForDay("CAL_DEFAULT", tmpDate) <> "DSNORMAL"
            tmpDate = DateAdd(DateInterval.Day, -1, tmpDate)
        End While
        ' Right("00" & n, 2) zero-pads, so March gives "03". The start is a midnight date, so the
        ' time part is always 00:00:00.
        LastDateOfWork = Year(tmpDate) & "/" & Right("00" & Month(tmpDate),2) & "/" & Right("00" & Day(tmpDate),2) & " " & Right("00" & Hour(tmpDate),2) & ":" & Right("00" & Minute(tmpDate),2) & ":" & Right("00" & Second(tmpDate),2)

        GetLastDateOfWork = LastDateOfWork
    End Function

    ''' <summary>
    ''' Skips categories whose field 3 is empty and marks the selected one by wrapping its caption
    ''' in asterisks.
    ''' </summary>
    Public Function getWorkCateListHtmlOptionsWithoutCR(ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        Dim List, item, str
        str = ""
        If ocaption <> "" Then
            str = str & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>"
        End If
        List = utils.getWorkCateList()
        For Each item In List
            If item(3) & "" <> "" Then
                ' And binds tighter than Or, so with bonlyvalid set only categories whose field 8
                ' is "Y" pass.
                If Not bonlyvalid Or bonlyvalid and UCase(item(8)) = "Y" Then
                    If ovalue = item(0) Then
                        str = str & "<OPTION value='" & utils.HtmlEncode(item(0)) & "' SELECTED>*" & utils.HtmlEncode(item(2)) & "*</OPTION>"
                    Else
                        str = str & "<OPTION value='" & utils.HtmlEncode(item(0)) & "'>" & utils.HtmlEncode(item(2)) & "</OPTION>"
                    End If
                End If
            End If
        Next
        getWorkCateListHtmlOptionsWithoutCR = str
    End Function

    ''' <summary>
    ''' Yields only the caption option when the category is unknown or has no subtypes.
    ''' </summary>
    Public Function GetSubworkTypekListHtmlOptions(ByVal wccode, ByVal ocaption, ByVal ovalue, ByVal bonlyvalid)
        Dim info, aValue, aCaption, str, i
        str = ""
        If ocaption <> "" Then
            str = str & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>"
        End If

        info = utils.getWorkCateInfo(wccode)
        If Not info Is Nothing Then
            If info(3) & "" <> "" Then
                ' Fields 3 and 4 are parallel comma-separated lists, and index i pairs each value
                ' with the caption at the same position.
                aValue = Split(info(3), ",")
                aCaption = Split(info(4), ",")
                For i = LBound(aValue) To UBound(aValue)
                    ' The flag tested is the category's field 8, so either every subtype passes or
                    ' none does.
                    If Not bonlyvalid Or bonlyvalid and UCase(info(8)) = "Y" Then
                        If aValue(i) = ovalue Then
                            str = str & "<OPTION value='" & utils.HtmlEncode(aValue(i)) & "' SELECTED>*" & utils.HtmlEncode(aCaption(i)) & "*</OPTION>"
                        Else
                            str = str & "<OPTION value='" & utils.HtmlEncode(aValue(i)) & "'>" & utils.HtmlEncode(aCaption(i)) & "</OPTION>"
                        End If
                    End If
                Next
            End If
        End If
        GetSubworkTypekListHtmlOptions = str
    End Function

End Class
