Imports System
Imports System.Web
Imports System.Math
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports seldenix.common
Imports Microsoft.VisualBasic

''' <summary>
''' Creates, edits and deletes comments attached to the object named by the objTp and objGuid query
''' values. Page_Load chooses a branch from the act value and the upd flag. Without upd it only
''' fills fields for the form; with upd=1 it reads the multipart post through objUpload, writes
''' prm_comments, stores attachments and redirects to comment_detail.aspx. Fields such as sTitle,
''' sComments and addtime carry values from Page_Load and InitAdd into the page markup. Two helper
''' functions build the OPTION lists for the project and department pickers.
''' </summary>
Public Class comment_add
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields have no declared type, so each branch can store strings, recordsets or Nothing
    ''' in them as it needs.
    ''' </summary>
    Protected gUguid, gPguid, gPname, sAction
    Protected strUname, strSql, objRst, objGuid, objTp, sGguid, sObjTp, sObjGuid, sTitle, sComments, addtime
    ''' <summary>
    ''' Every branch here that reads the posted form calls doRequest before it calls getForm.
    ''' </summary>
    Protected objUpload As New upload
    Protected wkslib As New WorkflowPage
    ''' <summary>
    ''' Holds the number of attachments saved with a new comment, which the notification message
    ''' receives.
    ''' </summary>
    Protected AttCount As Integer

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
        utils.LoginCheck()

        objGuid = Request.QueryString("objGuid")
        objTp = Request.QueryString("objTp")

        gUguid = utils.getLoginInfo("gguid")
        gPguid = utils.getLastPCd()
        gPname = utils.getProjValue(gPguid, "pname")

        sAction = Request.QueryString("act")
        sGguid = Request.QueryString("gguid")

        ' Deleting or editing another author's comment needs g_admin, as on the comment list.
        If (sAction = "del" Or sAction = "edit") AndAlso Not utils.getPerm("", "g_admin") AndAlso db.getSQLCount2("", "select count(gguid) from prm_comments where gguid=" & utils.SqlEncode(sGguid) & " and uguid<>" & utils.SqlEncode(gUguid)) > 0 Then
            utils.NoPermEnd("", "g_admin")
        End If

        ' This branch ends in a redirect, so no later branch runs for act=del.
        If sAction = "del" Then
            objUpload.delAllFile("COMMENT", sGguid)
            '删除上传的附件和图片
            strSql = "delete from prm_comments where gguid = " & utils.SqlEncode(sGguid)
            db.ExecuteSQL("", strSql)
            objUpload.delAllFile("COMMENT", sGguid)
            Response.Redirect("comment_detail.aspx?" & utils.getLastPCdUrl & "&objguid=" & objGuid & "&objtp=" & objTp)
        End If


        ' With act=add and no upd, the form is only being shown, so InitAdd fills sComments with a
        ' quote of the newest comment.
        If sAction = "add" And Request.QueryString("upd") & "" = "" Then
            InitAdd()
        End If

        If sAction = "add" And Request.QueryString("upd") = 1 Then
            objUpload.doRequest()
            sTitle = objUpload.getForm("txt_title") & ""
            sComments = objUpload.getForm("ta_Desc") & ""
            ' The new key is used both as the row's gguid and as the key for its attachments.
            sGguid = utils.GetGGUID()

            strSql = "insert into prm_comments (gguid,objtp,objsubtp,objguid,objsubguid,title,comments,uguid,btime)" & vbTab
            ' objsubtp is an encoded empty string and objsubguid a literal empty string. mtime is
            ' not set here, only by the edit branch.
            strSql = strSql & "values ('" & sGguid & "'," & utils.SqlEncodeUnicode(objTp) & "," & utils.SqlEncodeUnicode("") & "," & utils.SqlEncode(objGuid) & ",''," & utils.SqlEncodeUnicode(sTitle) & "," & utils.SqlEncodeUnicode(sComments) & ",'" & gUguid & "'," & utils.SDateTimeEnc(utils.GetNowTime()) & ")"
            db.ExecuteSQL("", strSql)

            '保存文件到文件服务器',必须在执行SQL语句后执行
            objUpload.saveAllFile("COMMENT", sGguid)
            ' This count runs after saveAllFile, so it includes the files just uploaded.
            AttCount = objUpload.getFileListCount("COMMENT", sGguid)

            strUname = Request.Form("uname")


            Dim tmpStr
            ' The uname form field holds the receivers the user chose, which are converted to
            ' guids.
            tmpStr = utils.getReceiverGuids(strUname)

            '默认给相关的项目成员发送通知信
            If Request.Form("chkDefaultReceiver") & "" = "on" Then
                ' The two calls differ only in the "Y"/"N" flag, which comes from the
                ' default-receiver checkbox.
                wkslib.SendCommentNotifyMsg(objTp, gPguid, objGuid, "W_N_W", "P_P", "Y", tmpStr, sTitle, sComments, AttCount)
            Else
                wkslib.SendCommentNotifyMsg(objTp, gPguid, objGuid, "W_N_W", "P_P", "N", tmpStr, sTitle, sComments, AttCount)
            End If

            Response.Redirect("comment_detail.aspx?" & utils.getLastPCdUrl & "&objguid=" & objGuid & "&objtp=" & objTp)
        End If

        ' An edit keeps the gguid from the query string and changes only title, comments and
        ' mtime. Newly uploaded files are saved under the same key.
        If sAction = "edit" And Request.QueryString("upd") = 1 Then
            objUpload.doRequest()
            sTitle = objUpload.getForm("txt_title") & ""
            sComments = objUpload.getForm("ta_Desc") & ""
            strSql = "update prm_comments set title=" & utils.SqlEncodeUnicode(sTitle) & ",comments = " & utils.SqlEncodeUnicode(sComments) & ",mtime =" & utils.SDateTimeEnc(utils.GetNowTime()) & " where gguid=" & utils.SqlEncode(sGguid)
            db.ExecuteSQL("", strSql)
            objUpload.saveAllFile("COMMENT", sGguid)
            Response.Redirect("comment_detail.aspx?" & utils.getLastPCdUrl & "&objguid=" & objGuid & "&objtp=" & objTp)
        End If


        ' This runs only when no branch has redirected. It loads an existing comment so the edit
        ' form can show it.
        If sGguid <> "" Then
            strSql = "select * from prm_comments where gguid=" & utils.SqlEncode(sGguid)
            ' A nonzero return from OpenDbRst means failure: an error message is written and the
            ' response ends.
            If db.OpenDbRst("", strSql, objRst, True) <> 0 Then
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            If Not objRst.eof Then
                sTitle = (objRst("title").Value).ToString
                sComments = (objRst("comments").Value).ToString
                addtime = (objRst("btime").Value).ToString
            Else
                Response.Write("<script language='javascript'>" & vbCrLf)
                Response.Write("alert('" & utils.getRes("pub_res", "gsMSG_ComNoRecord") & "');" & vbCrLf)
                Response.Write("</script>" & vbCrLf)
                Response.Write(utils.ExpParentRefresh)
                Response.End()
            End If
            objRst = Nothing
        End If


    End Sub

    ''' <summary>
    ''' For example, a row with tmpRef(0)="p1" and tmpRef(2)="Alpha" gives value '&lt;p1&gt;' with
    ''' the text &amp;lt;Alpha&amp;gt;. When bonlyvalid is true, only rows whose column 6 equals
    ''' "Y", ignoring case, are listed.
    ''' </summary>
    Function getProjListHtmlOptions2(ByVal ocaption, ByVal bonlyvalid)
        Dim ofrmhtml, farrMemList, tmpRef
        ofrmhtml = vbCrLf
        If (ocaption <> "") Then
            ofrmhtml = ofrmhtml & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If

        farrMemList = utils.getProjList()
        For Each tmpRef In farrMemList
            If Not bonlyvalid Or (bonlyvalid And UCase(tmpRef(6) & "") = "Y") Then
                ofrmhtml = ofrmhtml & "<OPTION value='<" & utils.HtmlEncode(tmpRef(0)) & ">'>" & utils.HtmlEncode("<" & tmpRef(2) & ">") & "</OPTION>" & vbCrLf
            End If
        Next
        getProjListHtmlOptions2 = ofrmhtml
    End Function


    ''' <summary>
    ''' The output is an optional caption, then a dashed separator with an empty value, then each
    ''' department shown as [id]/[name] from columns 0 and 1.
    ''' </summary>
    Function getDepartmentListHtmlOptions(ByVal ocaption, ByVal bonlyvalid)
        Dim ofrmhtml, farrMemList, tmpRef
        ofrmhtml = vbCrLf
        If (ocaption <> "") Then
            ofrmhtml = ofrmhtml & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        ofrmhtml = ofrmhtml & "<OPTION value=''> -------- </OPTION>" & vbCrLf

        farrMemList = utils.getCollList("user_department", "")
        For Each tmpRef In farrMemList
            ofrmhtml = ofrmhtml & "<OPTION value='[" & utils.HtmlEncode(tmpRef(0)) & "]'>" & utils.HtmlEncode("[" & tmpRef(1) & "]") & "</OPTION>" & vbCrLf
        Next
        getDepartmentListHtmlOptions = ofrmhtml
    End Function

    ''' <summary>
    ''' Only the newest comment for the object is fetched, because of top 1 with btime desc.
    ''' </summary>
    Function InitAdd()
        strSql = "select top 1 comments,uguid,btime from prm_comments  "
        strSql = strSql & " where objTp=" & utils.SqlEncode(objTp) & " and objguid=" & utils.SqlEncode(objGuid)
        strSql = strSql & " order by btime desc"

        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' If there is no earlier comment, sComments keeps its current value and the editor starts
        ' without a quote.
        If Not objRst.eof Then
            Dim auguid, btime, uname As String
            auguid = (objRst("uguid").value).ToString & ""
            btime = (objRst("btime").value).ToString & ""
            ' The header shows the author's name and code, as returned by ShowNameCode, followed
            ' by the formatted creation time.
            uname = " [" & utils.ShowNameCode(utils.getUserValue(auguid, "uname"), utils.getUserValue(auguid, "ucd")) & " " & utils.FmtTime100(btime) & "]<br>"

            ' The earlier comment body goes into the cell unencoded, next to a narrow black bar,
            ' so any HTML stored in it is kept.
            sComments = "<br><table cellpadding=0 cellspacing=0 ><tr><td width=4px></td><td width=2px style=""background-color:#000000""></td><td bgcolor='#EFDBC6'>" & uname & (objRst("comments").value).ToString & "</td></tr></table>"
        End If

    End Function

End Class
