Imports System
Imports Microsoft.VisualBasic
Imports seldenix.common
Imports seldenix.common.utils
Imports seldenix.common.db
Imports System.Web

''' <summary>
''' Serves one customer contract record for viewing, adding, editing or deleting, depending on the
''' act and acttype query values. Page_Load first checks permissions and finds the contract key in
''' the query string or the posted form. It then describes the form's actions and controls to the
''' EditPage helper. On a plain request it fills the controls from the database, or for ADD from
''' session. On a submit it parses, validates and writes the record and its attached files through
''' the upload helper, then redirects to the view page so that a refresh does not post the data
''' again. getCustValue reads a single column of one customer row.
''' </summary>
Public Class ccontract_edit
    Inherits System.Web.UI.Page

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
    Protected sAction, sActionType, sFileGuid, sDeleteFile, fbDeleteFile
    ''' <summary>
    ''' cguid is the customer key and conguid the contract key. Both are kept as strings by
    ''' appending "" to the request values.
    ''' </summary>
    Protected cguid, conguid, strSql, objRst
	Protected bSubmit, bAutoExtendBugrcd
    Protected sLockFlag, bDeleteFlag
    Protected sMsg, sNoRecordMsg
    ''' <summary>
    ''' Reads multipart posts, so form fields are taken from here rather than Request.Form when
    ''' files are uploaded.
    ''' </summary>
    Protected oForm As New upload         'form提交处理类
    Protected oEdit As New EditPage      '表单数据保存处理类
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()

		' Viewing needs either the contract admin or the browse permission. The DELETE and EDIT
		' actions are checked again below for admin alone.
		If Not (getPerm("", "cust_contractadmin") Or getPerm("", "cust_contractbrow")) Then Call NoPermEnd("", "cust_contractbrow")
        cguid = Request.QueryString("cguid") & ""
        conguid = Request.QueryString("conguid") & ""
        ' A posted form can carry the contract key in its "ccontract" field when the query string
        ' lacks it. Multipart bodies cannot be read through Request.Form, so they go through
        ' oForm.
        If conguid = "" Then
            If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                If InStr(LCase(Request.ServerVariables("HTTP_CONTENT_TYPE")), "multipart/form-data") > 0 Then
                    conguid = oForm.getForm("ccontract") & ""
                Else
                    conguid = Request.Form("ccontract") & ""
                End If
            End If
        End If
		sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")
        ' With no act given, the page falls back to read-only VIEW.
        If sAction = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If
        If (sAction = "DELETE" Or sAction = "EDIT") And Not getPerm("", "cust_contractadmin") Then Call NoPermEnd("", "cust_contractadmin")
		' Only submit=Y makes the page save, so a plain EDIT or ADD request just shows the form.
		If UCase(Request.QueryString("submit")) = "Y" Then bSubmit = True Else bSubmit = False
		bDeleteFlag = False

		'初始化表单数据
        With oEdit
            .WEInit(cguid, "frmbgadd", "../") '"../"要根据实际情况调整
            ' The array sizes match the counts that follow: four actions here and eleven controls
            ' at the next reset.
            .WEResetActionsArray(4)
            .WEAddAction("VIEW", "VIEW", "")
            ' ADD and EDIT take the same field list. A control added or removed below must also be
            ' changed in both lists.
            .WEAddAction("SUBMIT", "ADD", "concd,[conname],[txtcustid2],[concontact],[conmember],[pguid],[condate],concontent,conmemo,cuser,[state],fileguid")
            .WEAddAction("MODIFY", "EDIT", "concd,[conname],[txtcustid2],[concontact],[conmember],[pguid],[condate],concontent,conmemo,cuser,[state],fileguid")
            .WEAddAction("DELETE", "DELETE", "")
            .WEResetControlsArray(11)
            .WEAddControl("concd", "concd", "CODEINPUT", "CUST_CONT", "NVARCHAR", getRes("pcrm_res", "pcrm_contract_detail_1"), "50", True, "width:190px", "colspan=7")
            ' The form field txtcustid2 is stored in the cguid column.
            .WEAddControlExt("txtcustid2", "cguid", "USELECT", "CUST", "VARCHAR", getRes("pcrm_res", "pcrm_cust_detail_1"), "", True, "width:190px", "colspan=3", False, True, "", "width:190px", "", "", "")
            .WEAddControl("conname", "conname", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_contract_detail_2"), "50", True, "width:190px", "colspan=3")
            .WEAddControl("concontact", "concontact", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_contract_detail_4"), "200", True, "width:190px", "colspan=3")
            .WEAddControl("conmember", "conmember", "SELECT", "USER", "NVARCHAR", getRes("pcrm_res", "pcrm_contract_detail_5"), "", True, "width:190px", "colspan=3")
            .WEAddControl("pguid", "pguid", "SELECT", "PROJ", "VARCHAR", getRes("pcrm_res", "pcrm_contract_detail_6"), "", True, "width:190px", "colspan=3")
            .WEAddControl("condate", "condate", "UCONTROL", "DATE", "DATE", getRes("pcrm_res", "pcrm_contract_detail_7"), "", True, "", "colspan=3")
            .WEAddControl("concontent", "concontent", "UCONTROL", "MEDIT", "NVARCHAR", getRes("pcrm_res", "pcrm_contract_detail_8"), "65535", False, "width:580px;height:60px", "colspan=7")
            .WEAddControl("conmemo", "conmemo", "UCONTROL", "MEDIT", "NVARCHAR", getRes("pcrm_res", "pcrm_contract_detail_9"), "65535", False, "width:580px;height:60px", "colspan=7")
            .WEAddControlExt("state", "state", "SELECT", "INFO", "NVARCHAR", getRes("sysconfig_res", "strproj_valid"), "", True, "width:190px", "colspan=3", False, True, "", "VALID", "", "", "")
            ' The attachments control posts as attachfiles0 and files its uploads under the
            ' CCONTRACT category.
            .WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", "CCONTRACT", "", "", "")

            .WELoadAction(sActionType, sAction)
            If sAction = "ADD" Then
                .WESetAddModel(True)
            End If
            sLockFlag = ""
			bDeleteFlag = False
            bAutoExtendBugrcd = True
            If Not bSubmit Then
                '如果不是进行保存提交操作则从数据库中读取数据到表单域中
                If sAction <> "ADD" Then
                    ' Single quotes are doubled, so a key such as a'b is sent as a''b inside the
                    ' literal.
                    strSql = "select * from cust_contract where gguid='" & Replace(conguid, "'", "''") & "'"
                    ' A nonzero return means the query failed, and the page stops with a bare
                    ' error text.
                    If OpenDbRst("", strSql, objRst, False) <> 0 Then
                        Response.Write("DataBase Error!")
                        Response.End()
                    End If
                    If Not objRst.eof Then
                        .WELoadDataFromRst(objRst)
                    Else
                        ' An unknown key shows the no-record message instead of empty fields.
                        sMsg = getRes("pub_res", "gsMSG_ComNoRecord")
                    End If
                End If

                '如果是新增操作，则首先从应用Session中读缓存的值，并初始化其它值
                If sAction = "ADD" Then
                    ' A new contract starts from session values cached by an earlier failed
                    ' submit. The state then defaults to "Y" and the customer comes from the query
                    ' string.
                    .WELoadDataFromSession()
                    '新增的客户编号，客户名称以cust中的为准,若后续还有修改，则需考虑一致性
                    .WESetControlValue("state", 12, "Y")
                    .WESetControlValue("txtcustid2", 12, cguid)
                End If
            Else
                '读取用户填写的表单数据
                '上传表单提交
                oForm.doRequest()
                '从表单中读取所有的控件值到表单域中
                .WEParseData()
                '保存至应用Session中
                .WESaveDataToSession()
                '分析数据的合法性，如必输项是否填写,日期、数字的校验等
                .WEAnalyseData()
             End If
            ' For ADD the key is still empty here, so it is set again once the new key exists.
            .WESetControlValue("fileguid", 16, conguid)
            '保存数据，在此需要处理对数据库的操作，插入、更新记录
            If sAction = "ADD" And bSubmit Then
                '自动生成编号
                conguid = utils.GetGGUID()
                '插入一条记录，所有必输、主键、外键字段，若前台没有，需要事先给值，以免非空时数据库操作出错
                strSql = "insert into cust_contract (gguid,btime,cuser) values ('" & conguid & "',"
                strSql = strSql & utils.SDateTimeEnc(utils.GetNowTime()) & ",'" & utils.getLoginInfo("gguid") & "')"
                ExecuteSQL("", strSql)
                .WESetControlValue("fileguid", 16, conguid)
                ' Uploaded files are linked to the contract only after its new key is known.
                oForm.saveAllFile("CCONTRACT", conguid)
                '用常规方法更新所有字段，并处理日期、数字、选择框（设默认值，如0、‘N',不允许为空）等非空字段
                strSql = "update cust_contract set " & .WEBuildUpdateSQL() & " where gguid='" & conguid & "'"
                ExecuteSQL("", strSql)
            End If
			' The update sets all mapped form fields on the existing row.
			If sAction = "EDIT" And bSubmit Then
                oForm.saveAllFile("CCONTRACT", conguid)
				'常规更新，更新所有表单域
                strSql = "update cust_contract set " & .WEBuildUpdateSQL() & " where gguid='" & Replace(conguid, "'", "''") & "'"
				ExecuteSQL("", strSql)
			End If

            '删除操作，完成完全删除某条记录
            If sAction = "DELETE" Then
                ' The request is parsed before the row and then its attached files are removed.
                ' The page then switches to VIEW with bDeleteFlag set, so it shows the deletion
                ' notice and no record.
                oForm.doRequest()
                '完全删除记录
                strSql = "delete cust_contract where gguid='" & Replace(conguid, "'", "''") & "'"
                ExecuteSQL("", strSql)
				oForm.delAllFile( "CCONTRACT", conguid )
                '将sAction,sACtionType 改成VIEW，bDeleteFlag改为True
                '同时，显示删除成功的信息.sNoRecordMsg缺省信息为查询无符合条件的记录
                sActionType = "VIEW"
                sAction = "VIEW"
                bDeleteFlag = True
                sNoRecordMsg = getRes("pub_res", "gsMSG_ComNoRecord")
            End If

            '提交并设置跳转，以免重复刷新时重复提交
             If bSubmit Then
                '合法条件下，重定向，即时避免
                Response.Redirect("ccontract_edit.aspx?act=view&acttype=view&cguid=" & cguid & "&conguid=" & conguid & "&" & getReturnUrlUrl())
            End If

        End With
    End Sub

    ''' <summary>
    ''' Returns the named column of the customer row whose gguid is cguid. It returns "" if the
    ''' query fails or no row matches, for example getCustValue(id, "custname") gives that
    ''' customer's name.
    ''' </summary>
    Public Function getCustValue(ByVal cguid, ByVal ccode)
        Dim objRst = CreateObject("ADODB.Recordset")
        Dim strSql
        strSql = "select gguid,custcd,custname,crelation,ctraceuser,ctype from cust where gguid='" & Replace(cguid, "'", "''") & "'"
        If OpenDbRst("", strSql, objRst, True) <> 0 Then
            getCustValue = ""
            Exit Function
        End If
        If objRst.eof Then
            getCustValue = ""
        Else
            getCustValue = objRst(ccode).value
        End If
        ' The recordset is closed on the found and not-found paths, but not when the open itself
        ' failed.
        objRst.Close()
        objRst = Nothing
    End Function

End Class
