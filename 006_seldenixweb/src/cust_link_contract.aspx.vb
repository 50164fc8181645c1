Imports System.Web.UI
Public Class cust_link_contract
    Inherits System.Web.UI.Page
    Protected oList As New common.GridPage
    Protected msCGuid
    Protected sKeyWord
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
        '检查权限
        If Not ((common.utils.getPerm("", "cust_contractadmin")) Or (common.utils.getPerm("", "cust_contractbrow"))) Then
            common.utils.NoPermEnd("", "cust_contractbrow")
        End If

        ' Appending "" turns a missing query value into an empty string, so an absent cguid yields
        ' the filter cguid= '' rather than an error.
        msCGuid = Request.QueryString("cguid") & ""

        sKeyWord = Request.QueryString("kwd") & ""
        sPguid = Request.QueryString("pguid") & ""

        oList.WGInit()
        oList.WGParamParse()

        ' Two search slots are reserved, one for each WGAddSearch call below; the keyword search
        ' covers both concd and conname.
        oList.WGResetSearchArray(2)
        oList.WGAddSearch("concd,conname", "nkeyword", sKeyWord, "")
        oList.WGAddSearch("pguid", "text", sPguid, "")
        strWhere = ""
        ' WGBuildSearchSQL returns only the conditions for the entered search values, and the
        ' cguid condition is then appended, so the list is always limited to the one customer.
        strWhere = oList.WGBuildSearchSQL(strWhere)
        If strWhere <> "" Then
            ' Doubling single quotes keeps the value inside the SQL literal; for example O'Neil is
            ' written as 'O''Neil'.
            strWhere = strWhere & " and cguid= '" & Replace(msCGuid, "'", "''") & "' "
        Else
            strWhere = " cguid= '" & Replace(msCGuid, "'", "''") & "'"
        End If
        ' The grid's order clause is used, with concd descending as the default (newest contract
        ' codes first).
        strOrderBy = oList.WGBuildOrderBySQL("concd desc", "concd desc")

        strSQL = "select count(gguid) from cust_contract "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The count query uses the same where clause as the row query below, so the total passed
        ' to WGBindRecordSet matches the rows that can be listed.
        mlngTotalRds = common.db.getSQLCount2("", strSQL)

        strSQL = "select gguid,concd, conname,cguid,concontact,conmember,attachfiles0 from cust_contract "

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A non-zero return from OpenDbRst is treated as failure: a localized database error is
        ' written and the response stops before any grid is built.
        If common.db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Five column slots are reserved, matching the five WGAddColumn calls; concd and conmember
        ' are marked "callb" and are the fields getTdFieldValue formats.
        oList.WGResetColumnArray(5)
        oList.WGAddColumn("concd", "callb", "concd", common.utils.getRes("pcrm_res", "pcrm_contract_list_1"), "12%", "center", "noWrap")
        oList.WGAddColumn("conname", "", "conname", common.utils.getRes("pcrm_res", "pcrm_contract_detail_2"), "20%", "center", "noWrap")
        oList.WGAddColumn("concontact", "", "concontact", common.utils.getRes("pcrm_res", "pcrm_contract_detail_4"), "12%", "center", "noWrap")
        oList.WGAddColumn("conmember", "callb", "conmember", common.utils.getRes("pcrm_res", "pcrm_contract_detail_5"), "12%", "center", "noWrap")
        oList.WGAddColumn("attachfiles0", "", "attachfiles0", common.utils.getRes("pman_res", "attach_file_count"), "12%", "center", "noWrap")

        ' Me is passed along with the recordset, and getTdFieldValue later reads rows through
        ' oList.goWGRecordSet, not objRst.
        oList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing
        ' When WGExport returns True the response is ended here, so nothing more is written after
        ' it.
        If oList.WGExport(False) Then Response.End()
    End Sub

    ''' <summary>
    ''' aField(0) holds the field name; concd and conmember get formatted text, and every other
    ''' field returns an empty string.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField)
        Dim sFldName, retStr
        sFldName = aField(0)

        Select Case sFldName
            Case "concd"
                ' With a non-empty gsWGShowType the plain code is returned; otherwise it is
                ' HTML-encoded and wrapped in a showdetailccontract link keyed by gguid.
                If oList.gsWGShowType <> "" Then
                    retStr = oList.goWGRecordSet(sFldName).Value
                Else
                    retStr = Server.HtmlEncode(oList.goWGRecordSet(sFldName).Value & "")
                    ' An empty code becomes &nbsp; so the link still has visible content.
                    If retStr & "" = "" Then retStr = "&nbsp;"
                    retStr = "<a href=""javascript:showdetailccontract('" & oList.goWGRecordSet("gguid").Value & "');"" >" & retStr & "</a>"
                    ' Only the link branch collects gguids, comma-separated in row order; after
                    ' rows A and B the string is "A,B".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").Value & ""
                End If

            Case "conmember"
                ' The stored conmember value is mapped through getUserValue with "uname" instead
                ' of being shown raw.
                retStr = common.utils.getUserValue(oList.goWGRecordSet("conmember").Value.ToString, "uname")

            Case Else
                retStr = ""
        End Select
        getTdFieldValue = retStr
    End Function
End Class
