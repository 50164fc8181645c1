Imports seldenix.common

''' <summary>
''' Edits one user's membership in one project. It checks the caller's rights, loads the user or
''' project record and any existing sys_pmember row, and on submit enters, edits, exits or deletes
''' that membership along with the user's per-project permission rows. Page_Load drives all of this
''' in order: it emits a client script that presets checkboxes from role defaults, reads query and
''' form values into the page fields, calls UpdateProjMember when submit is Y, and finally fills
''' maPerm. WriteMenuArray and WritePermArray render the permission checkboxes from marray.gPrjPerm
''' and tick those found in maPerm, so they rely on Page_Load having run. Checkbox names round-trip:
''' a box named chk_pre_code is stored by SavePermission as funcid pre_code and read back by
''' LoadPerm.
''' </summary>
Public Class uproj_edit
    Inherits System.Web.UI.Page


    'Web Form Designer 生成的代码
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'メモ: 次のプロシージャは Web フォーム デザイナーで必要です。
    'コード エディタを使用して変更しないでください。
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは Web フォーム デザイナで必要です。
        '
        InitializeComponent()
    End Sub

    Protected strMsg, strSql, strScript, i
    ''' <summary>
    ''' Member row values: loaded from sys_pmember in Page_Load, partly overwritten from a posted
    ''' form, then passed to UpdateProjMember.
    ''' </summary>
    Protected sType, sCaller, sEnterDate, sMemberPosition, sContractprice, sWorktimeprice, sExitDate, sValid, sUrl
    Protected objRst, bError
    Protected sSubmit, sNoRecordMsg

    ''' <summary>
    ''' Permission codes split from LoadPerm's comma list; WritePermArray ticks a checkbox when its
    ''' spre_code value is found here.
    ''' </summary>
    Protected maPerm
    ''' <summary>
    ''' muguid is the user being edited and mpguid is the project from the query string; fpguid is
    ''' the project a save targets, which falls back to mpguid and can differ from it when a form is
    ''' posted.
    ''' </summary>
    Protected fpguid, muguid, mpguid

    Protected marray As marray_res

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Call utils.WriteAspHeader()
        utils.LoginCheck()

        If IsNothing(marray) Then
            marray = New marray_res
        End If

        ' Each row pairs a member-position role code with one permission, in the display order of
        ' the user_pposition list; these pairs become the client-side defaults.
        strSql = "SELECT role_code,permission FROM role_permission r INNER JOIN sys_infolist s ON r.role_code=s.infovalue AND s.infocode='user_pposition' ORDER BY s.infosort"

        Call db.OpenDbRst("", strSql, objRst, False)

        strScript = strScript & "function SetDefaultPerm() {" & vbCrLf
        strScript = strScript & "   try{" & vbCrLf
        strScript = strScript & "   var perms = new Array;" & vbCrLf

        i = 0
        Do While Not objRst.eof
            ' The permission is prefixed with chk_ so it matches a checkbox id built by
            ' WritePermArray; a stored permission must therefore have the pre_code form to tick
            ' anything.
            strScript = strScript & "   perms[" & i & "] = new Array(""" & objRst(0).value.ToString & """,""chk_" & objRst(1).value.ToString & """);" & vbCrLf
            i += 1
            objRst.movenext()
        Loop

        ' When the user confirms, the generated function clears every checkbox on the page and
        ' then ticks only those paired with the role currently selected in the memberposition list
        ' of frmModify.
        strScript = strScript & "   var bChange = confirm(""" & utils.getRes("marray_res", "Set_Default_Perm") & """);" & vbCrLf
        strScript = strScript & "   if(bChange){" & vbCrLf
        strScript = strScript & "       var arrInputs;" & vbCrLf
        strScript = strScript & "       var j;" & vbCrLf
        strScript = strScript & "       arrInputs=document.all;" & vbCrLf
        strScript = strScript & "       for(j=0;j<arrInputs.length;j++)" & vbCrLf
        strScript = strScript & "           if(arrInputs[j].tagName.toUpperCase() ==""INPUT"" && arrInputs[j].type && arrInputs[j].type.toUpperCase() ==""CHECKBOX"")arrInputs[j].checked = false;" & vbCrLf
        strScript = strScript & "       for(j=0;j<perms.length;j++) " & vbCrLf
        strScript = strScript & "       { " & vbCrLf
        strScript = strScript & "           if(perms[j][0] == document.frmModify.memberposition.options(document.frmModify.memberposition.selectedIndex).value)" & vbCrLf
        strScript = strScript & "           {" & vbCrLf
        strScript = strScript & "               document.getElementById(perms[j][1]).checked = true;" & vbCrLf
        strScript = strScript & "           } " & vbCrLf
        strScript = strScript & "       } " & vbCrLf
        strScript = strScript & "   } " & vbCrLf
        strScript = strScript & "   } " & vbCrLf
        strScript = strScript & "   catch(e){}" & vbCrLf
        strScript = strScript & "} " & vbCrLf

        objRst = Nothing

        muguid = Request.QueryString("uguid") & ""
        mpguid = Request.QueryString("pguid") & ""
        sCaller = UCase(Request.QueryString("caller") & "")
        sUrl = Request.QueryString("url") & ""

        sType = UCase(Request.QueryString("type") & "")
        sSubmit = UCase(Request.QueryString("submit") & "")

        '判断是用户管理附属信息设置，还是项目人员管理
        If sCaller = "UPROJ" Then
            '判断有无权限
            If mpguid = "" Then
                ' Without a project id this path stops the request; with one it needs global
                ' admin, system project admin, or project admin on that project.
                utils.NoPermEnd("", "sys_ubrow")
            Else
                If Not (utils.getPerm("", "g_admin") Or utils.getPerm("", "sys_padmin") Or _
                        utils.getPerm(mpguid, "padmin")) Then
                    utils.NoPermEnd(mpguid, "padmin")
                End If
            End If

            '取用户人员信息
            strSql = "select * from sys_user where gguid='" & Replace(muguid, "'", "''") & "'"
        Else
            '判断有无权限
            If Not (utils.getPerm("", "g_pcheck") Or utils.getPerm("", "sys_pbrow") Or utils.getPerm("", "sys_padmin")) Then
                ' Global rights are tried first; the project-level roles for mpguid are checked
                ' only when all three global rights are missing.
                If Not (utils.getPerm(mpguid, "padmin") _
                        Or utils.getPerm(mpguid, "tadmin") Or utils.getPerm(mpguid, "proj_mem_admin")) Then
                    utils.NoPermEnd("", "sys_pbrow")
                End If
            End If

            '取项目人员信息
            strSql = "select * from sys_project where gguid='" & Replace(mpguid, "'", "''") & "'"
        End If

        ' A nonzero result from OpenDbRst is treated as failure and ends the response before any
        ' record is read.
        If Not db.OpenDbRst("", strSql, objRst, False) = 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If

        '记录不存在
        If objRst.eof Then
            ' A missing user or project does not stop the page; only the message is set for
            ' display.
            sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
        End If

        objRst.close()

        '取项目人员附属信息
        strSql = "select enterdate,exitdate,memberposition,contractprice,worktimeprice,isvalid from sys_pmember" & _
                 " where pguid='" & Replace(mpguid, "'", "''") & "' and uguid='" & Replace(muguid, "'", "''") & "'"
        Call db.OpenDbRst("", strSql, objRst, False)
        ' With no existing member row these fields stay empty, and that decides the defaults
        ' applied further down.
        If Not (objRst.EOF) Then
            sMemberPosition = objRst("memberposition").value.ToString & ""
            sEnterDate = objRst("enterdate").value.ToString & ""
            sExitDate = objRst("exitdate").value.ToString & ""
            sContractprice = objRst("contractprice").value.ToString & ""
            sWorktimeprice = objRst("worktimeprice").value.ToString & ""
            sValid = objRst("isvalid").value.ToString & ""
        End If
        objRst.Close()

        objRst = Nothing

        If Request.Form.Count = 0 Then
            sType = UCase(Request.QueryString("type") & "")
            ' On a first request that is not a submit, a new entry defaults to valid, while any
            ' other type just targets the query project.
            If sSubmit <> "Y" Then
                If sType = "ENTER" Then
                    sValid = "Y"
                Else
                    fpguid = mpguid
                End If
            End If
        Else '有request forms时，把参数赋给全局变量
            ' A posted form is a save, so it needs system project admin or member admin on the
            ' query project, which is narrower than the viewing checks above.
            If mpguid = "" Then
                utils.NoPermEnd("", "sys_uadmin")
            Else
                If Not (utils.getPerm("", "sys_padmin") Or utils.getPerm(mpguid, "proj_mem_admin")) Then
                    utils.NoPermEnd(mpguid, "padmin")
                End If
            End If

            muguid = Request.Form("uguid") & ""
            If muguid = "" Then
                muguid = Request.QueryString("uguid") & ""
            End If

            fpguid = Request.Form("pguid") & ""

            If fpguid = "" Then
                fpguid = mpguid
            End If
            ' When the form names another project, member admin rights are checked again against
            ' that project before it is used.
            If fpguid <> mpguid Then
                If Not (utils.getPerm("", "sys_padmin") Or utils.getPerm(fpguid, "proj_mem_admin")) Then
                    utils.NoPermEnd(fpguid, "padmin")
                End If
            End If
            sType = UCase(Request.Form("type") & "")
            sEnterDate = Request.Form("enterdate") & ""
            sMemberPosition = Request.Form("memberposition") & ""
            sValid = Request.Form("isvalid") & ""
            ' Prices and exit date are not read from the form; they keep the stored row values and
            ' are only defaulted when empty, e.g. a user with no member row gets 0, 0 and the
            ' current date.
            If sContractprice = "" Then
                sContractprice = "0"
            End If
            If sWorktimeprice = "" Then
                sWorktimeprice = "0"
            End If
            If sExitDate = "" Then
                sExitDate = utils.GetNowDate()
            End If
        End If

        If sSubmit = "Y" Then
            strMsg = UpdateProjMember(sType, fpguid, muguid, sEnterDate, sMemberPosition, sExitDate, sContractprice, sWorktimeprice, sValid, bError)
        End If
        ' Loaded after any save, so the rendered checkboxes show what was just stored; it reads
        ' the permissions for mpguid.
        maPerm = Split(LoadPerm(muguid, mpguid), ",")
    End Sub

    ''' <summary>
    ''' Builds a comma list of permission codes for a user in a project. With a project id, pmember
    ''' is added only when the user has a sys_pmember row, and the sys_permission funcids are
    ''' appended only in that case; with an empty project id the funcids stored under the empty
    ''' pguid are read directly. Example: a member with funcids a_1 and b_2 gives pmember,a_1,b_2; a
    ''' non-member gives an empty string.
    ''' </summary>
    Function LoadPerm(ByVal uguid, ByVal pguid)
        Dim strSql, objRst
        Dim sPerm

        sPerm = ""
        '附加项目角色的权限
        If Not pguid = "" Then
            strSql = "select count(*) from sys_pmember where pguid='" & Replace(pguid, "'", "''") & "' and uguid='" & Replace(uguid, "'", "''") & "' "
            If db.getSQLCount2("", strSql) > 0 Then
                If Not sPerm = "" Then
                    sPerm = sPerm & ","
                End If
                sPerm = sPerm & "pmember"
            End If
        End If

        If pguid = "" Or Not sPerm = "" Then
            ' Codes are appended in funcid order.
            strSql = "select funcid from sys_permission where uguid='" & Replace(uguid, "'", "''") & "' and pguid='" & Replace(pguid, "'", "''") & "' order by funcid"
            db.OpenDbRst("", strSql, objRst, False)
            '根据用户及项目取权限
            Do While Not objRst.Eof
                If Not sPerm = "" Then
                    sPerm = sPerm & ","
                End If
                sPerm = sPerm & objRst.Fields("funcid").value.ToString()
                objRst.MoveNext()
            Loop
            objRst = Nothing
        End If
        LoadPerm = sPerm
    End Function

    ''' <summary>
    ''' Replaces the user's permission rows for fpguid. All existing rows are deleted first, then
    ''' one row is inserted for each posted field whose name starts with chk_. Browsers post only
    ''' ticked checkboxes, so an unticked box ends up with no row. It reads the page fields muguid
    ''' and fpguid rather than parameters, so Page_Load must have set them.
    ''' </summary>
    Function SavePermission(ByVal sType)
        Dim strSql
        Dim strTmp
        strSql = "delete from sys_permission where uguid=" & utils.SqlEncode(muguid) & _
                 " and pguid=" & utils.SqlEncode(fpguid) & ""
        db.ExecuteSQL("", strSql)
        If Not sType = "DELETE" Then
            For Each strTmp In Request.Form
                If Left(strTmp, 4) = "chk_" Then
                    ' Mid from position 5 drops the chk_ prefix, e.g. chk_doc_3 is stored as
                    ' doc_3.
                    strSql = "insert into sys_permission(uguid,pguid,funcid) values(" & utils.SqlEncode(muguid) & "," & utils.SqlEncode(fpguid) & "," & utils.SqlEncodeUnicode(Mid(strTmp, 5)) & ")"
                    db.ExecuteSQL("", strSql)
                End If
            Next
        End If
        Response.Write(strSql)
        utils.resetUserPermInfo(muguid)
    End Function

    '显示菜单数组
    Function WriteMenuArray()
        Dim intI, pre
        Dim arrParas
        Dim title, submenu, strOut, strPerm

        ' gPrjPerm is a flat array read in triples of prefix, group title and submenu list; only
        ' indexes divisible by 3 start a triple, e.g. six entries give groups at 0 and 3.
        arrParas = marray.gPrjPerm
        strOut = ""
        For intI = 0 To UBound(arrParas) - 1
            If intI Mod 3 = 0 Then
                pre = CStr(arrParas(intI))
                title = arrParas(intI + 1)
                submenu = arrParas(intI + 2)

                ' An empty prefix yields a blank cell instead of checkboxes.
                If Not pre = "" Then
                    strPerm = WritePermArray(pre, submenu)
                Else
                    strPerm = "&nbsp;"
                End If

                If Not title = "" Then
                    strOut = strOut & "<TD><FIELDSET style='WIDTH=100%;'><legend><B>" & title & "</B></legend>"
                    ' This opening TD holds the first checkbox of WritePermArray's output, which
                    ' emits no TD of its own while its output is still empty.
                    strOut = strOut & "<TABLE id='GridTable' cellSpacing='1' cellPadding='1' width='100%' border='0' >" & _
                             "<TR><TD>"
                End If

                strOut = strOut & strPerm

                ' The closing markup is written only when a prefix is present.
                If Not pre = "" Then
                    strOut = strOut & "</TR>" & _
                             "</TABLE>" & _
                             "</FIELDSET>" & _
                             "</td><td width=1% height=8></td></tr><tr>"
                    strOut = strOut & "<td  align='right' colspan=3 height=10></td></tr><tr><td width=1% height=8></td>" & vbTab & vbCrLf
                End If
            End If
        Next
        WriteMenuArray = strOut
    End Function

    ''' <summary>
    ''' Renders one checkbox per code/label pair from the comma list sperm, with id chk_ followed by
    ''' spre, an underscore and the code, ticked when that spre_code value is in maPerm. The local i
    ''' counts cells, and a row is closed after every fourth. Lists of more than three pairs get
    ''' fixed 25% cells, e.g. four pairs split into eight entries, so UBound is 7, which is above 6.
    ''' </summary>
    Function WritePermArray(ByVal spre, ByVal sperm)
        Dim arrParas, intI, sOut, strTmp, strChk, sChecked, i
        arrParas = Split(sperm, ",")
        ' Only even indexes start a pair; the label is the next entry.
        For intI = 0 To UBound(arrParas) - 1
            If intI Mod 2 = 0 Then
                If Not sOut = "" And i = 4 Then
                    sOut = sOut & "<TR>" & vbCrLf
                End If
                If UBound(arrParas) > 6 Then
                    If Not sOut = "" Then
                        sOut = sOut & "<TD align=""left"" width=""25%"" >" & vbCrLf
                    End If
                Else
                    If Not sOut = "" Then
                        sOut = sOut & "<TD align=""left"" >" & vbCrLf
                    End If
                End If

                strTmp = spre & "_" & arrParas(intI)

                strChk = "chk_" & strTmp

                sChecked = utils.HasValueInArray(maPerm, strTmp)
                sOut = sOut & "<INPUT type=checkbox name='" & strChk & "' id='" & strChk & "'"
                If sChecked Then
                    sOut = sOut & " checked "
                End If
                sOut = sOut & "><LABEL for='" & strChk & "' noWrap>" & arrParas(intI + 1) & "</LABEL></TD>" & vbCrLf
                i = i + 1
                If i = 4 Then
                    sOut = sOut & "</TR>" & vbCrLf
                    i = 0
                End If
            End If
        Next
        WritePermArray = sOut
    End Function

    ''' <summary>
    ''' Reports whether the user already has a sys_pmember row in the project and, if so, returns
    ''' its isvalid flag through the ByRef argument; when there is no row, isvalid is left
    ''' untouched.
    ''' </summary>
    Function checkPmemExist(ByVal pguid, ByVal uguid, ByRef isvalid)
        Dim objRst, strSql

        strSql = "select pguid,uguid,isvalid from sys_pmember where pguid='" & Replace(pguid, "'", "''") & "' and uguid='" & Replace(uguid, "'", "''") & "'"
        Call db.OpenDbRst("", strSql, objRst, False)

        If Not objRst.EOF Then
            isvalid = objRst("isvalid").value.ToString
            checkPmemExist = True
        Else
            checkPmemExist = False
        End If

        objRst = Nothing
    End Function

    ''' <summary>
    ''' Applies one membership action chosen by type: ENTER inserts a new row, EDIT updates an
    ''' existing one and clears its exitdate, EXIT stamps the exit date and sets isvalid to N, and
    ''' DELETE removes the row. The return value first serves as a success flag and is replaced by
    ''' the message at the end, while bErr gets the inverse of the flag; a rejected action therefore
    ''' returns no message with bErr True.
    ''' </summary>
    Function UpdateProjMember(ByVal sType, ByVal pguid, ByVal uguid, ByVal enterDate, _
                              ByVal memberPosition, ByVal exitDate, ByVal contractprice, _
                              ByVal worktimeprice, ByVal isvalid, ByRef bErr)
        Dim strSql, bCheck, command

        Dim isvalid1
        Dim strMsg
        bCheck = False

        bCheck = checkPmemExist(pguid, uguid, isvalid1)

        UpdateProjMember = True
        '保存项目人员
        command = CreateObject("ADODB.COMMAND")
        If sType = "ENTER" Or sType = "EDIT" Then
            If sType = "EDIT" And bCheck Then
                strSql = "update sys_pmember set enterdate=?,memberposition=?" & _
                         ",contractprice=?,worktimeprice=?,isvalid=?" & _
                         ",exitdate=null where pguid=? and uguid=?"
                ' Parameters are positional, so their append order must follow the ? marks in
                ' strSql.
                command.Parameters.Append(command.CreateParameter( _
                    , 135, 1, 8, enterDate))
                command.Parameters.Append(command.CreateParameter( _
                    , utils.getadVarWChar(), 1, 50, memberPosition))
                command.Parameters.Append(command.CreateParameter( _
                    , 6, 1, , contractprice))
                command.Parameters.Append(command.CreateParameter( _
                    , 6, 1, , worktimeprice))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 1, isvalid))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 50, pguid))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 50, uguid))
                ' Permission rows are rewritten here, before the member row statement is executed
                ' further down.
                Call SavePermission(sType)
            ElseIf sType = "ENTER" And Not bCheck Then
                strSql = "insert into sys_pmember(pguid, uguid, enterdate, memberposition" & _
                         ",exitdate,contractprice,worktimeprice, isvalid) values(?,?,?,?" & _
                         ",null,?,?,?)"

                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 50, pguid))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 50, uguid))
                command.Parameters.Append(command.CreateParameter( _
                    , 135, 1, 8, enterDate))
                command.Parameters.Append(command.CreateParameter( _
                    , utils.getadVarWChar(), 1, 50, memberPosition))
                command.Parameters.Append(command.CreateParameter( _
                    , 6, 1, , contractprice))
                command.Parameters.Append(command.CreateParameter( _
                    , 6, 1, , worktimeprice))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 1, isvalid))
                Call SavePermission(sType)
            ElseIf sType = "ENTER" And bCheck Then
                ' Entering a user who already has a row, valid or not, writes nothing: the message
                ' names the user, the project and the current validity, and the function returns
                ' at once with bErr True.
                strMsg = utils.SFormat(utils.getRes("sysconfig_res", "msPmemRepeat"), _
                           New Object() {utils.SJScriptStrEnc(utils.getUserValue(uguid, "uname")), _
                           utils.SJScriptStrEnc(utils.getProjValue(pguid, "pname")), _
                           utils.SJScriptStrEnc(utils.getCollInfo("VALID", isvalid1 & "", ""))})
                bErr = True
                UpdateProjMember = strMsg
                Exit Function
            Else
                ' EDIT with no existing row is rejected.
                UpdateProjMember = False
            End If
        ElseIf sType = "EXIT" Then
            ' EXIT needs an existing row and leaves the permission rows as they are.
            If bCheck Then
                strSql = "update sys_pmember set exitdate=?" & _
                         ",contractprice=?,worktimeprice=?" & _
                         ",isvalid='N' where pguid=? and uguid=?"
                command.Parameters.Append(command.CreateParameter( _
                    , 135, 1, 8, exitDate))
                command.Parameters.Append(command.CreateParameter( _
                    , 6, 1, 16, contractprice))
                command.Parameters.Append(command.CreateParameter( _
                    , 6, 1, 16, worktimeprice))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 50, pguid))
                command.Parameters.Append(command.CreateParameter( _
                    , 200, 1, 50, uguid))
            Else
                UpdateProjMember = False
            End If
        ElseIf sType = "DELETE" Then
            ' DELETE runs without checking for a row, and permission rows are not touched here.
            strSql = "delete from sys_pmember where pguid=? and uguid=?"
            command.Parameters.Append(command.CreateParameter( _
                , 200, 1, 50, pguid))
            command.Parameters.Append(command.CreateParameter( _
                , 200, 1, 50, uguid))
        Else
            UpdateProjMember = False
        End If

        ' Here the value can only be True or False, because the one message path has already
        ' returned.
        If UpdateProjMember Then
            command.CommandText = strSql
            command.ActiveConnection = db.ConnectDb("")
            command.Execute(, , 1)
            command = Nothing

            ' These resets run after every successful write, for the project and for the user.
            utils.resetPMemList(pguid)

            utils.resetUProj(uguid)

            utils.resetPermInfo(uguid, pguid)
            If sType = "ENTER" Then
                strMsg = utils.getRes("sysconfig_res", "strInsertSuccess")
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Enter") & utils.getUserValue(uguid, "uname") & _
                          "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            ElseIf sType = "EDIT" Then
                strMsg = utils.getRes("sysconfig_res", "strUpdateSuccess")
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Enter") & utils.getUserValue(uguid, "uname") & _
                          "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            ElseIf sType = "EXIT" Then
                strMsg = utils.getRes("sysconfig_res", "strUpdateSuccess")
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Exit") & utils.getUserValue(uguid, "uname") & _
                          "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            Else
                strMsg = utils.getRes("sysconfig_res", "strDeleteSuccess")
                utils.WriteLog2("PROJMANAGE", utils.getRes("sysconfig_res", "cPMem_Log_Delete") & utils.getUserValue(uguid, "uname") & _
                          "->" & utils.getProjValue(pguid, "pname"), 3, uguid)
            End If
        End If
        bErr = Not UpdateProjMember

        UpdateProjMember = strMsg
    End Function
End Class
