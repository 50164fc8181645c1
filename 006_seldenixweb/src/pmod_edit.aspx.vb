' Serves the add, view, edit and delete page for a project module stored in sys_pmodule, where
' modules form a tree through mparent, with mlevel as depth and childnumber as the count of direct
' children. Page_Load checks login and permissions and configures the shared EditPage form with
' its actions and controls. On first entry it loads the record, or session data for an add; on
' submit it parses and checks the posted values. A submitted add or edit writes the row,
' recomputes the module's level, relevels its descendants through UpdateTree, adjusts the parents'
' child counts and then redirects. Deletion goes through DeleteModule, which refuses while
' dependants exist; IsInSubtree keeps a module from being moved under itself, and GetChildren
' builds client-side script from the same tree.
Imports system.data.Oledb
Imports seldenix.common
Public Class pmod_edit
    Inherits System.Web.UI.Page

    Protected sAction
    Protected sActionType
    ''' <summary>
    ''' Project key from the query string; IsInSubtree and UpdateTree read this field instead of
    ''' taking it as a parameter, so Page_Load must set it before they run.
    ''' </summary>
    Protected pguid
    ''' <summary>
    ''' Module gguid; on an add it is replaced with a freshly generated key, so the later updates
    ''' and the redirect target the new row.
    ''' </summary>
    Protected mguid
    Protected sPMGuid
    Protected sMParent
    Protected sPMName
    Protected sMLevel
    Protected sPMState
    Protected sUDesigner
    Protected sUProgrammer
    Protected sUTestor
    Protected sIsvalid
    Protected sPMDesc
    Protected strSql
    Protected objRst
    Protected bSubmit
    Protected bAutoExtendBugrcd
    Protected sLockFlag
    Protected bDeleteFlag
    Protected sMsg
    Protected lmlevel
    Protected sNoRecordMsg
    ''' <summary>
    ''' Collects the array assignment lines produced across all recursive GetChildren calls.
    ''' </summary>
    Protected strFinal
    ''' <summary>
    ''' Running index into the aGuid array that GetChildren emits; Page_Load sets it to 0 and the
    ''' recursive calls keep advancing it.
    ''' </summary>
    Protected n

    Protected oedit As New seldenix.common.EditPage
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        pguid = Request.QueryString("pguid") & ""
        ' Access passes with any one of the three global permissions or any one of the three
        ' permissions scoped to this pguid; NoPermEnd runs only when both groups fail.
        If Not (utils.getPerm("", "g_pcheck") Or _
                utils.getPerm("", "sys_pbrow") Or _
                utils.getPerm("", "sys_padmin")) AndAlso _
           Not (utils.getPerm(pguid, "padmin") Or _
                utils.getPerm(pguid, "tadmin") Or _
                utils.getPerm(pguid, "proj_mod_admin")) Then
            utils.NoPermEnd("", "sys_pbrow")
        End If


        n = 0
        mguid = Request.QueryString("mguid") & ""
        sMParent = Request.Form("mparent") & ""
        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")
        ' With no act parameter the page falls back to a read-only view, whatever acttype held.
        If sAction = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If


        If (UCase(Request.QueryString("submit"))  = "Y" ) Then
            bSubmit = True
        Else
            bSubmit = False
        End If

        '将数据提交到EDIT 类中，进行初始化
        'tablename，uniquename必须是数据库中唯一确定一条记录的字段总称
        'refpage 为此处，有cancel 按纽时，必须指定按原来提交页面的地址进行填写
        oedit.WEInit(pguid, "frmpmodadd", "../")

        '动作定义部分
        oedit.WEResetActionsArray(4)
        oedit.WEAddAction("VIEW", "VIEW", "")
        oedit.WEAddAction("SUBMIT", "ADD", _
                "[pmname],pmdesc,[pmstate],mparent,udesigner,uprogrammer,utestor")
        oedit.WEAddAction("MODIFY", "EDIT", _
                "[pmname],pmdesc,[pmstate],mparent,udesigner,uprogrammer,utestor")
        oedit.WEAddAction("DELETE", "DELETE", "")

        '控件定义部分
        oedit.WEResetControlsArray(6)
        'WEAddControl (control name,field name,control type,input type,
        '             field type,control desc,control size,
        '             NotNull?,extend info,
        '             out page check script)
        'control type is one of UCONTROL,SELECT,INPUT
        'UCONTROL means that control has type and value.
        'when UCONTROL, inputtype like DATE, FLOAT specify input form
        'you can also define it direct. if it has ' ', it will be output directly.
        'if it is '', it will use default and just like normal control as input 
        'if it is '.', UCONTROL will not output but including fieldname.type_date,fieldname.num_value
        'field type
        'when ctrltype is select, inputtype will be None, fieldtype will used to get drop down items
        'extinfo used when fieldtype is update type, used to display other field value
        'extinfo can  contain maxlength info. maxlength:25 at 5th character
        'outscript used to specify script that will write to ascript
        'when NOTNULL is true, must surpport function BuildCheckFuncScript
        'extinfo 此项可以存放所有的可选项，所以实际上此项可以用于所有的INPUT控件，如果为DATE
        'INPUTTYPE,此项用于指定日期格式，如  YYYY-MM-DD
        '注1:控件的大小请指定于picsize 中，所有的控件大小指定都必须放在此处
        '    但extinfo仍可以用于扩展指定部分属性，如 maxlength:25
        '
        oedit.WEAddControl("pmname", _
                "pmname", "INPUT", "TEXT", "NVARCHAR", _
                utils.getRes("pman_res", "pmMoudlename"), "50", True, "width:190px", "colspan=3")
        oedit.WEAddControlExt("pmstate", _
                "pmstate", "SELECT", "INFO", "VARCHAR", _
                utils.getRes("pman_res", "pmstate"), "", False, "width:190px", "colspan=3", False, True, "D", "pMODULESTATE", "", "", "")
        oedit.WEAddControl("udesigner", _
                "udesigner", "SELECT", "PMEM", "VARCHAR", _
                utils.getRes("pman_res", "pmdesigner"), "", False, "width:190px", "colspan=3")
        oedit.WEAddControl("uprogrammer", _
                "uprogrammer", "SELECT", "PMEM", "VARCHAR", _
                utils.getRes("pman_res", "pmprogramer"), "", False, _
                "width:190px", "colspan=3")
        oedit.WEAddControl("utestor", _
                "utestor", "SELECT", "PMEM", "VARCHAR", _
                utils.getRes("pman_res", "pmtester"), "", False, "width:190px", "colspan=3")

        oedit.WEAddControl("pmdesc", _
                "pmdesc", "UCONTROL", "MEDIT", "NVARCHAR", _
                utils.getRes("pman_res", "pmMoudleDesc"), "200", False, "width:550px;height:90px", "colspan=7")
        'write the page part
        'write add part of this page
        oedit.WELoadAction(sActionType, sAction)
        If (sAction = "ADD") Then oedit.WESetAddModel(True)

        'write other part
        sLockFlag = ""
        bDeleteFlag = False
        bAutoExtendBugrcd = True
        If Not bSubmit Then
            '初始进入时请求处理部分
            If sAction <> "ADD" Then
                strSql = "select * from sys_pmodule " & _
                        "where pguid=" & utils.SqlEncode(pguid) & " and gguid=" & utils.SqlEncode(mguid)
                ' A non-zero return from OpenDbRst is treated as failure and ends the response at
                ' once.
                If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If

                If Not objRst.eof Then
                    ' A posted mparent takes precedence; otherwise the stored parent is kept so
                    ' the rest of the request knows the current parent.
                    If sMParent = "" Then
                        sMParent = objRst("mparent").value.ToString
                    End If
                    oedit.WELoadDataFromRst(objRst)
                Else
                    sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")

                End If
            End If

            If sAction = "ADD" Then
                ' For a new module the form is prefilled from values that WESaveDataToSession
                ' stored on an earlier submit in this session.
                oedit.WELoadDataFromSession()
                oedit.WESetControlValue("pmstate", 12, "D")
            End If

        Else
            '此处是提交后的处理部分
            '此处首先将所有控件值内容读入 ，并放回Session 中，以供其他Asp 页面调用

            oedit.WEParseData()
            oedit.WESaveDataToSession()
            '分解并分析数据，做一些内容合法性等的检查
            oedit.WEAnalyseData()
        End If

        '此处是动作的特殊处理部分
        '有些动作处理后直接编写处理代码，然后进入VIEW 动作进行显示
        '当然，如果不按这种方式进行，可以自行定义或增加动作，然后指定Sql语句即可
        If sAction = "ADD" And bSubmit Then
            strSql = "select max(sortid) from sys_pmodule"
            ' New modules sort after all existing ones: with a highest sortid of 7 the new row
            ' gets 8. This local n shadows the field n used by GetChildren.
            Dim n = db.getSQLCount2("", strSql) + 1
            mguid = utils.GetGGUID()
            ' A minimal row is inserted first with a placeholder code and an empty name. The
            ' update below then applies the posted fields through WEBuildUpdateSQL, so add and
            ' edit share one field-writing path.
            strSql = "insert into sys_pmodule(gguid,pguid,mcd,pmname,btime,mtime,sortid,isvalid) values (" & utils.SqlEncode(mguid) & "," & utils.SqlEncode(pguid) & ",'No Code','',"
            strSql = strSql & utils.SDateTimeEnc(utils.GetNowTime) & "," & utils.SDateTimeEnc(utils.GetNowTime) & "," & n & ",'Y')"
            db.ExecuteSQL("", strSql)
            utils.resetProjModInfo(pguid, mguid)

            strSql = "update sys_pmodule set " & oedit.WEBuildUpdateSQL & _
                    " where gguid=" & utils.SqlEncode(mguid)
            db.ExecuteSQL("", strSql)
            utils.WriteLog2(utils.getRes("sysconfig_res", "LOGTP_MODMANAGES"), utils.getRes("pman_res", "LOGTP_PMODADD"), 3, mguid)
        End If

        Dim sOldParent = ""
        If sAction = "EDIT" And bSubmit Then
            ' The stored parent is read before the update so the child counts of the old and new
            ' parents can be adjusted afterwards.
            sOldParent = utils.getProjModValue(pguid, mguid, "mparent") & ""
            ' Moving a module under itself or one of its descendants would form a cycle, so such a
            ' choice quietly keeps the old parent.
            If IsInSubtree(mguid, sMParent) Then sMParent = sOldParent
            strSql = "update sys_pmodule set " & oedit.WEBuildUpdateSQL & _
                    " where gguid=" & utils.SqlEncode(mguid) & " and pguid=" & utils.SqlEncode(pguid)
            db.ExecuteSQL("", strSql)
            utils.resetProjModInfo(pguid, mguid)
            utils.WriteLog2(utils.getRes("sysconfig_res", "LOGTP_MODMANAGES"), utils.getRes("pman_res", "LOGTP_PMODMODI"), 3, mguid)
        End If

        ' On an add sOldParent stays empty, so below only the new parent's count rises.
        If (sAction = "ADD" Or sAction = "EDIT") And bSubmit Then
            ' Example: a parent at level 2 gives this module level 3; a parent whose mlevel is
            ' missing or not numeric makes it 1.
            If sMParent = "" Then
                lmlevel = 1
            Else
                lmlevel = utils.getProjModValue(pguid, sMParent, "mlevel")
                If IsNumeric(lmlevel) Then
                    lmlevel = CLng(lmlevel) + 1
                Else
                    lmlevel = 1
                End If
            End If
            ' mparent is written again because WEBuildUpdateSQL stored the posted value, while
            ' sMParent may since have been reverted by IsInSubtree.
            strSql = "update sys_pmodule set mparent=" & utils.SqlEncode(sMParent) & _
                    " where gguid=" & utils.SqlEncode(mguid) & " and pguid=" & utils.SqlEncode(pguid)
            db.ExecuteSQL("", strSql)

            strSql = "update sys_pmodule set mlevel=" & lmlevel & _
                    " where gguid=" & utils.SqlEncode(mguid) & " and pguid=" & utils.SqlEncode(pguid)
            db.ExecuteSQL("", strSql)
            utils.resetProjModInfo(pguid, mguid)

            ' Must run after this module's mlevel is stored, since each child's level is read back
            ' from its parent's row.
            UpdateTree(mguid)

            'update parent node child count
            If sMParent <> "" And sMParent <> sOldParent Then
                ' When the parent changes, the new parent's count rises by one and the old one's falls by one.
                strSql = "update sys_pmodule set childnumber=childnumber+1 " & _
                    "where gguid=" & utils.SqlEncode(sMParent) & " and pguid=" & utils.SqlEncode(pguid)
                db.ExecuteSQL("", strSql)
                utils.resetProjModInfo(pguid, sMParent)
            End If
            ' After an edit that leaves the parent unchanged, neither count update runs.
            If sOldParent <> "" And sOldParent <> sMParent Then
                strSql = "update sys_pmodule set childnumber=childnumber-1 " & _
                    "where gguid=" & utils.SqlEncode(sOldParent) & " and pguid=" & utils.SqlEncode(pguid)
                db.ExecuteSQL("", strSql)
                utils.resetProjModInfo(pguid, sOldParent)
            End If

        End If

        ' Deletion happens on any request with act=delete, not only on a submit.
        If sAction = "DELETE" Then
            sMsg = DeleteModule(pguid, mguid)

            ' An empty return means the row was deleted; otherwise sMsg holds the refusal message
            ' shown in the view that follows.
            If sMsg = "" Then
                '删除成功
                utils.resetProjModInfo(pguid, mguid)
                bDeleteFlag = True
                sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
            End If
            '删除成功后，将动作指定到VIEW部分，以显示可能出现的错误信息
            sActionType = "VIEW"
            sAction = "VIEW"
        End If

        '如果提交了，则进行Redirect 操作
        If (bSubmit) Then
            ' addmore=Y reopens a blank add form for the same project; otherwise the saved module
            ' is shown.
            If Request.Form("addmore") & "" = "Y" Then
                Response.Redirect("pmod_edit.aspx?pguid=" & pguid & "&acttype=submit&act=add")
            Else
                Response.Redirect("pmod_edit.aspx?act=view&acttype=view&pguid=" & pguid & "&mguid=" & mguid)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns an empty string after deleting the module, or else the resource message of the first
    ''' blocking check: child modules, then checkers in chkr, then bugs in bugr that reference it.
    ''' Only when all three counts are zero does it decrement the parent's childnumber, delete the
    ''' row and write a log entry keyed by pguid.
    ''' </summary>
    Function DeleteModule(ByVal pguid, ByVal mguid)
        Dim nCount, sMparent, strSql
        '检查是否有子模块

        DeleteModule = ""
        strSql = "select count(*) from sys_pmodule where pguid=" & utils.SqlEncode(pguid) & " and mparent=" & utils.SqlEncode(mguid) & ""
        nCount = db.getSQLCount2("", strSql)
        If nCount > 0 Then
            DeleteModule = utils.getRes("pman_res", "msModDel_Child")
            Exit Function
        End If
        '检查是否有Checker
        strSql = "select count(*) from chkr where pguid=" & utils.SqlEncode(pguid) & " and mguid=" & utils.SqlEncode(mguid) & ""
        nCount = db.getSQLCount2("", strSql)
        If nCount > 0 Then
            DeleteModule = utils.getRes("pman_res", "msModDel_Chkr")
            Exit Function
        End If
        '检查是否有 提到此模块的BUG
        strSql = "select count(*) from bugr where pguid=" & utils.SqlEncode(pguid) & " and mguid=" & utils.SqlEncode(mguid) & ""
        nCount = db.getSQLCount2("", strSql)
        If nCount > 0 Then
            DeleteModule = utils.getRes("pman_res", "msModDel_Bugr")
            Exit Function
        End If

        '检查是否有上级模块，有则将上级模块的子节点计数器减1
        sMparent = utils.getProjModValue(pguid, mguid, "mparent")
        ' Root modules have no parent whose count needs adjusting.
        If sMparent <> "" Then
            strSql = "update sys_pmodule set childnumber=childnumber-1 " & _
                    "where gguid=" & utils.SqlEncode(sMparent) & " and pguid=" & utils.SqlEncode(pguid)
            db.ExecuteSQL("", strSql)

        End If

        '可以删除此模块
        strSql = "delete from sys_pmodule where gguid=" & utils.SqlEncode(mguid) & " and pguid=" & utils.SqlEncode(pguid)
        db.ExecuteSQL("", strSql)
        utils.resetProjModInfo(pguid, mguid)
        utils.WriteLog2("MODMANAGE", utils.getRes("pman_res", "LOGTP_PMODDEL"), 3, pguid)
    End Function

    ''' <summary>
    ''' True when any module row names strmguid as its parent; unlike the child check in
    ''' DeleteModule, this count is not limited to one project.
    ''' </summary>
    Function IfHasChild(ByVal strmguid)
        'Check whether mguid has any child itself
        Dim nCount, strSql
        strSql = "select count(gguid) from sys_pmodule where mparent=" & utils.SqlEncode(strmguid)
        nCount = db.getSQLCount2("", strSql)
        IfHasChild = nCount > 0
    End Function

    ''' <summary>
    ''' Walks from sNode up the mparent chain of the current project until it reaches an empty
    ''' parent, and returns True as soon as sRoot is met, including when sNode equals sRoot.
    ''' Example: with A above B above C, IsInSubtree(A, C) visits C, B, then A, and returns True.
    ''' </summary>
    Private Function IsInSubtree(ByVal sRoot, ByVal sNode) As Boolean
        Dim sCur = sNode & ""
        Do While sCur <> ""
            If sCur = sRoot & "" Then Return True
            sCur = utils.getProjModValue(pguid, sCur, "mparent") & ""
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Depth-first: each direct child of sMguid gets its parent's mlevel plus one. The child's row
    ''' is written and its cached info reset, and the same is done for its own children before the
    ''' loop moves on. A parent at level 2 gives children level 3 and grandchildren level 4.
    ''' </summary>
    Function UpdateTree(ByVal sMguid)
        'Update all children's level value according to its parent
        Dim rs, pg, md, nlevel, strSql
        strSql = "select gguid, mparent from sys_pmodule where mparent=" & utils.SqlEncode(sMguid) & ""
        db.OpenDbRst("", strSql, rs, True)
        Do While Not rs.eof
            pg = rs("gguid").value.ToString
            md = rs("mparent").value.ToString
            ' md equals sMguid for every row here, so it is empty only when the function is called
            ' with an empty key, which puts top-level rows at level 1.
            If md = "" Then
                nlevel = 1
            Else
                nlevel = utils.getProjModValue(pguid, md, "mlevel")
                If IsNumeric(nlevel) Then
                    nlevel = CLng(nlevel) + 1
                Else
                    nlevel = 1
                End If
            End If
            strSql = "update sys_pmodule set mlevel=" & nlevel & _
                " where gguid=" & utils.SqlEncode(pg)
            db.ExecuteSQL("", strSql)
            utils.resetProjModInfo(pguid, pg)
            UpdateTree(pg)
            rs.MoveNext()
        Loop
        rs.Close()

    End Function

    ''' <summary>
    ''' Returns a JavaScript fragment that fills aGuid with the gguid of every descendant of sMguid.
    ''' The fragment then rejects the form, with an alert and return false, when the chosen mparent
    ''' is one of them; the bare return means it belongs inside a function body. Recursion shares
    ''' the fields n and strFinal, so deeper levels are appended before their parent's own list, and
    ''' a second call in the same request would repeat entries.
    ''' </summary>
    Function GetChildren(ByVal sMguid)
        Dim rs, pg, outstr, FinalStr, thisstr, checkstr, goontest, strSql
        checkstr = "  for(var i = 0; i<aGuid.length; i++) {" & vbCrLf
        checkstr = checkstr & "     if (aGuid[i] == document.frmpmodadd.mparent.value) {" & vbCrLf
        checkstr = checkstr & "     alert('" & utils.getRes("pman_res", "strErrSelect") & "');" & vbcrlf
        checkstr = checkstr & "     return false;" & vbcrlf
        checkstr = checkstr & " }}" & vbcrlf


        thisstr = thisstr & "   var aGuid = new Array();" & vbcrlf
        strSql = "select gguid, mparent from sys_pmodule where mparent=" & utils.SqlEncode(sMguid) & ""
        db.OpenDbRst("", strSql, rs, True)
        Do While Not rs.eof
            pg = rs("gguid").value.ToString
            ' n numbers the entries across all recursion levels, so indices never collide between
            ' branches.
            outstr = outstr & "   aGuid[" & n & "] = '" & pg & "';" & vbcrlf
            n = n + 1

            ' The recursive return value is discarded; only its additions to strFinal and n are
            ' kept.
            GetChildren(pg)

            rs.MoveNext()
        Loop
        rs.Close()
        strFinal = strFinal & outstr

        GetChildren = thisstr & strFinal & checkstr & FinalStr & goontest
    End Function
End Class
