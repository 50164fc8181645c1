Imports Microsoft.VisualBasic
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class cust_list
    Inherits System.Web.UI.Page

    Protected msUGuid
    Protected sKeyWord
    Protected sCRelation
    Protected sCTraceUser
    Protected sCType
    Protected strSQL
    Protected strWhere
    Protected strOrderBy
    Protected mlngTotalRds
    Protected objRst
    ''' <summary>
    ''' Comma-separated gguid values of the rows shown in the plain grid view. getTdFieldValue
    ''' appends one each time it builds a custcd cell with no show type, so it stays empty for CSV
    ''' and other show types.
    ''' </summary>
    Protected sGuidListString
    Protected oList As New seldenix.common.GridPage

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        WriteLog2("CRMMANAGE", getRes("menu_res", "cust_list"), 1, "")

        msUGuid = getLoginInfo("gguid")
        ' Prefixing an empty string turns a missing query-string value into an empty string, so
        ' each filter below always receives a string.
        sKeyWord = "" & Request.QueryString("kwd")
        sCRelation = "" & Request.QueryString("crelation")
        sCTraceUser = "" & Request.QueryString("ctraceuser")
        sCType = "" & Request.QueryString("ctype")
        'Initialize WebGrid
        oList.WGInit()
        oList.WGParamParse()
        ' Four search slots are reserved, one for each WGAddSearch call that follows.
        oList.WGResetSearchArray(4)
        oList.WGAddSearch("custcd,custname", "nkeyword", sKeyWord, "")
        oList.WGAddSearch("crelation", "text", sCRelation, "")
        oList.WGAddSearch("ctraceuser", "text", sCTraceUser, "")
        oList.WGAddSearch("ctype", "text", sCType, "")
        strWhere = ""
        ' WGBuildSearchSQL starts from an empty string and returns the where fragment built from
        ' the registered searches. An empty result means no filter is applied.
        strWhere = oList.WGBuildSearchSQL(strWhere)
        ' Without the cust_custbrow permission, rows are limited to customers traced by the
        ' logged-in user. The condition is joined with "and" when other filters exist, for example
        ' "<search filter> and (ctraceuser='<guid>')".
        If Not getPerm("", "cust_custbrow") Then
            If strWhere <> "" Then
                strWhere = strWhere & " and "
            End If
            strWhere = strWhere & " (ctraceuser='" & msUGuid & "')"
        End If
        ' Both arguments are cust.btime desc, so the newest customers come first unless the grid
        ' parameters ask for another order.
        strOrderBy = oList.WGBuildOrderBySQL("cust.btime desc", "cust.btime desc")
        ' The count uses the same where clause as the page query, so the total passed to
        ' WGBindRecordSet matches the rows that can be listed.
        strSQL = "select count(gguid) from cust "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = getSQLCount2("", strSQL)
        'select current page records
        strSQL = "select cust.gguid, cust.custcd,cust.custname,cust.crelation,sys_user.uname,cust.ctraceuser,"
        strSQL = strSQL & "cust.ctype,cust.comphone,cust.custemail from cust left join "
        strSQL = strSQL & " sys_user on cust.ctraceuser=sys_user.gguid "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy
        ' A nonzero return from OpenDbRst is treated as failure. An error message is written and
        ' the response ends before any grid output.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        'Initialize column
        oList.WGResetColumnArray(7)
        ' Only the two "callb" columns, custcd and custname, have cases in getTdFieldValue; any
        ' other key there yields an empty string.
        oList.WGAddColumn("custcd", "callb", "cust.custcd", getRes("pcrm_res", "pcrm_cust_list_1"), "15%", "center", "noWrap")
        oList.WGAddColumn("custname", "callb", "cust.custname", getRes("pcrm_res", "pcrm_cust_list_2"), "30%", "center", "noWrap")
        oList.WGAddColumn("crelation", "info:cust_relation", "cust.crelation", getRes("pcrm_res", "pcrm_cust_list_5"), "10%", "center", "noWrap")
        oList.WGAddColumn("uname", "", "sys_user.uname", getRes("pcrm_res", "pcrm_trace_man"), "10%", "center", "noWrap")
        oList.WGAddColumn("ctype", "info:cust_type", "cust.ctype", getRes("pcrm_res", "pcrm_cust_list_4"), "10%", "center", "noWrap")
        oList.WGAddColumn("comphone", "", "cust.comphone", getRes("pcrm_res", "pcrm_cust_office_tel"), "10%", "center", "noWrap")
        oList.WGAddColumn("custemail", "", "cust.custemail", getRes("pcrm_res", "pcrm_cust_email"), "15%", "center", "noWrap")
        'Binding RecordSet
        oList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing
        ' When WGExport returns True, the response ends so nothing else is written after the
        ' export.
        If oList.WGExport(False) Then
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' aField(0) is the column key, read from the grid's current record. CSV output gets raw text,
    ''' and any other non-empty show type gets HTML-encoded text. The plain view gets a link, or a
    ''' shortened name for custname.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Dim sColumnKey, sValue, sCT
        Dim sActionList As String
        sColumnKey = aField(0)
        Select Case sColumnKey
            Case "custcd"
                If oList.gsWGShowType = "CSV" Then
                    sCT = oList.goWGRecordSet(sColumnKey).Value.ToString
                ElseIf oList.gsWGShowType <> "" Then
                    sCT = Server.HtmlEncode(oList.goWGRecordSet(sColumnKey).Value.ToString)
                Else
                    sValue = Server.HtmlEncode(oList.goWGRecordSet(sColumnKey).Value.ToString)
                    ' An empty code becomes a non-breaking space so the link still has text to
                    ' click.
                    If sValue & "" = "" Then sValue = "&nbsp;"
                    ' When CanMDataInput is true, the link also gets a context-menu handler. It
                    ' receives the row's gguid, the row counter, 106, and the Y/N flag from
                    ' GetCustMemuActionList.
                    If CanMDataInput() Then
                        sActionList = GetCustMemuActionList(oList.goWGRecordSet("ctraceuser").Value.ToString)
                        sCT = "<a href=""javascript:showdetailcust(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("gguid").value.ToString & "',0);"" onContextMenu=""goContext('" & oList.goWGRecordSet("gguid").Value.ToString & "'," & oList.giWGTRCount & ",106,'" & sActionList & "');return false;"">" & sValue & "</a>"
                    Else
                        sCT = "<a href=""javascript:showdetailcust(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("gguid").value.ToString & "',0);"" >" & sValue & "</a>"
                    End If
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").value.ToString
                End If
            Case "custname"
                If oList.gsWGShowType = "CSV" Then
                    sCT = oList.goWGRecordSet(sColumnKey).Value.ToString
                ElseIf oList.gsWGShowType <> "" Then
                    sCT = Server.HtmlEncode(oList.goWGRecordSet(sColumnKey).Value.ToString)
                Else
                    ' The name is HTML-encoded first and then passed to GetBrief with 30, so the
                    ' shortening is applied to the encoded text.
                    sCT = GetBrief(Server.HtmlEncode(oList.goWGRecordSet(sColumnKey).Value.ToString), 30)
                End If
            Case Else
                sCT = ""
        End Select
        Return sCT
    End Function

    ''' <summary>
    ''' Returns "Y" when the user has cust_custadmin permission or the row's ctraceuser equals
    ''' getLoginInfo("guid"), and "N" otherwise. The flag is embedded in the context-menu call.
    ''' </summary>
    Private Function GetCustMemuActionList(ByVal ctraceuser)
        Dim sActionList As String
        If getPerm("", "cust_custadmin") Or ctraceuser = getLoginInfo("guid") Then
            sActionList = "Y"
        Else
            sActionList = "N"
        End If
        Return sActionList
    End Function


#Region " Web Form Designer Generated Code "

    '''<summary>
    '''    Required method for Designer support - do not modify
    '''    the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

End Class
