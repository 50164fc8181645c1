' Shared base page for the CHKR, BUGR and REQR list and edit pages. It turns single-letter state
' codes into HTML fragments, builds select dropdowns and deletes the stored files linked to a
' record. It also emits a client-side right-click menu and exposes many one-line text wrappers
' that route through getptest_res to getRes. The menu members depend on each other:
' writeContextClientFunction emits the showContext and doContextAction script, and
' writeOnContextEvent emits a per-row attribute that calls showContext. showContext copies the
' row's guid, state and number into hidden fields that doContextAction later reads. So the page
' must also contain elements named oContext, hidGuid, hidState and iNum, and a form named
' FrmShowDetail followed by the first four letters of the object type.
Imports System.Web.UI
Imports seldenix.common
Imports seldenix.common.utils
'项目参数 用到公用常量类
Public Class ProjectParamsPage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' File-type keys. DelPtestFile picks its query from four of them (CHKRT, BUGRR, BUGRT, REQRA)
    ''' and hands the same value on to upload.delAllFile, so a key must match what the upload side
    ''' stores the files under.
    ''' </summary>
    Public Const ptObjChTp As String = "CHKR"
    Public Const ptObjChTstTp As String = "CHKRT"
    Public Const ptObjBgTp As String = "BUGR"
    Public Const ptObjBgRepTp As String = "BUGRR"
    Public Const ptObjBgTstTp As String = "BUGRT"
    Public Const ptObjRhTp As String = "REQR"
    Public Const ptObjRhAnyTp As String = "REQRA"
    Public Const ptObjOtherTp As String = "OTHER"

    ''' <summary>
    ''' Maps a state code to red-font HTML. Some codes take text from getRes in pub_res; V and C
    ''' take it from getCollInfo under pBUGRSTATE; L, G, F and S pass the code itself to getCollInfo
    ''' under pREQRSTATE. For example, "Y" becomes "&lt;font color=red&gt;" plus the gsPASS text
    ''' plus "&lt;/font&gt;". A code with no Case, such as "Q" or "", comes back unchanged and
    ''' unwrapped, because the parameter is overwritten in place and then returned.
    ''' </summary>
    Public Function OutputWorkSate(ByVal cState)
        Select Case cState

            '基本新加
            Case "P"
                cState = "<font color=red>" & getRes("pub_res", "ptWORK_STATE1") & "</font>"
            'Buger
            '基本
            Case "N", "Z"
                cState = "<font color=red>" & getRes("pub_res", "ptWORK_STATE2") & "</font>"
            '基本
            Case "Y", "M", "R", "O", "T", "A"
                cState = "<font color=red>" & getRes("pub_res", "gsPASS") & "</font>"
                '确认
            Case "V"
                cState = "<font color=red>" & getCollInfo("pBUGRSTATE", "V", "") & "</font>"
                '确认不通过
            Case "C"
                cState = "<font color=red>" & getCollInfo("pBUGRSTATE", "C", "") & "</font>"
            'Reqr
            Case "L", "G", "F", "S"
                cState = "<font color=red>" & getCollInfo("pREQRSTATE", cState, "") & "</font>"
            Case "W"
                cState = "<font color=red>" & getRes("pub_res", "gsNOPASS") & "</font>"
        End Select
        OutputWorkSate = cState
    End Function

    ''' <summary>
    ''' Builds an icon tag whose file name is the lowercased code, so "V" always points at
    ''' ../images/state_v.gif. Only the tooltip varies: "P" uses the fixed ptWORK_STATE1 text, while
    ''' any other code uses getCollInfo with sWorkType as the info code. The caller must therefore
    ''' pass the right lookup group, for example "pBUGRSTATE".
    ''' </summary>
    Public Function ViewWorkState(ByVal sWorkType, ByVal cState)
        Dim sText = ""
        Select Case cState
            Case "P"
                sText = "<img src='../images/state_" & LCase(cState) & ".gif' title='" & getRes("pub_res", "ptWORK_STATE1") & "'>"
            Case Else
                sText = "<img src='../images/state_" & LCase(cState) & ".gif' title='" & getCollInfo(sWorkType, cState, "") & "'>"
        End Select
        ViewWorkState = sText
    End Function
    '显示测试任务状态
    Public Function OutputMailTaskState(ByVal lcount, ByVal sType, ByVal cState)
        ' sValue stays empty for any code other than N, P, Y or X, and the result is then only the
        ' indentation. sType takes no part in the output.
        Dim sValue
        Dim sText
        Select Case cState

            '任务分发
            Case "N"
                sValue = "<font size=2>[" & getRes("pub_res", "ptTASK_STATE1") & "]</font>"
            '任务开始
            Case "P"
                sValue = "<font size=2>[" & getRes("pub_res", "ptTASK_STATE2") & "]</font>"
            '任务完成
            Case "Y"
                sValue = "<font size=2>[" & getRes("pub_res", "ptTASK_STATE3") & "]</font>"
            '任务关闭
            Case "X"
                sValue = "<font size=2>[" & getRes("pub_res", "ptTASK_STATE4") & "]</font>"
        End Select
        sText = sValue
        Dim i
        ' Indents by nesting depth. One "&nbsp;&nbsp;" is prefixed for each level above the first,
        ' so lcount 3 adds two prefixes (four spaces), and lcount 1, 0 or a negative value adds
        ' none.
        For i = 2 To lcount
            sText = "&nbsp;&nbsp;" & sText
        Next
        OutputMailTaskState = sText
    End Function
    ''' <summary>
    ''' Renders a version dropdown for a project. An empty pguid falls back to getLastPCd(), so the
    ''' list follows the most recently used project.
    ''' </summary>
    Public Function DspSelVersion(ByVal pguid, ByVal selNm, ByVal selID, ByVal defVal, ByVal ifAll, ByVal strClsNm, ByVal strStyle, ByVal iTabnum)
        '对打开状态读取
        If pguid = "" Then
            pguid = getLastPCd()
        End If
        Dim sHtml
        sHtml = vbTab & "<select name='" & selNm & "' id='" & selID & "' class='" & strClsNm & "'  style='" & strStyle & "'>" & vbCrLf
        ' ifAll works only as a flag here. Any non-empty value is replaced by the localized
        ' ptALL_VERSION text in raw angle brackets, and getPVerListHtmlOptions receives that
        ' label. An empty value is passed on empty.
        If ifAll <> "" Then
            ifAll = "<" & getRes("ptest_res", "ptALL_VERSION") & ">"
        End If
        sHtml = sHtml & getPVerListHtmlOptions(pguid, defVal, ifAll, True)
        sHtml = sHtml & vbTab & "</select>" & vbCrLf
        DspSelVersion = sHtml
    End Function
    ''' <summary>
    ''' Returns the Boolean False instead of HTML when infocode is empty, so callers that write the
    ''' result straight into the page must check for it first.
    ''' </summary>
    Public Function DspSysInfo(ByVal infocode, ByVal selNm, ByVal selID, ByVal defVal, ByVal ifAll, ByVal strClsNm, ByVal strStyle, ByVal iTabnum)
        '对打开状态读取
        If infocode = "" Then
            DspSysInfo = False
            Exit Function
        End If
        Dim sHtml
        sHtml = vbTab & "<select name='" & selNm & "' id='" & selID & "' class='" & strClsNm & "'  style='" & strStyle & "'>" & vbCrLf
        ' Unlike DspSelVersion, the caller's ifAll text is shown as the label itself, wrapped in
        ' escaped brackets, with an empty option value. For example, ifAll "All" yields an option
        ' displaying <All> whose value is ''.
        If ifAll <> "" Then
            sHtml = sHtml & vbTab & "<option value=''>&lt;" & ifAll & "&gt;</option>" & vbCrLf
        End If
        sHtml = sHtml & getCollListHtmlOptions(infocode, defVal, "", True)
        sHtml = sHtml & vbTab & "</select>" & vbCrLf
        DspSysInfo = sHtml

    End Function


    '通过多选人员
    Public Function DspSelPmember(ByVal pguid, ByVal selNm, ByVal selID, ByVal defVal, ByVal ifAll, ByVal strClsNm, ByVal strStyle, ByVal iTabnum)
        '对打开状态读取
        If pguid = "" Then
            pguid = getLastPCd()
        End If
        ' Builds a project-member dropdown. ifAll is forwarded untouched to
        ' getPMemListHTMLOptions, which decides how to render it.
        Dim sHtml
        sHtml = vbTab & "<select name='" & selNm & "' id='" & selID & "' class='" & strClsNm & "'  style='" & strStyle & "'>" & vbCrLf
        sHtml = sHtml & vbTab & getPMemListHTMLOptions(pguid, defVal, ifAll, True)
        sHtml = sHtml & vbTab & "</select>" & vbCrLf
        DspSelPmember = sHtml
    End Function

    Public Function GetStateGraph(ByVal sType, ByVal sState)
        Dim sText
        ' Both parts are lowercased but the language code is not. sType "BUGR" with state "N"
        ' gives "../images/bugr_n_" plus gLangCode() plus ".gif", so image files must exist for
        ' each type, state and language combination.
        sText = "../images/" & LCase(sType) & "_" & LCase(sState) & "_" & gLangCode() & ".gif"
        GetStateGraph = sText
    End Function

    ''' <summary>
    ''' Deletes every stored file attached to a record's result rows (or to its comments when
    ''' sFileTp is "COMMENT"). It first collects the child ids, then removes each one's files
    ''' through upload.
    ''' </summary>
    Public Function DelPtestFile(ByVal sFileTp, ByVal strGguid)
        Dim sUp As New upload
        Dim rst, cnstr, strSelSQL
        ' Doubles single quotes so the guid stays inside the quoted SQL literal; for example, a'b
        ' becomes a''b.
        strGguid = Replace(strGguid, "'", "''")
        Select Case sFileTp
            ' Each query aliases its id column to gguid, so the loop below can read rst("gguid")
            ' whatever table was chosen.
            Case ptObjChTstTp
                strSelSQL = "select wguid as gguid from chkr_result where chkrguid='" & strGguid & "'"
            Case ptObjBgRepTp
                strSelSQL = "select wguid as gguid from bugr_resulta where bugrguid='" & strGguid & "'"
            Case ptObjBgTstTp
                strSelSQL = "select wguid as gguid from bugr_resultb where bugrguid='" & strGguid & "'"
            Case ptObjRhAnyTp
                strSelSQL = "select wguid as gguid from reqr_result where reqrguid='" & strGguid & "'"
            Case "COMMENT"
                strSelSQL = "select gguid from prm_comments  where objguid= '" & strGguid & "'"
        End Select
        cnstr = ""
        ' Any non-zero return is treated as a failure. The page writes the database error text and
        ' Response.End stops the request, so the loop never runs without an open recordset.
        If Database.OpenDbRst(cnstr, strSelSQL, rst, True) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' Walks the recordset row by row. Each child id is passed with the same file type, so
        ' files are found under the type of the result table, not of the parent record.
        Do While Not rst.eof
            sUp.delAllFile(sFileTp, rst("gguid").Value.ToString)
            rst.movenext
        Loop
    End Function
    Public Function ShowStateName(ByVal sInfoCode, ByVal sInfoValue)

        ' Passes an empty third argument to getCollInfo, the same default used by the state
        ' helpers above.
        ShowStateName = getCollInfo(sInfoCode, sInfoValue, "")
    End Function

    '***右键菜单
    Public Function writeOnContextEvent(ByVal iNum, ByVal sObjType, ByVal sObjGuid, ByVal sState, ByVal iHeight, ByVal sActionList)
        ' Returns an attribute, padded with spaces so it can be spliced into a row tag. The
        ' argument order must match showContext(iNum, gGuid, sState, oHeight, sShowDivControl),
        ' and "return false" suppresses the browser's own menu. sActionList is a comma-separated
        ' list of "elementId$flag" entries. For example, "a$Y,b$N" enables element a and disables
        ' element b in the menu.
        writeOnContextEvent = CStr(" onContextMenu=""showContext(" & iNum & ", '" & sObjGuid & "', '" & sState & "', " & iHeight & ", '" & sActionList & "'); return false;"" ")
    End Function

    ''' <summary>
    ''' Emits the page-level menu script for one list family. sAction is set to that family's unlock
    ''' action name, which doContextAction then treats differently from all other actions.
    ''' </summary>
    Public Function writeContextClientFunction(ByVal sObjType As String)
        Dim sRet As String, sAction As String, sHrefUrl As String, sOpenUrl As String
        Dim sLink As String


        Select Case sObjType
            Case "bugr_list", "bugr_search", "bugr_list_ny"
                sAction = "B_UNLOCK"

            Case "chkr_list", "chkr_search", "chkr_list_ny"
                sAction = "C_UNLOCK"

            Case "reqr_list", "reqr_search", "reqr_list_ny"
                sAction = "R_UNLOCK"

        End Select
        sRet = "<script language=javascript>" & vbCrLf
        ' When CanMDataInput() is false, empty stubs are emitted instead. The row attributes still
        ' call showContext, so the functions must exist or the client would raise errors.
        If CanMDataInput() Then
            ' The script relies on window.createPopup and document.all, so the menu needs a
            ' browser that provides both APIs.
            sRet = sRet & "var oPopup = window.createPopup();" & vbCrLf
            sRet = sRet & "function showContext(iNum, gGuid,sState,oHeight,sShowDivControl) {" & vbCrLf
            sRet = sRet & "var oPopupBody = oPopup.document.body;" & vbCrLf
            sRet = sRet & "var lefter ,topper ;" & vbCrLf
            sRet = sRet & "var arrAction;" & vbCrLf
            sRet = sRet & "var arrActionVal;" & vbCrLf
            sRet = sRet & "var actionVal;" & vbCrLf
            sRet = sRet & "var i;" & vbCrLf
            sRet = sRet & "lefter = event.clientX;" & vbCrLf
            sRet = sRet & "topper = event.clientY;" & vbCrLf
            ' Keeps the 141-pixel-wide popup on screen. For example, a click at clientX 900 in a
            ' 1000-pixel body leaves 100 pixels to the right edge, so the menu opens at 759. The
            ' same shift by oHeight is applied vertically when too little room remains below the
            ' click.
            sRet = sRet & "var rightedge = document.body.clientWidth-lefter;" & vbCrLf
            sRet = sRet & "var bottomedge = document.body.clientHeight-topper;" & vbCrLf
            sRet = sRet & "if (rightedge < 141) {" & vbCrLf
            sRet = sRet & "lefter = lefter - 141; }" & vbCrLf
            sRet = sRet & "else {" & vbCrLf
            sRet = sRet & "lefter = lefter; }" & vbCrLf
            sRet = sRet & "if (bottomedge < oHeight) {" & vbCrLf
            sRet = sRet & "topper = topper - oHeight; }" & vbCrLf
            sRet = sRet & "else {" & vbCrLf
            sRet = sRet & "topper = topper; }" & vbCrLf

            ' The enabled and disabled states are set on the page's hidden oContext items before
            ' its innerHTML is copied into the popup. Copying first would show the popup with the
            ' previous row's states. The split character built from Chr(36) is "$".
            sRet = sRet & "arrAction = sShowDivControl.split("","");" & vbCrLf
            sRet = sRet & "for(i=0;i<arrAction.length;i++) {" & vbCrLf
            sRet = sRet & "arrActionValue = arrAction[i].split(" & Chr(34) & Chr(36) & Chr(34) & ");" & vbCrLf
            sRet = sRet & "if (arrActionValue[1] == " & Chr(34) & "Y" & Chr(34) & ") {" & vbCrLf
            sRet = sRet & "document.all(arrActionValue[0]).disabled = false" & vbCrLf
            sRet = sRet & "} else {" & vbCrLf
            sRet = sRet & "document.all(arrActionValue[0]).disabled = true" & vbCrLf
            sRet = sRet & "}" & vbCrLf
            sRet = sRet & "}" & vbCrLf

            sRet = sRet & "oPopupBody.innerHTML = oContext.innerHTML;" & vbCrLf
            sRet = sRet & "oPopup.show(lefter,topper,141, oHeight, document.body);" & vbCrLf
            sRet = sRet & "oPopupBody.onmouseup = closePopup;" & vbCrLf
            ' The popup closes on mouse-up, so the row's guid, state and number are saved in
            ' hidden fields for doContextAction to read after the click.
            sRet = sRet & "document.all(" & Chr(34) & "hidGuid" & Chr(34) & ").value = gGuid;" & vbCrLf
            sRet = sRet & "document.all(" & Chr(34) & "hidState" & Chr(34) & ").value = sState;" & vbCrLf
            sRet = sRet & "document.all(" & Chr(34) & "iNum" & Chr(34) & ").value = iNum;" & vbCrLf
            sRet = sRet & "}" & vbCrLf

            sRet = sRet & "function closePopup()" & vbCrLf
            sRet = sRet & "{" & vbCrLf
            sRet = sRet & "oPopup.hide();" & vbCrLf
            sRet = sRet & "}" & vbCrLf
            sLink = sObjType
            Select Case sLink
                Case "bugr_list", "bugr_search", "bugr_list_ny"
                    ' These VB strings contain JavaScript expressions, not finished URLs. The
                    ' embedded quotes let the emitted code append the hidden-field values at click
                    ' time. The detail URL targets the frame page, and the open URL targets the
                    ' edit page with ifcontinue=Y and link set to the list type.
                    sHrefUrl = """bugr_detail_frame.aspx?" & getLastPCdUrl() & "&bguid="" + document.all(""hidGuid"").value + ""&state="" + document.all(""hidState"").value"
                    sOpenUrl = """bugr_edit_back.aspx?" & getLastPCdUrl() & "&bguid="" + document.all(""hidGuid"").value + ""&state="" + document.all(""hidState"").value + ""&ifcontinue=Y&link=" & sObjType & """"
                Case "chkr_list", "chkr_search", "chkr_list_ny"
                    sHrefUrl = """chkr_detail_frame.aspx?" & getLastPCdUrl() & "&cguid="" + document.all(""hidGuid"").value + ""&state="" + document.all(""hidState"").value"
                    sOpenUrl = """chkr_edit_back.aspx?" & getLastPCdUrl() & "&cguid="" + document.all(""hidGuid"").value + ""&state="" + document.all(""hidState"").value + ""&ifcontinue=Y&link=" & sObjType & """"
                Case "reqr_list", "reqr_search", "reqr_list_ny"
                    sHrefUrl = """reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="" + document.all(""hidGuid"").value + ""&state="" + document.all(""hidState"").value"
                    sOpenUrl = """reqr_edit_back.aspx?" & getLastPCdUrl() & "&rguid="" + document.all(""hidGuid"").value + ""&state="" + document.all(""hidState"").value + ""&ifcontinue=Y&link=" & sObjType & """"
            End Select
            sRet = sRet & "function doContextAction(sActionType, sAction)" & vbCrLf
            sRet = sRet & "{" & vbCrLf
            sRet = sRet & "var sUrl;" & vbCrLf
            sRet = sRet & "var iNum;" & vbCrLf
            sRet = sRet & "iNum = document.all(" & Chr(34) & "iNum" & Chr(34) & ").value;" & vbCrLf
            ' The family's unlock action navigates the window straight to the edit page and
            ' returns. Any other action builds the detail URL instead: "show" adds only m=action,
            ' and other action types add acttype, act and m=0.
            sRet = sRet & "if (sAction==" & Chr(34) & sAction & Chr(34) & ") {" & vbCrLf
            sRet = sRet & "sUrl = " & sOpenUrl & ";" & vbCrLf
            sRet = sRet & "sUrl = sUrl + ""&acttype="" + sActionType + ""&act="" + sAction;" & vbCrLf
            sRet = sRet & "window.location.href = sUrl;" & vbCrLf
            sRet = sRet & "return false;" & vbCrLf
            sRet = sRet & "} else {" & vbCrLf
            sRet = sRet & "if (sActionType==" & Chr(34) & "show" & Chr(34) & "){" & vbCrLf
            sRet = sRet & "sUrl = " & sHrefUrl & " + ""&m="" + sAction;" & vbCrLf
            sRet = sRet & "} else {" & vbCrLf
            sRet = sRet & "sUrl = " & sHrefUrl & " + ""&acttype="" + sActionType + ""&act="" + sAction + ""&m=0"";" & vbCrLf
            sRet = sRet & "}" & vbCrLf
            sRet = sRet & "}" & vbCrLf
            ' Opens the detail in a separate 880 by 600 window when the user's proppopup setting
            ' is "Y" or the list is a search list. Otherwise it submits into the current window.
            ' For "bugr_list" with iNum 3, the form is FrmShowDetailbugr and the window name is
            ' bugrDetail3, so each row gets its own window. The recnum field carries the row
            ' number to the target page.
            If getUserValue(getLoginInfo("gguid"), "proppopup") = "Y" Or sObjType = "bugr_search" Or sObjType = "chkr_search" Or sObjType = "reqr_search" Then
                sRet = sRet & "openwin('', '" & sObjType.Substring(0, 4) & "Detail'+iNum, 880, 600);" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".target='" & sObjType.Substring(0, 4) & "Detail'+iNum;" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".recnum.value=iNum;" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".action = sUrl;" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".submit();" & vbCrLf
            Else
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".target='';" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".recnum.value=iNum;" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".action = sUrl;" & vbCrLf
                sRet = sRet & "FrmShowDetail" + sObjType.Substring(0, 4) & ".submit();" & vbCrLf
            End If
            sRet = sRet & "}" & vbCrLf
        Else
            sRet = sRet & "function showContext(gGuid,sState,oHeight,sShowDivControl) {}" & vbCrLf
            sRet = sRet & "function doContextAction(sActionType, sAction) {}" & vbCrLf
            sRet = sRet & "function closePopup() {}" & vbCrLf
        End If
        sRet = sRet & "</script>" & vbCrLf


        writeContextClientFunction = sRet
    End Function

    '获取ptest资源
    Public Function getptest_res(ByVal sCode)
        ' Forwards to getRes in the ptest_res set. Each wrapper below passes a key spelled exactly
        ' like its own name, so renaming a wrapper must keep the key string unchanged.
        getptest_res = getRes("ptest_res", sCode)
    End Function

    Public Function ptPPRM_NOEDITMGS1()
        ptPPRM_NOEDITMGS1 = getptest_res("ptPPRM_NOEDITMGS1")
    End Function
    Public Function ptPPRM_NOEDITMSG2()
        ptPPRM_NOEDITMSG2 = getptest_res("ptPPRM_NOEDITMSG2")
    End Function
    Public Function ptTask_WorkBeUsed()
        ptTask_WorkBeUsed = getptest_res("ptTask_WorkBeUsed")
    End Function
    Public Function ptTask_WorkBeOthUsed()
        ptTask_WorkBeOthUsed = getptest_res("ptTask_WorkBeOthUsed")
    End Function

    Public Function ptPPRM_TIPS()
        ' Concatenates the two tip texts with no separator, so any spacing or markup between them
        ' must be part of the resource text.
        ptPPRM_TIPS = ptPPRM_TIPS1() & ptPPRM_TIPS2()
    End Function

    Public Function ptPPRM_TIPS1()
        ptPPRM_TIPS1 = getptest_res("ptPPRM_TIPS1")
    End Function
    Public Function ptPPRM_TIPS2()
        ptPPRM_TIPS2 = getptest_res("ptPPRM_TIPS2")
    End Function

    Public Function ptPPRM_SAVETIP1()
        ptPPRM_SAVETIP1 = getptest_res("ptPPRM_SAVETIP1")
    End Function
    Public Function ptPPRM_SAVETIP2()
        ptPPRM_SAVETIP2 = getptest_res("ptPPRM_SAVETIP2")
    End Function
    Public Function ptPPRM_SAVETIP3()
        ptPPRM_SAVETIP3 = getptest_res("ptPPRM_SAVETIP3")
    End Function

    Public Function ptPPRM_PREDATE()
        ptPPRM_PREDATE = getptest_res("ptPPRM_PREDATE")
    End Function
    Public Function ptPPRM_ACTDATE()
        ptPPRM_ACTDATE = getptest_res("ptPPRM_ACTDATE")
    End Function

    Public Function ptPPRM_SELTASK()
        ptPPRM_SELTASK = getptest_res("ptPPRM_SELTASK")
    End Function
    Public Function ptALL_STATUS()
        ptALL_STATUS = getptest_res("ptALL_STATUS")
    End Function
    Public Function ptALL_TASK()
        ptALL_TASK = getptest_res("ptALL_TASK")
    End Function
    ''' <summary>
    ''' DspSelVersion reads this same key directly and wraps it in angle brackets. This wrapper
    ''' returns it bare.
    ''' </summary>
    Public Function ptALL_VERSION()
        ptALL_VERSION = getptest_res("ptALL_VERSION")
    End Function
    Public Function ptALL_MODULE()
        ptALL_MODULE = getptest_res("ptALL_MODULE")
    End Function
    Public Function ptVER_VALID()
        ptVER_VALID = getptest_res("ptVER_VALID")
    End Function
    Public Function ptPROJ_NAME()
        ptPROJ_NAME = getptest_res("ptPROJ_NAME")
    End Function
    Public Function ptMD_NAME()
        ptMD_NAME = getptest_res("ptMD_NAME")
    End Function
    Public Function ptALL_LANGUAGE()
        ptALL_LANGUAGE = getptest_res("ptALL_LANGUAGE")
    End Function
    Public Function ptALL_CAUSE()
        ptALL_CAUSE = getptest_res("ptALL_CAUSE")
    End Function

    ''' <summary>
    ''' Like every wrapper here, these keep no copy of the text and call getRes again on each use.
    ''' </summary>
    Public Function ptC_NOPASS_Title()
        ptC_NOPASS_Title = getptest_res("ptC_NOPASS_Title")
    End Function
    Public Function ptC_CONF_Title()
        ptC_CONF_Title = getptest_res("ptC_CONF_Title")
    End Function
    Public Function ptC_TEST_Title()
        ptC_TEST_Title = getptest_res("ptC_TEST_Title")
    End Function
    Public Function ptC_TCONF_Title()
        ptC_TCONF_Title = getptest_res("ptC_TCONF_Title")
    End Function

    Public Function ptB_NOPASS_Title()
        ptB_NOPASS_Title = getptest_res("ptB_NOPASS_Title")
    End Function
    Public Function ptB_CONF_Title()
        ptB_CONF_Title = getptest_res("ptB_CONF_Title")
    End Function
    Public Function ptB_DEBUG_Title()
        ptB_DEBUG_Title = getptest_res("ptB_DEBUG_Title")
    End Function
    Public Function ptB_DCONF_Title()
        ptB_DCONF_Title = getptest_res("ptB_DCONF_Title")
    End Function
    Public Function ptB_TEST_Title()
        ptB_TEST_Title = getptest_res("ptB_TEST_Title")
    End Function
    Public Function ptB_TCONF_Title()
        ptB_TCONF_Title = getptest_res("ptB_TCONF_Title")
    End Function

    Public Function ptR_NOPASS_Title()
        ptR_NOPASS_Title = getptest_res("ptR_NOPASS_Title")
    End Function
    Public Function ptR_CONF_Title()
        ptR_CONF_Title = getptest_res("ptR_CONF_Title")
    End Function
    Public Function ptR_ANALY_Title()
        ptR_ANALY_Title = getptest_res("ptR_ANALY_Title")
    End Function
    Public Function ptR_ACONF_Title()
        ptR_ACONF_Title = getptest_res("ptR_ACONF_Title")
    End Function

    '项目简介 ptPPRM_DESC
    Public Function ptPPRM_DESC()
        ptPPRM_DESC = getptest_res("ptPPRM_DESC")
    End Function
    '项目成员变更提示 ptPPRM_PROJTIPS
    Public Function ptPPRM_PROJTIPS()
        ptPPRM_PROJTIPS = getptest_res("ptPPRM_PROJTIPS")
    End Function
    '选择任务负责人 ptPPRM_TASKMEN
    Public Function ptPPRM_TASKMEN()
        ptPPRM_TASKMEN = getptest_res("ptPPRM_TASKMEN")
    End Function

    '当前处理人 ptWorkFlow_TITLE
    Public Function ptWorkFlow_TITLE()
        ptWorkFlow_TITLE = getptest_res("ptWorkFlow_TITLE")
    End Function


    '文件说明 ptMEMO
    Public Function ptMEMO()
        ptMEMO = getptest_res("ptMEMO")
    End Function

    '结果验证TitlePCd
    Public Function ptPPRM_SAVERESULT_CTITLE()
        ptPPRM_SAVERESULT_CTITLE = getptest_res("ptPPRM_SAVERESULT_CTITLE")
    End Function
    Public Function ptPPRM_SAVERESULT_RTITLE()
        ptPPRM_SAVERESULT_RTITLE = getptest_res("ptPPRM_SAVERESULT_RTITLE")
    End Function
    Public Function ptPPRM_SAVERESULT_BTITLE()
        ptPPRM_SAVERESULT_BTITLE = getptest_res("ptPPRM_SAVERESULT_BTITLE")
    End Function
    Public Function ptPPRM_SAVERESULT_DATE()
        ptPPRM_SAVERESULT_DATE = getptest_res("ptPPRM_SAVERESULT_DATE")
    End Function
    Public Function ptPPRM_SAVERESULT_COUNTS()
        ptPPRM_SAVERESULT_COUNTS = getptest_res("ptPPRM_SAVERESULT_COUNTS")
    End Function
    '已保存的结果
    Public Function ptCHKRSEARCH_SAVERESUKLT_TITLE()
        ' The key keeps the spelling SAVERESUKLT, so the resource entry must be named the same
        ' way.
        ptCHKRSEARCH_SAVERESUKLT_TITLE = getptest_res("ptCHKRSEARCH_SAVERESUKLT_TITLE")
    End Function

    '数据已确认
    Public Function ptDATA_ALREADY_CONFIRMED()
        ptDATA_ALREADY_CONFIRMED = getptest_res("ptDATA_ALREADY_CONFIRMED")
    End Function


    '分析
    Public Function ptSTATE_ANALYSE()
        ptSTATE_ANALYSE = getptest_res("ptSTATE_ANALYSE")
    End Function

    ' 测试
    Public Function ptSTATE_TEST()
        ptSTATE_TEST = getptest_res("ptSTATE_TEST")
    End Function

    ' 修复
    Public Function ptSTATE_REVISE()
        ptSTATE_REVISE = getptest_res("ptSTATE_REVISE")
    End Function

    ' 复测
    Public Function ptSTATE_RETEST()
        ptSTATE_RETEST = getptest_res("ptSTATE_RETEST")
    End Function

    '项目阶段
    Public Function ptC_ProjPhase()
        ptC_ProjPhase = getptest_res("ptC_ProjPhase")
    End Function

    Public Function ptALL_PRIORITY()
        ptALL_PRIORITY = getptest_res("ptALL_PRIORITY")
    End Function

    Public Function ptALL_SEVERITY()
        ptALL_SEVERITY = getptest_res("ptALL_SEVERITY")
    End Function

    Public Function ptR_RequestUser()
        ptR_RequestUser = getptest_res("ptR_RequestUser")
    End Function


    Public Function ptR_RequestDate()
        ptR_RequestDate = getptest_res("ptR_RequestDate")
    End Function

    Public Function ptB_BUGRACUSEUSER()
        ptB_BUGRACUSEUSER = getptest_res("ptB_BUGRACUSEUSER")
    End Function

    Public Function ptB_FINDUSER()
        ptB_FINDUSER = getptest_res("ptB_FINDUSER")
    End Function

    Public Function ptB_FINDDATE()
        ptB_FINDDATE = getptest_res("ptB_FINDDATE")
    End Function

    Public Function ptCHANGEVER()
        ptCHANGEVER = getptest_res("ptCHANGEVER")
    End Function


    '!转换状态的注释
    Public Function ptALL_STATE_CONVERT()
        ' Returns only the resource text. Any state conversion is left to the calling page.
        ptALL_STATE_CONVERT = getptest_res("ptALL_STATE_CONVERT")
    End Function

    '可区分的标题
    Public Function ptALL_AUTO_CD()
        ptALL_AUTO_CD = getptest_res("ptALL_AUTO_CD")
    End Function

    Public Function ptALL_CD()
        ptALL_CD = getptest_res("ptALL_CD")
    End Function

    '功能说明：取端 B 通过类状态主题
    Public Function ptB_PASS_Title()
        ' The B-prefixed title wrappers in this group and earlier (NOPASS, CONF, DEBUG and the
        ' others) differ only in the key they pass to getptest_res.
        ptB_PASS_Title = getptest_res("ptB_PASS_Title")
    End Function

    '功能说明：取端 B 关闭类状态主题
    Public Function ptB_CLOSE_Title()
        ptB_CLOSE_Title = getptest_res("ptB_CLOSE_Title")
    End Function
    '功能说明：取端 B 状态主题
    Public Function ptB_CSTATE_Title()
        ptB_CSTATE_Title = getptest_res("ptB_CSTATE_Title")
    End Function

End Class
