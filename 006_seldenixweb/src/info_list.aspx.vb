' Two admin pages built on shared helpers. info_list loads one info list's rows with their
' current-language labels in sort order, reads its add, delete and update flags, and on an "up" or
' "down" request swaps a row's sort value with its neighbour's; getResource and LangCateDesc build
' per-language table cells. log_clean turns posted filter fields into a WHERE clause, deletes the
' matching sys_log rows and then logs the clean-up.
Option Strict Off

Imports seldenix.common.utils
Imports seldenix.common.db
Imports seldenix.license.vdlic
Imports seldenix.common.excelplan

Public Class info_list
    Inherits System.Web.UI.Page

    Protected strSql
    Protected ObjRst

    Protected strSql2
    Protected ObjRst2

    Protected InfoCD
    Protected lcount
    Protected tdclass
    Protected sCanadd
    ''' <summary>
    ''' Hold the canadd, candelete and canupdate values of the info code's sys_infocfg row as
    ''' strings; they stay Empty when no config row exists.
    ''' </summary>
    Protected sCandelete
    Protected sCanupdate

    Protected resCD
    Protected strSql3
    Protected ObjRst3
    Protected MainCateDesc
    ''' <summary>
    ''' Loop variable shared by getResource and LangCateDesc: index 0 is used as a sys_resource
    ''' column name and index 2 as the enabled flag.
    ''' </summary>
    Protected aCValue
    ''' <summary>
    ''' GetRows copy indexed (column, row): column 1 is infosort, column 2 is infovalue, rows in
    ''' infosort order.
    ''' </summary>
    Protected aRows


    Protected iCount
    Protected ii
    Protected jj

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        WriteAspHeader()
        LoginCheck()
        NoPermEnd("", "sys_cate")

        lcount = 1

        InfoCD = Request.QueryString("infocode")

        ' A label's rescode is the info code, an underscore and the info value, so code X with
        ' value 3 matches rescode X_3; gLang() picks the label column.
        strSql = "select list.infocode,list.infosort,list.infovalue,list.isvalid,list.canedit,res.rescode,res." & gLang() & " as SubCateName from sys_resource res, sys_infolist list  where res.rescode like '" & Replace("" & InfoCD, "'", "''") & "%' and res.resgroup='infolist_res' and list.infocode+'_'+list.infovalue=res.rescode and list.infocode=" & SqlEncodeUnicode(InfoCD) & " order by list.infosort"
        OpenDbRst("", strSql, ObjRst, True)
        If Not ObjRst.eof Then
            ' GetRows leaves the cursor at EOF, so MoveFirst rewinds it for later reading; aRows
            ' is set only when rows exist.
            aRows = ObjRst.GetRows()
            ObjRst.MoveFirst()
        End If

        'sCanadd sCandelete sCanupdate
        strSql2 = "select canadd,candelete,canupdate from sys_infocfg where infocode=" & SqlEncodeUnicode(InfoCD) & ""
        OpenDbRst("", strSql2, ObjRst2, True)
        If Not ObjRst2.eof Then
            sCanadd = ObjRst2("canadd").value.ToString
            sCandelete = ObjRst2("candelete").value.ToString
            sCanupdate = ObjRst2("canupdate").value.ToString
        End If

        'Languange res
        resCD = InfoCD & "_name"
        MainCateDesc = getRes("cateman_res", resCD)

        'Edit info list
        If Request.QueryString("type") = "up" Then
            ' Both moves read aRows, so they must run after the main query above.
            movevent(InfoCD, Request.QueryString("infovalue"), "up")
        ElseIf Request.QueryString("type") = "down" Then
            movevent(InfoCD, Request.QueryString("infovalue"), "down")
        End If

    End Sub


    ''' <summary>
    ''' Returns the infosort of the aRows entry whose infovalue equals infoVL, or Empty when none
    ''' matches.
    ''' </summary>
    Function getCurSortID(ByVal infoVL)
        Dim sortID, ii, eachVL
        For ii = LBound(aRows, 2) To UBound(aRows, 2)
            eachVL = aRows(2, ii)
            If eachVL = infoVL Then
                getCurSortID = aRows(1, ii)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the sort value of the previous row for "up", or the next row for any other
    ''' direction, and puts that row's infovalue in AdjValue; at the first row going up, the last
    ''' going down, or with no match it returns "".
    ''' </summary>
    Function FindAdjacent(ByVal infoVL, ByVal direction, ByRef AdjValue)
        Dim eachVL, Adj
        Dim ii
        FindAdjacent = ""
        For ii = LBound(aRows, 2) To UBound(aRows, 2)
            eachVL = aRows(2, ii)
            If eachVL = infoVL Then
                If direction = "up" Then
                    If ii > LBound(aRows, 2) Then
                        FindAdjacent = aRows(1, ii - 1)
                        AdjValue = aRows(2, ii - 1)
                    End If
                Else
                    If ii < UBound(aRows, 2) Then
                        FindAdjacent = aRows(1, ii + 1)
                        AdjValue = aRows(2, ii + 1)
                    End If
                End If
                Exit For
            End If
        Next
    End Function


    ''' <summary>
    ''' Swaps sort values with the neighbour: with A, B, C sorted 10, 20, 30, moving B up gives
    ''' nowsortid 10, AdjValue A and mysortid 20, so B becomes 10 and A becomes 20.
    ''' </summary>
    Function movevent(ByVal infoCD, ByVal infoVL, ByVal direction)
        Dim strSql
        Dim mysortid, nowinfovl, nowsortid, mysort
        Dim AdjValue
        nowsortid = FindAdjacent(infoVL, direction, AdjValue)

        mysortid = getCurSortID(infoVL)

        ' An empty part means an edge row or an unknown value, so nothing is written and
        ' resetCollInfo is not called.
        If nowsortid & "" <> "" And mysortid & "" <> "" And AdjValue & "" <> "" Then
            strSql = "update sys_infolist set infosort = " & SqlEncode(nowsortid) & " where infocode = " & SqlEncodeUnicode(infoCD) & " and infovalue = " & SqlEncodeUnicode(infoVL) & " "
            ExecuteSQL("", strSql)

            strSql = "update sys_infolist set infosort = " & SqlEncode(mysortid) & " where infocode = " & SqlEncodeUnicode(infoCD) & " and infovalue = " & SqlEncodeUnicode(AdjValue) & " "
            ExecuteSQL("", strSql)
            resetCollInfo(infoCD)
        End If
    End Function

    ''' <summary>
    ''' One cell per language flagged "Y", holding that language's label for sInfoVL; LangCateDesc
    ''' uses the same filter, so these cells line up under its header cells.
    ''' </summary>
    Function getResource(ByVal sInfoVL)
        Dim strResource = vbNewLine
        Dim strChinese, strSql, tmpRs, IsLock
        For Each aCValue In getCollList("LANGUAGE", "")
            If aCValue(2) = "Y" Then
                strResource = strResource & "<td " & tdclass & " width=190 height=22 align=center><span style=font-size: 9pt>" & vbNewLine
                strSql = "select list.infovalue,res.rescode,res." & aCValue(0) & " as SubCateName from sys_resource res, sys_infolist list  where res.rescode like '" & Replace("" & InfoCD, "'", "''") & "%' and res.resgroup='infolist_res' and list.infocode+'_'+list.infovalue=res.rescode and list.infovalue=" & SqlEncodeUnicode(sInfoVL) & " and list.infocode=" & SqlEncodeUnicode(InfoCD) & " order by list.infosort"
                OpenDbRst("", strSql, tmpRs, True)
                If Not tmpRs.Eof Then
                    ' An empty label becomes &nbsp; so the cell is not left blank. When no
                    ' resource row exists, the cell is empty.
                    If "" & tmpRs("SubCateName").value = "" Then
                        strResource = strResource & "&nbsp;"
                    Else
                        strResource = strResource & tmpRs("SubCateName").value
                    End If
                End If
                strResource = strResource & "</span></td>" & vbNewLine
            End If
        Next
        getResource = strResource
    End Function

    Function LangCateDesc()
        Dim IDtmpStr = vbNewLine
        For Each aCValue In getCollList("LANGUAGE", "")
            If aCValue(2) = "Y" Then
                IDtmpStr = IDtmpStr & "<td width=190 height=25 bgcolor=#93B8E6 align=center><b><span style=font-size: 9pt>" & getRes("cateman_res", "L_CateValue") & "("
                IDtmpStr = IDtmpStr & getCollInfo("LANGUAGE", aCValue(0), "") & ")</span></b></td>" & vbNewLine
            End If
        Next
        LangCateDesc = IDtmpStr
    End Function

End Class

Public Class log_clean
    Inherits System.Web.UI.Page

    Protected slogucd, stropu, stroptype, strflagB, strflagE, strBdate, strEdate, strSql, objRst, objRstT, strcond

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Filters are read and the delete runs only when type is "ok"; other requests change nothing.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        NoPermEnd("", "sys_logadmin")

        If "" & Request.QueryString("type") = "ok" Then
            stropu = Trim(Request.Form("lstopu"))
            stroptype = Trim(Request.Form("lstoptype"))
            strflagB = Trim(Request.Form("chkBdate"))
            strflagE = Trim(Request.Form("chkEdate"))
            strBdate = Trim(Request.Form("txtdtbegin"))
            strEdate = Trim(Request.Form("txtdtend"))
            ' A ticked end date moves forward one day, so an end day D gives logtime < D+1 and all
            ' of day D is included.
            If strflagE = "1" Then strEdate = DateAdd("d", 1, strEdate)
            strcond = ""
            If stropu <> "" Then
                If strcond <> "" Then strcond = strcond & "and"
                strcond = strcond & "(uguid = '" & Replace(stropu, "'", "''") & "')"
            End If
            If stroptype <> "" Then
                If strcond <> "" Then strcond = strcond & "and "
                strcond = strcond & "(logtp='" & Replace(stroptype, "'", "''") & "')"
            End If
            ' The begin and end flags choose after-begin, before-end or between; with neither
            ' ticked no time condition is added.
            If strflagB = "1" And strflagE <> "1" Then
                If strcond <> "" Then strcond = strcond & " and "
                strcond = strcond & "(logtime  > '" & Replace(strBdate, "'", "''") & "' )"
            ElseIf strflagB <> "1" And strflagE = "1" Then
                If strcond <> "" Then strcond = strcond & " and "
                strcond = strcond & "(logtime  < '" & strEdate & "' )"
            ElseIf strflagB = "1" And strflagE = "1" Then
                If strcond <> "" Then strcond = strcond & " and "
                strcond = strcond & "(logtime  between '" & Replace(strBdate, "'", "''") & "' and '" & strEdate & "')"
            End If
            strSql = "delete from sys_log "
            ' With no filter strcond stays empty and every sys_log row is deleted.
            If strcond <> "" Then strSql = strSql & " WHERE " & strcond
            ExecuteSQL("", strSql)

            ' Written after the delete, so the record of this clean-up survives it.
            WriteLog2("LOGMANAGE", getRes("sysconfig_res", "LOGTP_LOGCLEAN"), 0, "")
        End If
    End Sub

End Class
