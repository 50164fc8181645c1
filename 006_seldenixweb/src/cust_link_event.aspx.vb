Imports System.Web.UI
Public Class cust_link_event
    Inherits System.Web.UI.Page
    Protected oList As New common.GridPage
    Protected msCGuid
    Protected sKeyWord
    Protected sEventPhase
    Protected sCustMember
    Protected sPguid
    Protected strSQL
    Protected strWhere
    Protected strOrderBy
    Protected mlngTotalRds
    Protected objRst
    Protected sGuidListString

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        common.utils.WriteAspHeader()
        '查看有没有登录
        common.utils.LoginCheck()
        ' Unlike the other filters, cguid is not a grid search; it is appended as a fixed
        ' condition after WGBuildSearchSQL.
        msCGuid = Request.QueryString("cguid") & ""

        sKeyWord = Request.QueryString("kwd") & ""
        sEventPhase = Request.QueryString("eventphase") & ""
        sCustMember = Request.QueryString("custmember") & ""
        sPguid = Request.QueryString("pguid") & ""

        oList.WGInit()
        oList.WGParamParse()

        ' Four search slots match the four WGAddSearch calls: a keyword over eventcd and eoutline,
        ' plus exact text filters on phase, member and pguid.
        oList.WGResetSearchArray(4)
        oList.WGAddSearch("eventcd,eoutline", "nkeyword", sKeyWord, "")
        oList.WGAddSearch("eventphase", "text", sEventPhase, "")
        oList.WGAddSearch("custmember", "text", sCustMember, "")
        oList.WGAddSearch("pguid", "text", sPguid, "")
        strWhere = ""
        strWhere = oList.WGBuildSearchSQL(strWhere)
        If strWhere <> "" Then
            ' Single quotes in cguid are doubled so the value stays inside the literal, for
            ' example a'b becomes 'a''b'.
            strWhere = strWhere & " and cguid= '" & Replace(msCGuid, "'", "''") & "' "
        Else
            strWhere = " cguid= '" & Replace(msCGuid, "'", "''") & "'"
        End If
        ' Events are listed newest first by eventdate unless the grid parameters choose another
        ' order.
        strOrderBy = oList.WGBuildOrderBySQL("eventdate desc", "eventdate desc")

        strSQL = "select count(gguid) from cust_event "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The total comes from a count with the same where clause, so paging agrees with the rows
        ' in the recordset.
        mlngTotalRds = common.db.getSQLCount2("", strSQL)

        ' The where and order by fragments added below begin with a space, so the table name needs
        ' no trailing space.
        strSQL = "select gguid,eventcd, eoutline,cguid,custmember,eventtype,eventphase,eventdate,attachfiles0 from cust_event"
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A non-zero OpenDbRst result stops the page with the localized database error before any
        ' columns are set up.
        If common.db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Seven column slots match the seven WGAddColumn calls; eventtype and eventphase carry
        ' "info:" keys instead of "callb", and eoutline is the only column without noWrap.
        oList.WGResetColumnArray(7)
        oList.WGAddColumn("eventcd", "callb", "eventcd", common.utils.getRes("pcrm_res", "pcrm_event_list_1"), "12%", "center", "noWrap")
        oList.WGAddColumn("eoutline", "", "eoutline", common.utils.getRes("pcrm_res", "pcrm_event_list_2"), "20%", "center", "")
        oList.WGAddColumn("custmember", "callb", "custmember", common.utils.getRes("pcrm_res", "pcrm_event_list_4"), "12%", "center", "noWrap")
        oList.WGAddColumn("eventtype", "info:cust_contact_type", "eventtype", common.utils.getRes("pcrm_res", "pcrm_event_list_5"), "12%", "center", "noWrap")
        oList.WGAddColumn("eventphase", "info:cust_event_phase", "eventphase", common.utils.getRes("pcrm_res", "cust_event_phase"), "12%", "center", "noWrap")
        oList.WGAddColumn("eventdate", "callb", "eventdate", common.utils.getRes("pcrm_res", "pcrm_event_list_6"), "12%", "center", "noWrap")
        oList.WGAddColumn("attachfiles0", "", "attachfiles0", common.utils.getRes("pman_res", "attach_file_count"), "12%", "center", "noWrap")

        oList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        ' The page drops its own reference after binding; rows are read from oList.goWGRecordSet
        ' in getTdFieldValue.
        objRst = Nothing
        ' If WGExport returns True the response ends immediately, and nothing more is written.
        If oList.WGExport(False) Then Response.End()
    End Sub

    ''' <summary>
    ''' Handles the three "callb" fields, eventdate, eventcd and custmember, and returns an empty
    ''' string for any other name.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField)
        Dim sFldName, retStr
        sFldName = aField(0)

        Select Case sFldName
            Case "eventdate"
                ' The raw date is converted to a string and formatted with FmtTime100 before
                ' display.
                retStr = common.utils.FmtTime100(oList.goWGRecordSet(sFldName).Value.ToString)
            Case "eventcd"
                If oList.gsWGShowType <> "" Then
                    ' Here ToString is used, so a database null gives an empty string rather than
                    ' an error.
                    retStr = oList.goWGRecordSet(sFldName).Value.ToString
                Else
                    retStr = Server.HtmlEncode(oList.goWGRecordSet(sFldName).Value.ToString)
                    ' An empty event code becomes &nbsp; so the showdetailcevent link remains
                    ' clickable.
                    If retStr & "" = "" Then retStr = "&nbsp;"
                    retStr = "<a href=""javascript:showdetailcevent('" & oList.goWGRecordSet("gguid").Value & "');"" >" & retStr & "</a>"
                    ' Each rendered link adds its gguid to a comma-separated list; a comma is
                    ' written only when the list already has an entry.
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").Value & ""
                End If
            Case "custmember"
                ' The custmember value is shown as the user's uname via getUserValue, not as the
                ' stored value.
                retStr = common.utils.getUserValue(oList.goWGRecordSet(sFldName).Value.ToString, "uname")
            Case Else
                retStr = ""
        End Select
        getTdFieldValue = retStr
    End Function
End Class
