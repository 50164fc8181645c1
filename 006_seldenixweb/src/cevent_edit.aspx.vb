Imports seldenix.common
Imports seldenix.business

Public Class cevent_edit : Inherits System.Web.UI.Page

    Protected sAction
    Protected sActionType
    Protected sFileGuid

    Protected sDeleteFile, fbDeleteFile

    ''' <summary>
    ''' cguid is read from the query string on every request; eguid keys the cust_event row. It
    ''' comes from the query string or, on a post without one, from the posted "cevent" field.
    ''' </summary>
    Protected cguid, eguid

    Protected strSql

    Protected objRst

    Protected bSubmit

    Protected bAutoExtendBugrcd    ' 是否自动覆盖原工号

    Protected sLockFlag    ' 是否锁定工号

    ''' <summary>
    ''' Set to True only after a delete has run, so the page can tell a removed record from one that
    ''' was never found.
    ''' </summary>
    Protected bDeleteFlag       ' 是否已删除标志

    ''' <summary>
    ''' sNoRecordMsg is filled when the lookup finds no row or after a delete; it stays Nothing
    ''' otherwise.
    ''' </summary>
    Protected sMsg, sNoRecordMsg
    Protected sCustMemberGuid

    ''' <summary>
    ''' oForm reads multipart posts and saves or deletes the attachment files kept under the
    ''' "CEVENT" category and the event key.
    ''' </summary>
    Protected oForm As New seldenix.common.upload
    Protected oEdit As New seldenix.common.EditPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的代码行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call utils.WriteAspHeader()
        Call utils.LoginCheck()

        ' Appending "" turns a missing query value into an empty string, so the comparisons below
        ' never meet Nothing.
        cguid = Request.QueryString("cguid") & ""
        eguid = Request.QueryString("eguid") & ""

        ' For multipart posts the key is read through oForm.getForm; for other posts it is read
        ' from Request.Form.
        If (eguid = "") AndAlso Request.ServerVariables("REQUEST_METHOD") = "POST" Then
            If InStr(LCase(Request.ServerVariables("HTTP_CONTENT_TYPE")), "multipart/form-data") > 0 Then
                eguid = oForm.getForm("cevent") & ""
            Else
                eguid = Request.Form("cevent") & ""
            End If
        End If

        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")

        ' A request with no act value falls back to VIEW for both the action and its type,
        ' whatever acttype held.
        If sAction = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If

        ' Only submit=Y, in any letter case, switches the page from loading data to saving it.
        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If

        bDeleteFlag = False

        ' Editing or deleting an event needs cust_eventadmin or being its member, as on the list page.
        If (sAction = "EDIT" Or sAction = "DELETE") AndAlso Not utils.getPerm("", "cust_eventadmin") AndAlso getSQLCount2("", "select count(gguid) from cust_event where gguid='" & Replace(eguid & "", "'", "''") & "' and custmember='" & Replace(utils.getLoginInfo("gguid") & "", "'", "''") & "'") = 0 Then
            utils.NoPermEnd("", "cust_eventadmin")
        End If

        oEdit.WEInit(cguid, "frmbgadd", "../")

        ' Room for four actions is reserved, matching the four WEAddAction calls below.
        oEdit.WEResetActionsArray(4)
        '设置动作定义
        oEdit.WEAddAction("VIEW", "VIEW", "")
        ' SUBMIT and MODIFY carry the same field list, so a change to the saved fields must be
        ' made in both strings.
        oEdit.WEAddAction("SUBMIT", "ADD", "eventcd,[eoutline],[txtcustid1],pguid,[eventtype],eventphase,[custmember],fileguid,[custcontact],[eventdate],eventcontent,,eventmemo,[eventfee],cuser,state")
        oEdit.WEAddAction("MODIFY", "EDIT", "eventcd,[eoutline],[txtcustid1],pguid,[eventtype],eventphase,[custmember],fileguid,[custcontact],[eventdate],eventcontent,,eventmemo,[eventfee],cuser,state")
        oEdit.WEAddAction("DELETE", "DELETE", "")

        ' Room for 13 controls is reserved, one for each WEAddControl or WEAddControlExt call that
        ' follows.
        oEdit.WEResetControlsArray(13)
        oEdit.WEAddControl("eventcd", "eventcd", "CODEINPUT", "CUST_EVENT", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_1"), "13", True, "width:190px", "colspan=7")
        oEdit.WEAddControlExt("txtcustid1", "cguid", "USELECT", "CUST", "VARCHAR", utils.getRes("pcrm_res", "pcrm_cust_detail_1"), "", True, "width:190px", "colspan=3", False, True, "", "width:190px", "", "", "")
        oEdit.WEAddControl("custcontact", "custcontact", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_5"), "50", True, "width:190px", "colspan=3")
        oEdit.WEAddControl("eoutline", "eoutline", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_2"), "200", True, "width:600px", "colspan=7")

        oEdit.WEAddControlExt("eventtype", "eventtype", "SELECT", "INFO", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_4"), "", True, "width:190px", "colspan=3", False, True, "", "cust_contact_type", "", "", "")
        oEdit.WEAddControlExt("eventphase", "eventphase", "SELECT", "INFO", "NVARCHAR", utils.getRes("pcrm_res", "cust_event_phase"), "", True, "width:190px", "colspan=3", False, True, "", "cust_event_phase", "", "", "")

        oEdit.WEAddControlExt("pguid", "pguid", "SELECT", "PROJ", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_contract_detail_6"), "", True, "width:190px", "colspan=3", False, True, "", "", "", "", " -------- ")

        oEdit.WEAddControl("eventfee", "eventfee", "INPUT", "MONEY", "MONEY", utils.getRes("pcrm_res", "cust_event_fee"), "922337203685477", True, "width:190px", "colspan=3")
        ' The logged-in user's gguid is passed as this control's extra value.
        oEdit.WEAddControlExt("custmember", "custmember", "SELECT", "USER", "VARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_6"), "", True, "width:190px", "colspan=3", False, True, "", "", "", utils.getLoginInfo("gguid"), "")
        oEdit.WEAddControl("eventdate", "eventdate", "UCONTROL", "DATE", "DATE", utils.getRes("pcrm_res", "pcrm_event_detail_7"), "", True, "", "colspan=3")
        oEdit.WEAddControl("eventcontent", "eventcontent", "UCONTROL", "MEDIT", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_8"), "65535", False, "width:600px;height:60px", "colspan=7")
        oEdit.WEAddControl("eventmemo", "eventmemo", "UCONTROL", "MEDIT", "NVARCHAR", utils.getRes("pcrm_res", "pcrm_event_detail_9"), "65535", False, "width:600px;height:60px", "colspan=7")
        ' The file control is named attachfiles0 and uses the same "CEVENT" category that
        ' saveAllFile and delAllFile use below.
        oEdit.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", utils.getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", "CEVENT", "", "", "")

        oEdit.WELoadAction(sActionType, sAction)

        If sAction = "ADD" Then
            oEdit.WESetAddModel(True)
        End If

        sLockFlag = ""

        bDeleteFlag = False
        bAutoExtendBugrcd = True

        If Not bSubmit Then
            If sAction <> "ADD" Then
                '根据Bugr号码取Bugr记录
                strSql = "select * from cust_event where gguid='" & Replace(eguid & "", "'", "''") & "'"
                ' Any nonzero return from OpenDbRst stops the response with a plain error text.
                If OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If

                If Not objRst.eof Then
                    '把记录信息加载到Edit对象中
                    oEdit.WELoadDataFromRst(objRst)
                    sCustMemberGuid = objRst("custmember").value.ToString
                Else
                    sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
                objRst.Close()
            End If
            ' On a new event, session data is loaded first. The customer and member settings are
            ' then applied, and the defaults are loaded last.
            If sAction = "ADD" Then
                '清除所有没有提交的数据，加载默认值
                oEdit.WELoadDataFromSession()

                oEdit.WESetControlValue("txtcustid1", 12, cguid)


                ' This setting is used for non-admins when the form is shown. It pairs with the
                ' submit branch, which forces their member to their own gguid.
                If Not utils.getPerm("", "cust_eventadmin") Then
                    oEdit.WESetControlValue("custmember", 16, "Y")
                End If

                oEdit.WELoadDefaultValue()
            End If
        Else
            '处理提交的动作
            oForm.doRequest()

            ' The posted values are parsed before the member override. They are saved to session
            ' before validation, so a rejected form can be reloaded from session.
            oEdit.WEParseData()
            If sAction = "ADD" AndAlso Not utils.getPerm("", "cust_eventadmin") Then oEdit.WESetControlValue("custmember", 12, utils.getLoginInfo("gguid"))
            oEdit.WESaveDataToSession()

            '首先分析数据是否有效
            oEdit.WEAnalyseData()
        End If

        ' For ADD the key is still empty at this point; the control is set again once the new key
        ' exists.
        oEdit.WESetControlValue("fileguid", 16, eguid)

        '增加新工号记录
        If sAction = "ADD" And bSubmit Then
            ' A new row gets a fresh key and only gguid, btime and cuser. All form fields are
            ' written by the update that follows.
            eguid = utils.GetGGUID()
            strSql = "insert into cust_event (gguid,btime,cuser) values ('" & eguid & "',"
            strSql = strSql & utils.SDateTimeEnc(utils.GetNowTime()) & ",'" & utils.getLoginInfo("gguid") & "')"

            ExecuteSQL("", strSql)

            oEdit.WESetControlValue("fileguid", 16, eguid)
            ' Attachments are saved under the new key before the field update runs.
            oForm.saveAllFile("CEVENT", eguid)

            '增加更新语句
            strSql = "update cust_event set " & oEdit.WEBuildUpdateSQL() & " where gguid='" & eguid & "'"
            ExecuteSQL("", strSql)
        End If

        '修改工号记录
        If sAction = "EDIT" And bSubmit Then
            ' Files are saved before the row update. This happens only when submit=Y.
            oForm.saveAllFile("CEVENT", eguid)
            '增加更新语句
            strSql = "update cust_event set " & oEdit.WEBuildUpdateSQL() & " where gguid='" & Replace(eguid & "", "'", "''") & "'"
            ExecuteSQL("", strSql)
        End If

        '删除工号记录
        If sAction = "DELETE" Then
            ' The delete branch runs without a submit flag, and the files go after the row is
            ' removed.
            oForm.doRequest()

            strSql = "delete cust_event where gguid='" & Replace(eguid & "", "'", "''") & "'"
            ExecuteSQL("", strSql)

            oForm.delAllFile("CEVENT", eguid)

            ' After a delete the page falls back to VIEW with the no-record message and
            ' bDeleteFlag set.
            sActionType = "VIEW"
            sAction = "VIEW"
            bDeleteFlag = True
            sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
        End If

        If bSubmit Then
            ' After any save, the browser is redirected to the view of the same event, using the
            ' new key for ADD. The return URL parameters are carried along, so a browser refresh
            ' does not post the form again.
            Response.Redirect("cevent_edit.aspx?act=view&acttype=view&cguid=" & cguid & "&eguid=" & eguid & "&" & utils.getReturnUrlUrl())
        End If

    End Sub

End Class
