Imports seldenix.common
Imports seldenix.common.utils
Public Class pudf_edit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both fields hold upper-cased query values, so the later "EDIT" and "IMPORT" comparisons
    ''' ignore the case the caller used.
    ''' </summary>
    Protected sAction, sActionType
    ''' <summary>
    ''' The fields are shared page state; strSql is overwritten by Page_Load, ImportDefaultValue and
    ''' udfFieldExsit in turn, so each query string must be used before the next call builds
    ''' another.
    ''' </summary>
    Protected pguid, udfguid, objtp, strSql, objRst, bSubmit, sMsg, sMsgImportSuccess
    Protected oedit As New seldenix.common.EditPage
    Protected oupload As New seldenix.common.upload

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Checks permissions, sets up the edit form, then either loads one proj_udf row for display or
    ''' applies a submitted edit; an IMPORT action runs afterwards whether or not the request was
    ''' submitted.
    ''' </summary>
    Private Sub Page_Load(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        LoginCheck()

        '=====================================================================

        pguid = Request.QueryString("pguid") & ""
        udfguid = Request.QueryString("udfguid") & ""
        objtp = Request.QueryString("objtp") & ""
        ' An empty pguid means the row belongs to no project, which needs g_admin. Otherwise a
        ' global right is enough, or else a right on that project: NoPermEnd is reached only when
        ' both tests fail.
        If pguid = "" Then
            If Not getPerm("", "g_admin") Then NoPermEnd("", "g_admin")
        Else
            If Not (getPerm("", "g_pcheck") Or getPerm("", "sys_pbrow") Or getPerm("", "sys_padmin")) _
                AndAlso Not (getPerm(pguid, "padmin") Or getPerm(pguid, "tadmin")) Then _
                NoPermEnd("", "sys_pbrow")
        End If

        ' The & "" turns a missing query value into an empty string, so UCase and the comparisons
        ' below never see Nothing.
        sActionType = [UCase](Request.QueryString("acttype") & "")
        sAction = [UCase](Request.QueryString("act") & "")

        '=====================================================================
        '规范选项：如果没有参数 act 与 acttype，则默认为查看、修改项目 pguid 信息
        If sAction = "" Then
            sActionType = "MODIFY"
            sAction = "EDIT"
        End If
        '===================================================================
        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If
        oedit.WEInit(pguid, "frmpfilesadd", "../")
        ' The counts passed to the reset calls match the number of Add calls that follow: three
        ' actions here and seven controls below.
        oedit.WEResetActionsArray(3)
        '定义可能的 Action，依次为：动作代码、动作名称、可更新字段列表
        oedit.WEAddAction("VIEW", "VIEW", "")
        ' This list of updatable fields is paired with the MODIFY/EDIT default, so a request with
        ' no act parameter edits these seven columns.
        oedit.WEAddAction("MODIFY", "EDIT", "[shortdesc],longdesc,[udftype],udfdefault,udfnull,[isvalid],[udflength]")
        oedit.WEAddAction("FUNCTION", "IMPORT", "")

        '定义控件数组
        oedit.WEResetControlsArray(7)
        oedit.WEAddControl("shortdesc", "shortdesc", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "udf_shortdesc"), "6", True, "width:190px", "colspan=3")

        oedit.WEAddControl("longdesc", "longdesc", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "udf_longdesc"), "200", True, "width:570px", "colspan=7")

        oedit.WEAddControlExt("udftype", "udftype", "SELECT", "INFO", "NVARCHAR", utils.getRes("pman_res", "udf_udftype"), "", True, "width:190px", "colspan=3", False, True, "Y", "pudf_udftype", "", "", "")

        oedit.WEAddControl("udfdefault", "udfdefault", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "udf_udfdefault"), "50", True, "width:190px", "colspan=3")

        oedit.WEAddControl("udfnull", "udfnull", "CHECKBOX", "CHECK", "VARCHAR", utils.getRes("pman_res", "udf_udfnull"), "", True, "width:190px", "colspan=3")

        oedit.WEAddControlExt("isvalid", "isvalid", "SELECT", "INFO", "VARCHAR", utils.getRes("sysconfig_res", "strproj_valid"), "", True, "width:190px", "colspan=7", False, True, "Y", "VALID", "", "", "")

        oedit.WEAddControl("udflength", "udflength", "INPUT", "NUMBER", "INT", utils.getRes("pman_res", "udf_udflength"), "200", True, "width:190px", "colspan=3")

        ' Actions and controls must be registered before this call picks the one for sActionType
        ' and sAction.
        oedit.WELoadAction(sActionType, sAction)
        If Not bSubmit Then
            ' An import reads template rows instead, so no single record is loaded for it.
            If sAction <> "IMPORT" Then
                strSql = "select * from proj_udf where gguid=" & SqlEncode(udfguid) & " and pguid=" & SqlEncode(pguid)
                If DB.OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!") : Response.End()
                End If
                ' An empty result leaves the form unfilled and only sets the no-record message.
                If Not objRst.eof Then
                    oedit.WELoadDataFromRst(objRst)
                Else
                    sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
                objRst.close()
            End If
        Else
            ' On submit, the upload request is read first, then parsed into the form, stored in
            ' session and analysed, in that order, before any SQL is built from it.
            oupload.doRequest()
            oedit.WEParseData()
            oedit.WESaveDataToSession()
            oedit.WEAnalyseData()
        End If

        If sAction = "EDIT" And bSubmit Then
            ' The WHERE clause names both udfguid and pguid, so an edit cannot touch a row that
            ' belongs to another project.
            strSql = "update proj_udf set " & oedit.WEBuildUpdateSQL() & " where gguid=" & SqlEncode(udfguid) & " and pguid=" & SqlEncode(pguid)
            DB.ExecuteSQL("", strSql)
            ' Called after each change so the project's cached UDF data is rebuilt.
            resetProjUdfInfo(pguid, objtp)
        End If

        If sAction = "IMPORT" Then
            ' Rows with an empty pguid serve as the templates for this objtp. They are copied in
            ' udfsort order.
            strSql = "select * from proj_udf where pguid='' and objtp=" & SqlEncodeUnicode(objtp) & " order by udfsort"
            If DB.OpenDbRst("", strSql, objRst, False) <> 0 Then
                Response.Write("DataBase Error!") : Response.End()
            End If

            ' Rows are upserted one by one through ImportDefaultValue.
            If Not objRst.eof Then objRst.movefirst()
            Do While Not objRst.eof
                ImportDefaultValue(objRst)
                objRst.movenext()
            Loop
            objRst.close()

            sMsgImportSuccess = getRes("pub_res", "gsMSG_ImportSuccess")
        End If

        ' After any submission the user is sent back to the list. An import message is therefore
        ' only shown when the request was not submitted.
        If bSubmit Then
            Response.Redirect("pudf_list.aspx?objtp=" & objtp & "&pguid=" & pguid)
        End If

    End Sub

    ''' <summary>
    ''' Copies one template row into the current project, matched on pguid, objtp and udfsort. A new
    ''' row is inserted when no match exists; otherwise the match is overwritten.
    ''' </summary>
    Function ImportDefaultValue(ByVal defaultRst)
        ' This local pguid holds the new row key and hides the page field, so the project guid is
        ' read through Me.pguid below.
        Dim pguid As Object = GetGGUID()
        If Not udfFieldExsit(defaultRst("udfsort").value.ToString()) Then
            strSql = " INSERT INTO proj_udf(gguid, pguid, objtp,udfsort, fldname, shortdesc, "
            strSql += "longdesc, udftype, udfdefault, udfnull, isvalid,udflength)"
            strSql += "VALUES(" & SqlEncode(pguid) & "," & SqlEncode(Me.pguid) & ", " & SqlEncodeUnicode(objtp) & ", "
            ' udfsort and udflength are written unquoted as numbers, while text columns go through
            ' the encoding helpers.
            strSql += defaultRst("udfsort").value.ToString() & ", "
            strSql += SqlEncodeUnicode(defaultRst("fldname").value.ToString()) & ", "
            strSql += SqlEncodeUnicode(defaultRst("shortdesc").value.ToString()) & ","
            strSql += " " & SqlEncodeUnicode(defaultRst("longdesc").value.ToString()) & ", "
            strSql += SqlEncodeUnicode(defaultRst("udftype").value.ToString()) & ", "
            strSql += SqlEncodeUnicode(defaultRst("udfdefault").value.ToString()) & ","
            strSql += " " & SqlEncode(defaultRst("udfnull").value.ToString()) & ", "
            strSql += SqlEncode(defaultRst("isvalid").value.ToString()) & ","
            strSql += defaultRst("udflength").value.ToString() & ")"
            DB.ExecuteSQL("", strSql)
        Else
            ' The update also assigns a freshly generated gguid, so a row that already exists gets
            ' a new key on every import.
            strSql = "UPDATE proj_udf SET gguid=" & SqlEncode(pguid) & ", pguid=" & SqlEncode(Me.pguid) _
             & ", objtp=" & SqlEncodeUnicode(objtp) & ", udfsort=" & defaultRst("udfsort").value.ToString() & _
             ",fldname=" & SqlEncodeUnicode(defaultRst("fldname").value.ToString()) & ", shortdesc=" & SqlEncodeUnicode(defaultRst("shortdesc").value.ToString()) & ", longdesc=" & SqlEncodeUnicode(defaultRst("longdesc").value.ToString()) & "," & _
             " udftype=" & SqlEncodeUnicode(defaultRst("udftype").value.ToString()) & ", udfdefault=" & SqlEncodeUnicode(defaultRst("udfdefault").value.ToString()) & ", " & _
             "udfnull=" & SqlEncode(defaultRst("udfnull").value.ToString()) & ", isvalid=" & SqlEncode(defaultRst("isvalid").value.ToString()) & "," & _
             "udflength=" & defaultRst("udflength").value.ToString() & " "
            strSql += "where pguid=" & SqlEncode(Me.pguid) & " and objtp=" & SqlEncodeUnicode(objtp) & " and udfsort=" & defaultRst("udfsort").value.ToString()
            DB.ExecuteSQL("", strSql)
        End If
        ' Runs once per template row, so an import of n rows resets the project UDF info n times.
        resetProjUdfInfo(Me.pguid, objtp)
    End Function

    ''' <summary>
    ''' Returns True when at least one proj_udf row has the page's pguid and objtp and the given
    ''' udfsort. A database error ends the response instead of returning.
    ''' </summary>
    Function udfFieldExsit(ByVal udfsort) As Object
        strSql = "select * from proj_udf where pguid=" & SqlEncode(pguid) & " and objtp=" & SqlEncodeUnicode(objtp) & " and udfsort=" & udfsort
        Dim rst
        If DB.OpenDbRst("", strSql, rst, False) <> 0 Then
            Response.Write("DataBase Error!") : Response.End()
        End If
        ' An empty recordset reports both eof and bof, which is read as no match.
        If rst.eof And rst.bof Then
            udfFieldExsit = False
        Else
            udfFieldExsit = True
        End If
        rst.close() : rst = Nothing
    End Function

    ''' <summary>
    ''' Looks up the localized name of an objtp value. It joins sys_infolist to sys_resource, where
    ''' the resource code equals infocode + "_" + infovalue, and reads the text column for the
    ''' current language from gLang(). It returns "" when nothing matches.
    ''' </summary>
    Function getObjtpDesc(ByVal sObjTp) As Object
        Dim sSQL
        Dim rstPro
        sSQL = "select list.infocode,list.infosort,list.infovalue,list.isvalid,res.rescode,res." & gLang() & " as SubCateName from sys_resource res, sys_infolist list " _
    & " where res.rescode like 'pudf_objtp%' and res.resgroup='infolist_res'" _
    & " and list.infocode+'_'+list.infovalue=res.rescode and list.infovalue=" & SqlEncode(sObjTp)
        If DB.OpenDbRst("", sSQL, rstPro, False) <> 0 Then
            System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            System.Web.HttpContext.Current.Response.End()
        End If
        If Not rstPro.eof Then
            getObjtpDesc = rstPro("SubCateName").Value.ToString()
        Else
            getObjtpDesc = ""
        End If : rstPro.close() : rstPro = Nothing
    End Function

End Class
