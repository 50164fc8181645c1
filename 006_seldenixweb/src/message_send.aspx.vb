Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic

Imports seldenix.common

''' <summary>
''' Lets a logged-in user compose, send, reply to or forward internal messages. On load,
''' message_send_init registers the form's six edit controls, and later steps fill those same
''' controls through WESetControlValue. With action=send, the multipart form is read once, and one
''' message is sent to each resolved receiver, with the uploaded files stored under each new message
''' guid. With reply or forward, the original message is read only if the current user is its sender
''' or receiver, and it prefills a prefixed title and a quoted body. Otherwise the title and content
''' come from the query string, and the Url control takes the decoded l parameter before falling
''' back to the original message's link.
''' </summary>
Public Class message_send
    Inherits System.Web.UI.Page
    Protected sSql
    Protected Action
    Protected objRst
    Protected nAffected
    Protected sGuid
    Protected sUname
    Protected sTitle
    Protected sContent
    Protected sURL
    Protected sOriginTitle
    Protected sOriginContent
    Protected sOriginUcd
    Protected sOriginUname
    Protected sOriginSender
    Protected sOriginLink
    Protected uMsgValue
    Protected sNewTitle
    Protected bOnline
    Protected sNewGuid
    Protected oEdit As New common.EditPage()
    Protected sTemp as string

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        '下面是通过目录名实现权限检查的示例
        utils.LoginCheck()
        Action=utils.DealNull(Request.QueryString("action"))
        sGuid=utils.DealNull(Request.QueryString("guid"))
        sURL=utils.DealNull(server.URLDecode(Request.QueryString("l")))
        ' Registers the controls under form name fsend with path root ../, so the
        ' WESetControlValue calls below have controls to fill.
        message_send_init("fsend","../")
        IF Action="send" Then
            Dim oUpload As New common.upload, sTo
            oUpload.doRequest()
            sUname = utils.getReceiverGuids(oUpload.getForm("uname"))
            ' The receiver guids are split on commas, and empty entries are skipped, so "a,,b,"
            ' sends to a and b only.
            For Each sTo In Split(sUname, ",")
                If sTo <> "" Then
                    sNewGuid = utils.SendSysMessage("", sTo, "", oUpload.getForm("txtTitle"), oUpload.getForm("txtContent"), oUpload.getForm("Url"))
                    ' The same uploaded files are saved once per sent message, each time keyed by
                    ' that message's own new guid.
                    oUpload.saveAllFile("MESSAGE", sNewGuid)
                End If
            Next
        End If
        
        IF (Action="reply") or (Action="forward") Then 'need get the original message detail to display
            ' Single quotes in the guids are doubled so they stay inside the SQL literals, and the
            ' receiver-or-sender condition returns no row for messages that belong to other users.
            sSql="select * from user_message where gguid = '" & Replace(sGuid & "", "'", "''") & "' and (receiver='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "' or sender='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "')"
            db.OpenDbRst("",sSql,objRst,False)
            IF NOT objRst.EOF Then
                sOriginTitle= objRst.Fields.Item("title").Value
                sOriginContent= objRst.Fields.Item("content").Value
                ' A non-empty r parameter overrides the stored sender, which only matters for the
                ' quoted name, and the record's sender is used when r is empty.
                sOriginSender=utils.DealNull(Request.QueryString("r"))
                if sOriginSender & "" = ""  then 
                    sOriginSender= objRst.Fields.Item("sender").Value
                End If
                sOriginLink= objRst.Fields.Item("link").Value 
                ' CanMDataInput selects between two layouts: an HTML table quote for the rich
                ' editor, or plain br-separated lines.
                IF utils.CanMDataInput Then 
                    IF Action="reply" Then
                        ' Builds the reply header as the reply tip, the sender's name and code,
                        ' and the formatted creation time, closed with "]<br>".
                        sTemp=utils.getRes("personal_res","msPERSONAL_MSG_REPLYTIP") & _
                            " " & _
                        utils.ShowNameCode(utils.getUserValue(sOriginSender,"uname"),utils.getUserValue(sOriginSender,"ucd")) & " " & _
                        utils.FmtTime100(objRst("createtime").value) & "]<br>"
                        ' The quote is drawn as a narrow black bar beside a tinted cell that holds
                        ' the header and the original content.
                        sOriginContent="<br><table cellpadding=0 cellspacing=0><tr><td width=4px></td><td width=2px style=""background-color:#000000""></td><td bgcolor='#EFDBC6'>" & _
                        sTemp & _
                        sOriginContent & "</td></tr></table>"
                    Else
                        sOriginContent="<br>" & utils.getRes("personal_res","msPERSONAL_MSG_FORWARDTIP") & "<br><table cellpadding=0 cellspacing=0><tr><td bgcolor='#E3E6E3'>" & sOriginContent & "</td></tr></table>"
                    End IF
                Else
                    If Action="reply" Then
                        sOriginContent="<br>" & utils.getRes("personal_res","msPERSONAL_MSG_REPLYTIP") & " " & utils.ShowNameCode(utils.getUserValue(sOriginSender,"uname"),utils.getUserValue(sOriginSender,"ucd")) & " " & objRst("createtime").value & "<br>" & sOriginContent & "<br>"
                        
                    Else
                        sOriginContent="<br>" & utils.getRes("personal_res","msPERSONAL_MSG_FORWARDTIP") & "<br>" & sOriginContent & "<br>"
                    End IF
                End IF
                sNewTitle=""
                IF Action="reply" Then
                    ' Adds the reply tip only when the title does not already begin with it, so
                    ' repeated replies never stack prefixes: with tip T, title "Hi" becomes "THi",
                    ' while "THi" stays unchanged.
                    IF left(sOriginTitle,len(utils.getRes("personal_res","msPERSONAL_MSG_REPLYTIP")))=utils.getRes("personal_res","msPERSONAL_MSG_REPLYTIP") Then
                        sNewTitle=sOriginTitle
                    Else
                        sNewTitle= utils.getRes("personal_res","msPERSONAL_MSG_REPLYTIP") & sOriginTitle
                    End If
                End If
                IF Action="forward" Then
                    IF left(sOriginTitle ,len(utils.getRes("personal_res","msPERSONAL_MSG_FORWARDTIP"))) = utils.getRes("personal_res","msPERSONAL_MSG_FORWARDTIP") Then
                        sNewTitle=sOriginTitle
                    Else
                        sNewTitle= utils.getRes("personal_res","msPERSONAL_MSG_FORWARDTIP") & sOriginTitle
                    End If
                    ' On forward only, the attachment control is pointed at the original message's
                    ' guid.
                    oEdit.WESetControlValue("fileguid",16,sGuid)
                End If
                oEdit.WESetControlValue("txtTitle",12,sNewTitle)
                oEdit.WESetControlValue("txtContent",12,sOriginContent)
            End if
            ' The recordset is closed whether or not a matching row was found.
            objRst.Close
        Else
            sTitle=utils.DealNull(Request.QueryString("t"))
            sContent=utils.DealNull(Request.QueryString("c"))
            sOriginSender=utils.DealNull(Request.QueryString("r"))
            ' When r is empty, the uguid parameter is taken as-is, without DealNull.
            IF sOriginSender="" Then sOriginSender=Request.QueryString("uguid")
            oEdit.WESetControlValue("txtTitle",12,sTitle)
            oEdit.WESetControlValue("txtContent",12,sContent)
        End If
        ' On paths that never assign sOriginLink, such as a new message or a reply whose row was
        ' not found, Url stays unset unless l is given.
        IF sURL <> "" Then
            oEDit.WESetControlValue("Url",12,sURL )
        Else
            oEdit.WESetControlValue("Url",12,sOriginLink )
        End If

    End Sub

    ''' <summary>
    ''' Returns OPTION markup that starts with a line break, adds an empty-valued caption entry when
    ''' ocaption is non-empty, and then lists projects with value "&lt;id&gt;" and text
    ''' "&lt;name&gt;", taken from fields 0 and 2. When bonlyvalid is true, only projects whose
    ''' field 6 is "Y" in any case are kept; for example, id P1 with name Alpha gives value
    ''' "&lt;P1&gt;" and text "&lt;Alpha&gt;".
    ''' </summary>
    Function getProjListHtmlOptions2(ocaption,bonlyvalid)
        dim oProj,aryProjs,sResult
        sResult=vbcrlf
        IF ocaption <> "" Then
            sResult= sResult & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbcrlf
        End If
        aryProjs=utils.getProjList()
        For Each oProj in aryProjs
            IF Not bonlyvalid or (bonlyvalid And (Ucase(oproj(6) & "")="Y")) Then
                sResult= sResult & "<OPTION value='<" & utils.HtmlEncode(oproj(0)) & ">'>" & utils.HtmlEncode("<" & oproj(2) & ">") & "</OPTION>" & vbcrlf
            End If
        Next
        getProjListHtmlOptions2=sResult
    End Function

    '=================================================
    '函数名：    getDepartmentListHtmlOptions
    '作  用：    得到所有有效的部门List
    '参  数：    ocaption--可能选择项目的描述
    '            bonlyvalid--是否只检查有效数据
    '返回值：    部门OPTION列表的HTML
    '=================================================
    Function getDepartmentListHtmlOptions(ocaption,bonlyvalid)
        dim oDepartment,aryDepartments,sResult
        sResult=vbcrlf
        IF ocaption <> "" Then
            sResult= sResult & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbcrlf
        End If
        ' The dashed separator is always emitted after the optional caption and also carries an
        ' empty value.
        sResult= sResult & "<OPTION value=''> -------- </OPTION>" & vbcrlf
        aryDepartments=utils.getCollList("user_department","")
        For Each oDepartment in aryDepartments
            ' Departments are wrapped in square brackets, so id D1 with name Sales gives value
            ' "[D1]" and text "[Sales]", which keeps them apart from the angle-bracketed projects.
            sResult= sResult & "<OPTION value='[" & utils.HtmlEncode(oDepartment(0)) & "]'>" & utils.HtmlEncode(    "[" & oDepartment(1) & "]"    ) & "</OPTION>" & vbcrlf
        Next
        getDepartmentListHtmlOptions=sResult
    End Function
    ''' <summary>
    ''' Clears and rebuilds the control list on every call, in the order uname, Online_Flag,
    ''' txtTitle, Url, txtContent and fileguid.
    ''' </summary>
    function message_send_init(sForm,sPathRoot)
        oEdit.WEInit("",sForm,sPathRoot)
        ' The size passed here matches the six controls added below.
        oEdit.WEResetControlsArray(6)
        oEdit.WEAddControlExt("uname",""	,"INPUT"	,"TEXT"	,"VARCHAR"	,""			,"200"	,FALSE,"width:415",""	,TRUE,FALSE,"","","","","")
        oEdit.WEAddControlExt("Online_Flag",""	,"INPUT"	,"TEXT"	,"VARCHAR"	,""			,"200"	,FALSE,"width:415",""	,TRUE,FALSE,"","","","","")
        ' The second argument links txtTitle, Url, txtContent and fileguid to the title, link,
        ' content and attachfiles0 names, while uname and Online_Flag are left unlinked.
        oEdit.WEAddControlExt("txtTitle"	,"title"	,"INPUT"	,"TEXT"	,"NVARCHAR"	,utils.getRes("personal_res","msPERSONAL_MSGDETAIL_TITLE")	    ,"200"	,FALSE,"width:415"		,""	,TRUE,FALSE,"","","","","")
        oEdit.WEAddControlExt("Url"		,"link"	,"INPUT"	,"TEXT"	,"NVARCHAR"	,    utils.getRes("personal_res","msLINKS")    	    ,"200"	,FALSE,"width:415"		,""	,TRUE,TRUE ,"","","","","")
        oEdit.WEAddControlExt("txtContent"	,"content"	,"UCONTROL"	,"MEDIT"	,"NVARCHAR"	,utils.getRes("personal_res","msPERSONAL_DETAIL_CONTENT")	    ,"65535"	,FALSE,"width:415;height:90px"		,""	,TRUE,TRUE ,"","","","","")
        ' The attachment control is tagged MESSAGE, the same category that saveAllFile uses when
        ' storing a sent message's files.
        oEdit.WEAddControlExt("fileguid"	,"attachfiles0"	,"UCONTROL"	,"FILES"	,"VARCHAR"	,utils.getRes("bugr_res","ptBUGR_ATTACH")	    ,"",FALSE,"","",TRUE,TRUE ,"","MESSAGE","","","")
    End Function



End Class
