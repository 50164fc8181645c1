Imports System.Web
Imports seldenix.common

''' <summary>
''' Shows, adds, edits and deletes one proj_order record, with the mode taken from the act and
''' acttype query values. Page_Load checks login and permissions, then registers four actions and 25
''' form controls on the shared EditPage helper before loading the mode. On a plain request it fills
''' the controls from the stored row, or from session values and defaults when adding. On a submit
''' it parses the posted form and upload, writes proj_order and saves attachments under category
''' PORDER keyed by the order's gguid, then redirects to view mode. userInProj checks whether a
''' value matches the first column of any project member row.
''' </summary>
Public Class porder_edit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These are declared without a type, so each is Object and used late-bound; being Protected,
    ''' the page markup can read values Page_Load sets here, such as sMsg, sNoRecordMsg and
    ''' bDeleteFlag.
    ''' </summary>
    Protected sAction, sActionType, sFileGuid, sDeleteFile, fbDeleteFile, pguid, vguid, fguid, sGguid, sProjGuid, sPvguid, sPfType, sPfCaption, sPfFileguid, sMakeuser, sMakedate, sCheckuser, sCheckdate, sState, sUguid, sBtime, sMtime, strSql, objRst, bSubmit, bAutoExtendBugrcd, sLockFlag, bDeleteFlag, sMsg, sNoRecordMsg
    Protected oedit As New seldenix.common.EditPage
    ''' <summary>
    ''' On a submit, doRequest runs before WEParseData; saveAllFile and delAllFile key stored files
    ''' by the category PORDER and the order's gguid.
    ''' </summary>
    Protected oupload As New seldenix.common.upload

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
        'Put user code to initialize the page here
        Call utils.WriteAspHeader()
        Call utils.LoginCheck()
        ' pguid is read only from the query string, while Request("fguid") also looks in the
        ' posted form and cookies; appending "" turns a missing value into an empty string.
        pguid = Request.QueryString("pguid") & ""
        fguid = Request("fguid") & ""
        ' Either permission lets the user in; if neither is held, NoPermEnd is called with the
        ' view permission.
        If Not (utils.getPerm("", "sys_order_admin") Or utils.getPerm("", "sys_order_view")) Then
            Call utils.NoPermEnd("", "sys_order_view")
        End If
        ' UCase makes the mode checks case-insensitive, so act=edit is handled as EDIT.
        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")
        ' With no act value the page always falls back to view mode, whatever acttype says.
        If sAction = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If
        ' Every mode other than VIEW needs the admin permission, so holders of only the view
        ' permission can just look.
        If sAction <> "VIEW" And Not utils.getPerm("", "sys_order_admin") Then
            Call utils.NoPermEnd("", "sys_order_admin")
        End If
        ' Any casing of submit=Y marks the request as a form post; without it the page only
        ' displays data.
        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If
        bDeleteFlag = False
        Call oedit.WEInit(pguid, "frmporderadd", "../")
        ' The 4 matches the four WEAddAction calls below.
        Call oedit.WEResetActionsArray(4)
        Call oedit.WEAddAction("VIEW", "VIEW", "")
        ' Add and edit expose the same column list, so a column added to one list should normally
        ' be added to the other.
        Call oedit.WEAddAction("SUBMIT", "ADD", "orderdate,ordercd,cguid,[ordername],pguid,vguid,orderfee,[contactman],[masterman],orderworktime,developworktime,[state],[ordertype],calculatetype,exchangedate,checkdate,hastendate,getmoneydate,ordersenddate,confirmdate,orderstartdate,orderenddate,confirmcd,fileguid,ordermemo")
        Call oedit.WEAddAction("MODIFY", "EDIT", "orderdate,ordercd,cguid,[ordername],pguid,vguid,orderfee,[contactman],[masterman],orderworktime,developworktime,[state],[ordertype],calculatetype,exchangedate,checkdate,hastendate,getmoneydate,ordersenddate,confirmdate,orderstartdate,orderenddate,confirmcd,fileguid,ordermemo")
        Call oedit.WEAddAction("DELETE", "DELETE", "")
        ' The 25 matches the number of controls registered below; registering another control
        ' needs a larger count.
        Call oedit.WEResetControlsArray(25)

        Call oedit.WEAddControl("orderdate", "orderdate", "UCONTROL", "DATE", "DATE", utils.getRes("pman_res", "Proj_Order_Date"), "", True, "width:260px", "colspan=3")
        Call oedit.WEAddControlExt("cguid", "cguid", "USELECT", "CUST", "VARCHAR", utils.getRes("pcrm_res", "pcrm_cust_detail_1"), "", True, "width:210px", "colspan=3", False, True, "", "width:260px", "", "", "")
        Call oedit.WEAddControl("ordercd", "ordercd", "CODEINPUT", "PROJ_ORDER", "NVARCHAR", utils.getRes("pman_res", "Proj_Order_Code"), "50", True, "width:150px", "colspan=3")
        Call oedit.WEAddControl("ordername", "ordername", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "Proj_Order_Name"), "200", True, "width:625px", "colspan=7")
        Call oedit.WEAddControl("pguid", "pguid", "SELECT", "PROJ", "VARCHAR", utils.getRes("login_res", "msNOPERM_PROJECT"), "", True, "width:260px", "colspan=3")
        Call oedit.WEAddControl("vguid", "vguid", "SELECT", "PVER", "VARCHAR", utils.getRes("mytask_res", "ptMYTSK_B_Title4"), "", True, "width:260px", "colspan=3")
        Call oedit.WEAddControl("orderfee", "orderfee", "INPUT", "MONEY", "MONEY", utils.getRes("pman_res", "Proj_Order_Fee"), "922337203685477", True, "width:260px", "colspan=3")
        Call oedit.WEAddControl("contactman", "contactman", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "Proj_Contact_Man"), "50", True, "width:260px", "colspan=3")
        Call oedit.WEAddControl("masterman", "masterman", "INPUT", "TEXT", "NVARCHAR", utils.getRes("task_res", "ptTASK_ACT_MAN"), "50", True, "width:260px", "colspan=3")
        Call oedit.WEAddControlExt("orderworktime", "orderworktime", "INPUT", "DOUBLE", "INT", utils.getRes("pman_res", "Proj_Order_Worktime"), "2147483647", True, "width:260px", "colspan=3", True, True, "", "Y", "", "0", "")
        Call oedit.WEAddControlExt("developworktime", "developworktime", "INPUT", "DOUBLE", "INT", utils.getRes("pman_res", "Proj_Develop_Worktime"), "2147483647", True, "width:260px", "colspan=3", True, True, "", "Y", "", "0", "")
        Call oedit.WEAddControlExt("state", "state", "SELECT", "INFO", "NVARCHAR", utils.getRes("bugr_res", "ptSTATUS"), "", True, "width:260px", "colspan=3", False, True, "B", "orderstate", "", "", "")
        Call oedit.WEAddControlExt("ordertype", "ordertype", "SELECT", "INFO", "NVARCHAR", utils.getRes("pman_res", "Proj_Order_Type"), "", True, "width:260px", "colspan=3", False, True, "B", "order_type", "", "", "")
        Call oedit.WEAddControlExt("calculatetype", "calculatetype", "SELECT", "INFO", "NVARCHAR", utils.getRes("pman_res", "Proj_Calculate_Type"), "", True, "width:260px", "colspan=3", False, True, "B", "calculatetype", "", "", "")
        Call oedit.WEAddControl("exchangedate", "exchangedate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_exchangedate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("checkdate", "checkdate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_checkdate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("hastendate", "hastendate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_hastendate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("getmoneydate", "getmoneydate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_getmoneydate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("ordersenddate", "ordersenddate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_ordersenddate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("confirmdate", "confirmdate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_confirmdate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("orderstartdate", "orderstartdate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_orderstartdate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("orderenddate", "orderenddate", "UCONTROL", "TIME", "DATE", utils.getRes("pman_res", "proj_order_orderenddate"), "", True, "width:70px", "")
        Call oedit.WEAddControl("confirmcd", "confirmcd", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "proj_order_confirmcd"), "50", True, "width:260px", "colspan=3")
        Call oedit.WEAddControl("ordermemo", "ordermemo", "UCONTROL", "MEDIT", "VARCHAR", utils.getRes("pman_res", "Proj_Memo_Title"), "65535", False, "width:625px;height:90px", "colspan=7")
        ' The attachment control posts as attachfiles0 and uses the PORDER category, the same
        ' category passed to saveAllFile and delAllFile below.
        Call oedit.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", utils.getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", "PORDER", "", "", "")
        ' The mode is loaded only after every action and control is registered.
        Call oedit.WELoadAction(sActionType, sAction)
        If sAction = "ADD" Then
            Call oedit.WESetAddModel(True)
        End If
        sLockFlag = ""
        bDeleteFlag = False
        bAutoExtendBugrcd = True
        If Not bSubmit Then
            If sAction <> "ADD" Then
                ' Doubling single quotes keeps fguid inside the SQL literal; for example a'b
                ' becomes a''b.
                strSql = "select * from proj_order where gguid='" & Replace(fguid, "'", "''") & "'"
                ' Any nonzero return is treated as a failure and stops the response before the
                ' recordset is used.
                If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If
                If Not objRst.eof Then
                    Call oedit.WELoadDataFromRst(objRst)
                Else
                    ' An id that matches no row leaves the controls empty and sets sMsg for the
                    ' markup to show.
                    sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
            End If
            If sAction = "ADD" Then
                ' Session values saved by an earlier submit are loaded first, so the four defaults
                ' set next always override them.
                Call oedit.WELoadDataFromSession()
                Call oedit.WESetControlValue("state", 12, "B")
                Call oedit.WESetControlValue("orderfee", 12, "0")
                Call oedit.WESetControlValue("orderworktime", 12, "0")
                Call oedit.WESetControlValue("developworktime", 12, "0")
            End If
            ' The project id for the helper comes from the loaded pguid control value, not from
            ' the query string.
            oedit.gsWEPGuid = oedit.WEGetControlValue("pguid", 12)
        Else
            ' Uploaded files are read first, then the form is parsed, kept in session for a later
            ' add screen, and checked.
            Call oupload.doRequest()
            Call oedit.WEParseData()
            Call oedit.WESaveDataToSession()
            Call oedit.WEAnalyseData()
        End If
        ' This runs in every mode; when adding, fguid may still be empty here and is set again
        ' once the new gguid exists.
        Call oedit.WESetControlValue("fileguid", 16, fguid)

        ' A row holding only gguid and btime is inserted first, then files are saved under the new
        ' gguid and the update fills in the fields; fguid now holds the new id, so the redirect
        ' below opens the new record.
        If sAction = "ADD" And bSubmit Then
            fguid = utils.GetGGUID()
            strSql = "insert into proj_order (gguid,btime) values ('" & fguid & "',"
            strSql = strSql & utils.SDateTimeEnc(utils.GetNowTime()) & ")"
            Call db.ExecuteSQL("", strSql)
            Call oedit.WESetControlValue("fileguid", 16, fguid)
            Call oupload.saveAllFile("PORDER", fguid)
            strSql = "update proj_order set " & oedit.WEBuildUpdateSQL() & " where gguid='" & fguid & "'"
            Call db.ExecuteSQL("", strSql)
            Call utils.WriteLog2(utils.getRes("pman_res", "order_manage"), utils.getRes("pman_res", "straddprojorder"), 3, fguid)
        End If

        If sAction = "EDIT" And bSubmit Then
            ' Attachments are saved before the row update, using the fguid from the request.
            Call oupload.saveAllFile("PORDER", fguid)
            strSql = "update proj_order set " & oedit.WEBuildUpdateSQL() & " where gguid='" & Replace(fguid, "'", "''") & "'"
            Call db.ExecuteSQL("", strSql)
            Call utils.WriteLog2(utils.getRes("pman_res", "order_manage"), utils.getRes("pman_res", "streditprojorder"), 3, fguid)
        End If

        If sAction = "DELETE" Then
            ' The row is removed before its files; the mode then switches to VIEW, and bDeleteFlag
            ' and sNoRecordMsg tell the markup the record is gone.
            strSql = "delete proj_order where gguid='" & Replace(fguid, "'", "''") & "'"
            Call db.ExecuteSQL("", strSql)
            Call oupload.delAllFile("PORDER", fguid)
            sActionType = "VIEW"
            sAction = "VIEW"
            Call utils.WriteLog2(utils.getRes("pman_res", "order_manage"), utils.getRes("pman_res", "strdelprojorder"), 3, fguid)
            bDeleteFlag = True
            sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
        End If

        ' Only submits redirect, which by default ends the response; a delete is not a submit, so
        ' it renders in place in view mode.
        If bSubmit Then
            Response.Redirect("porder_edit.aspx?act=view&acttype=view&pguid=" & pguid & "&fguid=" & fguid & "&" & utils.getReturnUrlUrl())
        End If
    End Sub

    ''' <summary>
    ''' Loops over utils.getPMemList(pguid) and returns True at the first row whose first column
    ''' equals svalue; an empty list gives False.
    ''' </summary>
    Function userInProj(ByVal svalue, ByVal pguid)
        Dim olist, orow
        olist = utils.getPMemList(pguid)
        For Each orow In olist
            If orow(0) = svalue Then
                userInProj = True
                Exit Function
            End If
        Next
        userInProj = False
    End Function

End Class
