Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class cust_edit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both are upper-cased from the query string, so later checks compare against "VIEW", "ADD",
    ''' "EDIT" and "DELETE" whatever case the caller used.
    ''' </summary>
    Protected sAction, sActionType
    ''' <summary>
    ''' cguid holds the gguid of the cust row this request works on. For a submitted add it is
    ''' replaced by a freshly generated gguid before the insert.
    ''' </summary>
    Protected cguid, strSql, objRst, bSubmit, bAutoExtendBugrcd, sLockFlag, bDeleteFlag
    ''' <summary>
    ''' sNoRecordMsg is filled when the requested row is missing, and also after a successful
    ''' delete.
    ''' </summary>
    Protected sMsg, msMsg, sNoRecordMsg, sCTraceUserGuid
    Protected sReadForLst, sReadForTxt, sClass
    ''' <summary>
    ''' One oEdit instance per request holds every action and control set up in Page_Load; later
    ''' steps load, parse and build SQL through it.
    ''' </summary>
    Protected oEdit As New seldenix.common.EditPage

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
    ''' <summary>
    ''' Runs in this order: register actions and controls, pick the action, load or parse data,
    ''' write to the database, then redirect after a submit.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        WriteAspHeader()
        ' The login check comes before any query parameter is read or any database work is done.
        LoginCheck()
        ' Appending "" turns a missing parameter into an empty string instead of Nothing.
        cguid = Request.QueryString("cguid") & ""
        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")
        ' Only a missing act falls back to VIEW. For example, ?act=edit without acttype keeps
        ' sActionType as "".
        If sAction = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If
        ' Only submit=Y, in any case, marks a postback to be saved. Any other value renders the
        ' form.
        If UCase(Request.QueryString("submit")) = "Y" Then bSubmit = True Else bSubmit = False
        oEdit.WEInit(cguid, "frmcustadd", "../")

        ' The 4 passed here matches the four WEAddAction calls that follow.
        oEdit.WEResetActionsArray(4)
        oEdit.WEAddAction("VIEW", "VIEW", "")
        ' The SUBMIT/ADD field list differs from the MODIFY/EDIT list only by the trailing btime.
        oEdit.WEAddAction("SUBMIT", "ADD", "custcd,[custname],custemail,homepage" _
                          & ",address,zipcode,person1,tel1,sex1,department1,position1,email1,mobile1" _
                          & ",person2,tel2,sex2,department2,position2,email2,mobile2" _
                          & ",[crelation],[ctype],cindustry,ccountry,cprovince,cgettype,ccomkind,cmembercount,comphone,comfax" _
                          & ",custbankname,custbankaccount,custtaxnumber,custmemo" _
                          & ",cuser,ctraceuser,state,btime")
        oEdit.WEAddAction("MODIFY", "EDIT", "custcd,[custname],custemail,homepage" _
                                       & ",address,zipcode,person1,tel1,sex1,department1,position1,email1,mobile1" _
                                       & ",person2,tel2,sex2,department2,position2,email2,mobile2" _
                                       & ",[crelation],[ctype],cindustry,ccountry,cprovince,cgettype,ccomkind,cmembercount,comphone,comfax" _
                                       & ",custbankname,custbankaccount,custtaxnumber,custmemo" _
                                       & ",cuser,ctraceuser,state")
        oEdit.WEAddAction("DELETE", "DELETE", "")
        ' 37 matches the number of WEAddControl and WEAddControlExt calls below. Update both
        ' together when adding or removing a field.
        oEdit.WEResetControlsArray(37)

        oEdit.WEAddControl("custcd", "custcd", "CODEINPUT", "CUST", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_list_1"), "13", True, "width:120px", "colspan=3")
        oEdit.WEAddControl("custname", "custname", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_list_2"), "200", True, "width:735px", "colspan=7")
        oEdit.WEAddControlExt("crelation", "crelation", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_3"), "", True, "width:120px", "", False, True, "", "cust_relation", "", "", "")
        oEdit.WEAddControlExt("ctype", "ctype", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_5"), "", True, "width:120px", "", False, True, "", "cust_type", "", "", "")
        oEdit.WEAddControlExt("cindustry", "cindustry", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_4"), "", True, "width:120px", "", False, True, "", "cust_industry", "", "", "")
        ' The INFO selects pass a list key such as cust_type in this argument. The country select
        ' passes the cprovince control name there instead.
        oEdit.WEAddControlExt("ccountry", "ccountry", "SELECT", "COUNTRY", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_7"), "", True, "width:120px", "", False, True, "", "cprovince", "", "", "")
        oEdit.WEAddControl("cprovince", "cprovince", "SELECT", "PROVINCE", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_9"), "", True, "width:120px", "")
        oEdit.WEAddControlExt("cgettype", "cgettype", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_from"), "", True, "width:120px", "", False, True, "", "cust_gettype", "", "", "")
        oEdit.WEAddControlExt("ccomkind", "ccomkind", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_property"), "", True, "width:120px", "", False, True, "", "cust_comkind", "", "", "")
        oEdit.WEAddControlExt("cmembercount", "cmembercount", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_members"), "", True, "width:120px", "", False, True, "", "cust_membercount", "", "", "")
        oEdit.WEAddControl("comphone", "comphone", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_office_tel"), "50", True, "width:120px", "")
        oEdit.WEAddControl("comfax", "comfax", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_office_fax"), "50", True, "width:120px", "")
        oEdit.WEAddControl("address", "address", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_8"), "200", True, "width:735px", "colspan=7")
        oEdit.WEAddControl("zipcode", "zipcode", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_10"), "50", True, "width:120px", "")
        oEdit.WEAddControl("custemail", "custemail", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_email"), "50", True, "width:325px", "colspan=3")
        oEdit.WEAddControl("homepage", "homepage", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_6"), "200", True, "width:325px", "colspan=3")
        ' The memo is the only text field given 65535 as its size and False in the flag that the
        ' other text inputs set to True.
        oEdit.WEAddControl("custmemo", "custmemo", "UCONTROL", "MEDIT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_15"), "65535", False, "width:735px;height:60px", "colspan=7")

        ' Passes the logged-in user's gguid in the same argument position where btime passes Now.
        oEdit.WEAddControlExt("ctraceuser", "ctraceuser", "SELECT", "USER", "VARCHAR", getRes("pcrm_res", "pcrm_trace_man"), "", False, "width:120px", "", False, True, "", "", "", getLoginInfo("gguid"), "")


        oEdit.WEAddControl("person1", "person1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_name"), "50", True, "width:100px", "")
        oEdit.WEAddControl("tel1", "tel1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_13"), "50", True, "width:100px", "")
        oEdit.WEAddControlExt("sex1", "sex1", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_sex"), "", True, "width:100px", "", False, True, "", "SEX", "", "", "")
        oEdit.WEAddControl("department1", "department1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_department"), "50", True, "width:100px", "")
        oEdit.WEAddControl("position1", "position1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_duty"), "50", True, "width:100px", "")
        oEdit.WEAddControl("email1", "email1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_14"), "50", True, "width:100px", "")
        oEdit.WEAddControl("mobile1", "mobile1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_mobile"), "50", True, "width:100px", "")
        oEdit.WEAddControl("person2", "person2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_name"), "50", True, "width:100px", "")
        oEdit.WEAddControl("tel2", "tel2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_13"), "50", True, "width:100px", "")
        oEdit.WEAddControlExt("sex2", "sex2", "SELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_sex"), "", True, "width:100px", "", False, True, "", "SEX", "", "", "")
        oEdit.WEAddControl("department2", "department2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_department"), "50", True, "width:100px", "")
        oEdit.WEAddControl("position2", "position2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_duty"), "50", True, "width:100px", "")
        oEdit.WEAddControl("email2", "email2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_14"), "50", True, "width:100px", "")
        oEdit.WEAddControl("mobile2", "mobile2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_mobile"), "50", True, "width:100px", "")
        oEdit.WEAddControl("custbankname", "custbankname", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_bank"), "200", True, "width:325px", "colspan=3")
        oEdit.WEAddControl("custbankaccount", "custbankaccount", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_bank_no"), "200", True, "width:120px", "")
        oEdit.WEAddControl("custtaxnumber", "custtaxnumber", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_tax"), "50", True, "width:120px", "")


        oEdit.WEAddControlExt("state", "state", "SELECT", "INFO", "VARCHAR", getRes("sysconfig_res", "strproj_valid"), "", True, "width:120px", "", False, True, "", "VALID", "", "", "")
        oEdit.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("pcrm_res", "pcrm_contract_detail_11"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        ' Called only after every action and control is registered, with the action type and
        ' action resolved above.
        oEdit.WELoadAction(sActionType, sAction)

        If sAction = "ADD" Then oEdit.WESetAddModel(True)
        sLockFlag = ""

        bDeleteFlag = False


        ' Without a submit, the form is filled for display. Existing rows come from the database,
        ' and new rows come from session and defaults.
        If Not bSubmit Then
            If sAction <> "ADD" Then
                ' This branch also runs for DELETE, so the row is read before DeleteData removes
                ' it further down.
                strSql = "select * from cust where gguid=" & SqlEncode(cguid)
                ' A non-zero return from OpenDbRst means the query failed. Response.End stops the
                ' page, so no later step runs.
                If OpenDbRst(, strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If

                ' eof means no cust row has this gguid. The form stays unloaded and only the
                ' no-record message is set.
                If Not (objRst.eof) Then
                    oEdit.WELoadDataFromRst(objRst)
                    ' The raw ctraceuser gguid is kept separately from the control value.
                    sCTraceUserGuid = objRst("ctraceuser").value & ""
                Else
                    sNoRecordMsg = getRes("pub_res", "gsMSG_ComNoRecord")
                End If
            End If

            If sAction = "ADD" Then
                oEdit.WELoadDataFromSession()
                oEdit.WESetControlValue("state", 12, "Y")
                oEdit.WELoadDefaultValue()
            End If
        Else
            oEdit.WEParseData()
            ' Users without cust_custadmin cannot choose another trace user. Whatever was posted,
            ' ctraceuser is overwritten with their own gguid before the data is saved to session
            ' and analysed.
            If (sAction = "ADD" Or sAction = "EDIT") AndAlso Not getPerm("", "cust_custadmin") Then oEdit.WESetControlValue("ctraceuser", 12, getLoginInfo("gguid"))
            oEdit.WESaveDataToSession()
            oEdit.WEAnalyseData()


        End If

        'ADD
        If sAction = "ADD" And bSubmit Then
            cguid = GetGGUID()
            strSql = "insert into cust(gguid,custcd,custname,btime,cuser) values" _
                & " ('" & cguid & "','','',"
            strSql = strSql & SDateTimeEnc(GetNowTime) & ",'" _
                & getLoginInfo("gguid") & "')"
            ExecuteSQL(, strSql)

            strSql = "update cust set " & oEdit.WEBuildUpdateSQL() _
                & " where gguid='" & cguid & "'"
            ExecuteSQL(, strSql)
            'Write Log
            WriteLog2(getRes("sysconfig_res", "LOGTP_CUSTMANAGE"), getRes("pcrm_res", "pcrm_cust_add"), 2, "")
        End If

        'EDIT
        If sAction = "EDIT" And bSubmit Then
            ' Both EDIT and ADD end with the same WEBuildUpdateSQL output, so the posted-field
            ' handling is shared.
            strSql = "update cust set " & oEdit.WEBuildUpdateSQL() _
                & " where gguid=" & SqlEncode(cguid)
            ExecuteSQL(, strSql)
            WriteLog2(getRes("sysconfig_res", "LOGTP_CUSTMANAGE"), getRes("pcrm_res", "pcrm_cust_edit"), 2, "")
        End If

        If (sAction = "ADD" Or sAction = "EDIT") AndAlso Not getPerm("", "cust_custadmin") Then
            oEdit.WESetControlValue("ctraceuser", 16, "Y")
        End If


        ' DELETE is not tied to bSubmit. A plain act=delete link deletes the row and then shows
        ' the page as VIEW with the returned message.
        If sAction = "DELETE" Then
            sMsg = DeleteData(cguid)
            sActionType = "VIEW"
            sAction = "VIEW"
        End If


        ' Response.Redirect with one argument ends the response. An ADD therefore goes only to the
        ' detail frame, and every other submit reloads this page in view mode for the same cguid.
        If bSubmit Then
            If sAction = "ADD" Then
                Response.Redirect("cust_detail_frame.aspx?cguid=" & cguid & "&" & getReturnUrlUrl())
            End If
            Response.Redirect("cust_edit.aspx?act=view&acttype=view&cguid=" & cguid)
        End If

    End Sub

    ''' <summary>
    ''' Returns an error text and deletes nothing if the customer still has events or contracts.
    ''' Otherwise it returns "" after deleting the row. For example, a customer with 2 cust_event
    ''' rows gets the strCust_DErr_Event text, and the contract check is never run.
    ''' </summary>
    Public Function DeleteData(cguid)
        Dim strSql
        strSql = "select count(gguid) from cust_event where cguid=" & SqlEncode(cguid) & ""
        If getSQLCount2(, strSql) > 0 Then
            DeleteData = getRes("pcrm_res", "strCust_DErr_Event")
            Exit Function
        End If

        strSql = "select count(gguid) from cust_contract where cguid=" & SqlEncode(cguid) & ""
        ' The contract check runs only after the event check passed.
        If getSQLCount2(, strSql) > 0 Then
            DeleteData = getRes("pcrm_res", "strCust_DErr_Contract")
            Exit Function
        End If

        'Delete record
        strSql = "delete from cust where gguid=" & SqlEncode(cguid) & ""
        ExecuteSQL(, strSql)

        ' An empty string signals success, and bDeleteFlag records that the row is gone.
        DeleteData = ""
        bDeleteFlag = True

        ' After the cust row is removed, bugr and reqr rows that pointed at it get their custguid
        ' blanked instead of being deleted.
        strSql = "update bugr set custguid = '' where custguid=" & SqlEncode(cguid) & ""
        ExecuteSQL(, strSql)

        strSql = "update reqr set custguid = '' where custguid=" & SqlEncode(cguid) & ""
        ExecuteSQL(, strSql)

        ' The page now shows the no-record message, because the row it was viewing no longer
        ' exists.
        sNoRecordMsg = getRes("pub_res", "gsMSG_ComNoRecord")
        WriteLog2(getRes("sysconfig_res", "LOGTP_CUSTMANAGE"), getRes("pcrm_res", "pcrm_cust_del"), 2, "")
    End Function
End Class
