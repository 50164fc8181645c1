Imports System.data.SqlClient
Imports System.math


Partial Public Class GridPage
    Inherits System.Web.UI.Page


#Region "utility"
    ''' <summary>
    ''' Quotes the value only when it contains the separator gsWGCSVSplit, a double quote or a CR+LF
    ''' pair, and doubles any inner quotes. For example, a"b becomes "a""b". A bare LF does not
    ''' trigger quoting, because only the two-character CR+LF pair is searched for. A Nothing value
    ''' finds no match and is returned unchanged.
    ''' </summary>
    Public Function CsvCell(ByVal sValue)
        If InStr(sValue, gsWGCSVSplit) > 0 Or InStr(sValue, Chr(34)) > 0 Or InStr(sValue, vbCrLf) > 0 Then
            CsvCell = Chr(34) & Replace(sValue, Chr(34), Chr(34) & Chr(34)) & Chr(34)
        Else
            CsvCell = sValue
        End If
    End Function
    ''' <summary>
    ''' Builds one column header. so is the grid's current sort expression and sn is this column's
    ''' sort key. Clicking the link calls the client-side sb function with the next expression. For
    ''' sn="name": if so="name", the link calls sb('name desc') and shows the first marker. If
    ''' so="name desc", it calls sb('name') and shows the second marker. Any other so gives a plain
    ''' link to sb('name').
    ''' </summary>
    Public Function WGShowHeaderSort(ByVal so, ByVal sn, ByVal title)
        'so=nowsort
        'sn=field.sort
        Dim sImg1, sImg2, str
        ' Appending "" turns a Nothing sort key into an empty string, so columns without a sort
        ' key fall to the plain-title branch.
        If (sn & "") <> "" Then
            sImg1 = "<span style='font-family:Marlett;'>5</span>"
            sImg2 = "<span style='font-family:Marlett;'>6</span>"

            str = ""
            If so = sn Then
                str = str & "<a href=""javascript:sb('" & sn & " desc');"">"
                str = str & title
                str = str & sImg1
                str = str & "</a>"
            ElseIf so = sn & " desc" Then
                str = str & "<a href=""javascript:sb('" & sn & "');"">"
                str = str & title
                str = str & sImg2
                str = str & "</a>"
            Else
                If sn <> "" Then
                    str = str & "<a href=""javascript:sb('" & sn & "');"">"
                    str = str & title
                    str = str & "</a>"
                Else
                    str = str & title
                End If
            End If


        Else
            str = title
        End If
        ' Appending "" makes the result a string even when title is Nothing.
        WGShowHeaderSort = str & ""
    End Function

    ''' <summary>
    ''' Emits a hidden POST form and a script function showdetail&lt;sName&gt;(sNum, sGuid). The
    ''' function writes sNum into recnum and submits the form to sAction. The form is reached in
    ''' script by its id FrmShowDetail&lt;sName&gt;, so each grid on one page needs its own sName.
    ''' </summary>
    Public Function WGWriteShowDetail(ByVal sName, ByVal sGuidList, ByVal sAction)

        Dim sg, sGuid, s, reqstr
        Dim aGuid
        ' An empty list is mapped to Nothing because Split on an empty string yields one empty
        ' element, which would emit a blank guidlist input. A non-empty list keeps any empty
        ' entries: "a,,b" gives three inputs.
        If sGuidList = "" Then
            aGuid = Nothing
        Else
            aGuid = Split(sGuidList, ",")
        End If
        Dim reqstr2
        s = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & sAction & "' method=post>" & vbCrLf
        s = s & "<input type=hidden name=recnum value=''>"
        s = s & "<input type=hidden name=hidVersion id=hidVersion value=''>" & vbCrLf


        ' When the user's proppopup setting is "Y", the detail page opens in its own window and an
        ' empty url is posted. Otherwise url carries the current page address so the target page
        ' receives where it came from.
        If utils.getUserValue(utils.getLoginInfo("gguid"), "proppopup") = "Y" Then
            s = s & "<input type=hidden name=url value="""">" & vbCrLf
        Else
            ' With path /list.aspx and query a=1, this gives "/list.aspx?a=1&". With no query it
            ' gives "/list.aspx?". The value therefore always ends in ? or &, and it is passed
            ' through utils.SInputEnc before going into the attribute.
            reqstr2 = System.Web.HttpContext.Current.Request.ServerVariables("URL").ToString + "?" + System.Web.HttpContext.Current.Request.QueryString.ToString
            If System.Web.HttpContext.Current.Request.QueryString.ToString <> "" Then
                reqstr2 = reqstr2 & "&"
            End If
            If System.Web.HttpContext.Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then

            End If
            s = s & "<input type=hidden name=url value=""" & utils.SInputEnc(reqstr2) & """>"

        End If

        If Not aGuid Is Nothing Then
            ' One hidden input per list entry, all with the same name, so the target receives
            ' guidlist as a repeated field.
            For Each sg In aGuid
                s = s & "<input type=hidden name=guidlist value='" & sg & "'>" & vbCrLf
            Next
        End If
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function showdetail" & sName & "(sNum, sGuid) {" & vbCrLf
        ' The same setting is read again for the script. In popup mode, the window name is sName &
        ' "Detail" plus the record number, and the form targets that same name, so each record
        ' gets its own named window.
        If utils.getUserValue(utils.getLoginInfo("gguid"), "proppopup") = "Y" Then
            s = s & vbTab & "openwin('','" & sName & "Detail'+sNum,'880','600');" & vbCrLf
            s = s & vbTab & "FrmShowDetail" & sName & ".target='" & sName & "Detail'+sNum;" & vbCrLf
        Else
            ' An empty target submits the form in the current window.
            s = s & vbTab & "FrmShowDetail" & sName & ".target=""""" & vbCrLf
        End If
        s = s & vbTab & "FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".submit();" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        WGWriteShowDetail = s
    End Function
    ''' <summary>
    ''' Same as WGWriteShowDetail, but with an extra hidden m field. The generated function takes a
    ''' third argument, sM, which is copied into m before submitting. Unlike WGWriteShowDetail, this
    ''' form has no hidVersion input.
    ''' </summary>
    Public Function WGWriteShowDetailM(ByVal sName, ByVal sGuidList, ByVal sAction)

        Dim sg, sGuid, s, reqstr
        Dim aGuid
        If sGuidList = "" Then
            aGuid = Nothing
        Else
            aGuid = Split(sGuidList, ",")
        End If
        Dim reqstr2
        s = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & sAction & "' method=post>" & vbCrLf
        s = s & "<input type=hidden name=recnum value=''>" & vbCrLf
        s = s & "<input type=hidden name=m value=''>" & vbCrLf
        If utils.getUserValue(utils.getLoginInfo("gguid"), "proppopup") = "Y" Then
            s = s & "<input type=hidden name=url value="""">" & vbCrLf
        Else
            reqstr2 = System.Web.HttpContext.Current.Request.ServerVariables("URL").ToString + "?" + System.Web.HttpContext.Current.Request.QueryString.ToString
            If System.Web.HttpContext.Current.Request.QueryString.ToString <> "" Then
                reqstr2 = reqstr2 & "&"
            End If
            If System.Web.HttpContext.Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then

            End If
            s = s & "<input type=hidden name=url value=""" & utils.SInputEnc(reqstr2) & """>"

        End If

        If Not aGuid Is Nothing Then
            For Each sg In aGuid
                s = s & "<input type=hidden name=guidlist value='" & sg & "'>" & vbCrLf
            Next
        End If
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function showdetail" & sName & "(sNum, sGuid,sM) {" & vbCrLf
        If utils.getUserValue(utils.getLoginInfo("gguid"), "proppopup") = "Y" Then
            s = s & vbTab & "openwin('','" & sName & "Detail'+sNum,'880','600');" & vbCrLf
            s = s & vbTab & "FrmShowDetail" & sName & ".target='" & sName & "Detail'+sNum;" & vbCrLf
        Else
            s = s & vbTab & "FrmShowDetail" & sName & ".target=""""" & vbCrLf
        End If
        s = s & vbTab & "FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".m.value=sM;" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".submit();" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        WGWriteShowDetailM = s
    End Function
    ''' <summary>
    ''' Unlike WGWriteShowDetail, this always opens the per-record named window and always posts an
    ''' empty url, whatever the user's proppopup setting.
    ''' </summary>
    Public Function WGWriteShowDetailPopup(ByVal sName, ByVal sGuidList, ByVal sAction)

        Dim sg, sGuid, s, reqstr
        Dim aGuid
        If sGuidList = "" Then
            aGuid = Nothing
        Else
            aGuid = Split(sGuidList, ",")
        End If
        Dim reqstr2
        s = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & sAction & "' method=post>" & vbCrLf
        s = s & "<input type=hidden name=recnum value=''>" & vbCrLf
        s = s & "<input type=hidden name=url value="""">" & vbCrLf

        If Not aGuid Is Nothing Then
            For Each sg In aGuid
                s = s & "<input type=hidden name=guidlist value='" & sg & "'>" & vbCrLf
            Next
        End If
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function showdetail" & sName & "(sNum, sGuid) {" & vbCrLf

        s = s & vbTab & "openwin('','" & sName & "Detail'+sNum,'880','600');" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".target='" & sName & "Detail'+sNum;" & vbCrLf

        s = s & vbTab & "FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".submit();" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        WGWriteShowDetailPopup = s
    End Function
    ''' <summary>
    ''' Combines the popup behaviour of WGWriteShowDetailPopup with the extra m field and the sM
    ''' argument of WGWriteShowDetailM.
    ''' </summary>
    Public Function WGWriteShowDetailPopupM(ByVal sName, ByVal sGuidList, ByVal sAction)

        Dim sg, sGuid, s, reqstr
        Dim aGuid
        If sGuidList = "" Then
            aGuid = Nothing
        Else
            aGuid = Split(sGuidList, ",")
        End If
        Dim reqstr2
        s = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & sAction & "' method=post>" & vbCrLf
        s = s & "<input type=hidden name=recnum value=''>" & vbCrLf
        s = s & "<input type=hidden name=m value=''>" & vbCrLf
        s = s & "<input type=hidden name=url value="""">" & vbCrLf

        If Not aGuid Is Nothing Then
            For Each sg In aGuid
                s = s & "<input type=hidden name=guidlist value='" & sg & "'>" & vbCrLf
            Next
        End If
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function showdetail" & sName & "(sNum, sGuid,sM) {" & vbCrLf

        s = s & vbTab & "openwin('','" & sName & "Detail'+sNum,'880','600');" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".target='" & sName & "Detail'+sNum;" & vbCrLf

        s = s & vbTab & "FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".m.value=sM;" & vbCrLf
        s = s & vbTab & "FrmShowDetail" & sName & ".submit();" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        WGWriteShowDetailPopupM = s
    End Function
#End Region

End Class
