Imports System
Imports Microsoft.VisualBasic
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Data.OleDb
Imports System.Runtime.Remoting
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpUtility

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Notifies each listed recipient about a workflow action on a check, bug, requirement,
    ''' project-state or comment record. The record's summary is loaded once, and then a localized
    ''' message text, an HTML detail block and a detail-page link are built for each recipient and
    ''' passed to utils.TaskNotify. One Select on sObjTable chooses the SQL and the link, and the
    ''' five columns read from the record feed both the message placeholders and the detail lines.
    ''' Each recipient's text is built in that recipient's default language, and the sender is
    ''' skipped unless the msg_notifyself setting is "Y". Nothing is sent when arrTo is not an
    ''' array.
    ''' </summary>
    Public Function WKSSendWorkFlowMsg(ByVal sPGuid, ByVal sUguid, ByVal arrTo, ByVal sObjTable, ByVal sObjGuid, ByVal sActionType, ByVal sAction, Optional ByVal cTitle = "", Optional ByVal sComment = "", Optional ByVal AttCount = 0)
        Dim i_rst, sSQL As Object
        Dim sMsgTitle, sMsgCode As Object
        Dim old_lang As Object
        Dim sObjName, sCtxMyState As Object
        Dim sCtxYourAttitude As Object
        Dim sObjOutline As Object
        Dim sCtxMCState As Object
        Dim sCtxYCState As Object
        Dim sCtxOutline As Object
        Dim sUserCode As Object
        Dim sMsgText As Object
        Dim sMsgUrl As Object
        Dim cvalid As Object
        Dim sMyAct As Object
        ' A non-array arrTo, such as a single user code passed as a plain string, sends nothing at
        ' all.
        If IsArray(arrTo) Then
            ' The m flag in the record links is "1" when the action ends with one of these
            ' suffixes. The match is case-sensitive, so "APPROVE_R" gives "1" but "approve_r"
            ' gives "0".
            If Right(sAction, 2) = "_Y" Or Right(sAction, 2) = "_M" Or Right(sAction, 2) = "_R" Or Right(sAction, 2) = "_V" Or Right(sAction, 2) = "_D" Or Right(sAction, 2) = "_T" Then
                sMyAct = "1"
            Else
                sMyAct = "0"
            End If
            ' Any action starting with W_, in any case, forces m to "1" whatever its suffix.
            If Left(UCase(sAction), 2) = "W_" Then
                sMyAct = "1"
            End If


            ' Each branch picks the SQL that loads the record's five summary columns and the
            ' relative detail-frame URL. An sObjTable outside these cases leaves both unset, so no
            ' record is read and the link is empty.
            Select Case UCase(sObjTable)
                Case "CHKR"
                    ' Single quotes in the guid are doubled so it stays inside the SQL string
                    ' literal. The guid is placed into the URL as passed.
                    sSQL = "select chkrcd,chkroutline,vguid,mguid,state from chkr where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pprm/chkr_detail_frame.aspx?" & utils.getLastPCdUrl() & "&cguid=" & sObjGuid & "&m=" & sMyAct

                Case "BUGR"
                    sSQL = "select bugrcd,bugroutline,vguid,mguid,state from bugr where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pprm/bugr_detail_frame.aspx?" & utils.getLastPCdUrl() & "&bguid=" & sObjGuid & "&m=" & sMyAct

                Case "REQR"
                    sSQL = "select reqrcd,reqroutline,vguid,mguid,state from reqr where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pprm/reqr_detail_frame.aspx?" & utils.getLastPCdUrl() & "&rguid=" & sObjGuid & "&m=" & sMyAct

                Case "PROJ_STATE"
                    ' Actions prefixed E_ link to the estimate detail page instead of the
                    ' project-state page, and both branches read the same row.
                    If Left(UCase(sAction & ""), 2) = "E_" Then

                        ' estimate_chance fills the first four positions so this query keeps the
                        ' same five-column shape that the positional reads below expect.
                        sSQL = "select estimate_chance,estimate_chance as outline,estimate_chance as vguid,estimate_chance as mguid,state from proj_state where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                        sMsgUrl = "pman/estimate_detail_frame.aspx?" & utils.getLastPCdUrl() & "&pguid=" & sPGuid & "&eguid=" & sObjGuid & "&m=" & sMyAct
                    Else

                        sSQL = "select estimate_chance,estimate_chance as outline,estimate_chance as vguid,estimate_chance as mguid,state from proj_state where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                        sMsgUrl = "pman/proj_state_detail_frame.aspx?" & utils.getLastPCdUrl() & "&pguid=" & sPGuid & "&eguid=" & sObjGuid & "&m=" & sMyAct
                    End If

                ' Project comments need no record lookup. The empty SQL skips the query block, and
                ' the link carries only the project guid with a fixed m of 8.
                Case "PROJ_C"
                    sSQL = ""
                    sMsgUrl = "pman/proj_detail_frame.aspx?pguid=" & sPGuid & "&m=8"

                Case "ESTIMATE_C"
                    sSQL = "SELECT estimate_chance,estimate_chance as outline,estimate_chance as vguid,estimate_chance as mguid,state from proj_state where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pman/estimate_detail_frame.aspx?eguid=" & sObjGuid & "&pguid=" & utils.SUrlEnc(sPGuid) & "&m=2"

                Case "PROJ_STATE_C"
                    sSQL = "SELECT estimate_chance,estimate_chance as outline,estimate_chance as vguid,estimate_chance as mguid,state from proj_state where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pman/proj_state_detail_frame.aspx?eguid=" & sObjGuid & "&m=2"

                Case "REQR_C"
                    sSQL = "select reqrcd,reqroutline,vguid,mguid,state from reqr where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    ' Comment links pass the URL-encoded project guid as lastpcd and use fixed m
                    ' values instead of the computed sMyAct.
                    sMsgUrl = "pprm/reqr_detail_frame.aspx?rguid=" & sObjGuid & "&lastpcd=" & utils.SUrlEnc(sPGuid) & "&m=5"

                Case "CHKR_C"
                    sSQL = "select chkrcd,chkroutline,vguid,mguid,state from chkr where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pprm/chkr_detail_frame.aspx?cguid=" & sObjGuid & "&lastpcd=" & utils.SUrlEnc(sPGuid) & "&m=4"

                Case "BUGR_C"
                    sSQL = "select bugrcd,bugroutline,vguid,mguid,state from bugr where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sMsgUrl = "pprm/bugr_detail_frame.aspx?bguid=" & sObjGuid & "&lastpcd=" & utils.SUrlEnc(sPGuid) & "&m=5"

            End Select

            ' The query runs once, before the recipient loop, so every recipient's message uses
            ' the same record values.
            If sSQL <> "" Then

                Database.OpenDbRst("", sSQL, i_rst, False)
                ' Columns are read by position: 0 fills $CODE$, 1 becomes the description line, 2
                ' and 3 drive the version and module lookups, and 4 is the state used in resource
                ' keys. When no row matches, all five stay unset.
                If Not i_rst.Eof Then
                    sObjOutline = i_rst(0).Value.ToString() & ""
                    cvalid = i_rst(1).Value.ToString() & ""
                    sCtxOutline = i_rst(2).Value.ToString() & ""
                    sCtxMCState = i_rst(3).Value.ToString() & ""
                    sCtxYCState = i_rst(4).Value.ToString() & ""
                End If
                ' The recordset is closed immediately after the single-row read, before any
                ' per-recipient work starts.
                i_rst.close()
                i_rst = Nothing
            End If
            For Each sUserCode In arrTo
                ' Empty codes are skipped, and the sender gets a copy only when msg_notifyself is
                ' "Y". A code that appears twice in arrTo is notified twice.
                If sUserCode <> "" And ((utils.getConfigInfo("msg_notifyself") & "" = "Y") Or sUguid <> sUserCode) Then
                    sMsgCode = ""
                    ' Every resource lookup below uses this recipient's default language, so
                    ' recipients with different languages receive different texts.
                    old_lang = utils.getUserValue(sUserCode, "deflang")
                    ' Templates use $USER$ for the sender's uname, $CODE$ for column 0 and $STATE$
                    ' for the localized state. The state key is a prefix plus the raw state value,
                    ' so state "2" on a bug reads pBUGRSTATE_2.
                    Select Case UCase(sObjTable)
                        Case "CHKR"
                            sObjName = utils.getRes("infolist_res", "CHKROBJECT_CHKR", old_lang)
                            sCtxYourAttitude = utils.getRes("infolist_res", "pCHKRSTATE_" & sCtxYCState, old_lang)
                            sCtxMyState = utils.getRes("infolist_res", "CHKROBJECT_CHKR", old_lang)
                            sMsgText = Replace(Replace(Replace(utils.getRes("wksmsg_res", "CHKRACTION_" & sAction, old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                        Case "BUGR"
                            sObjName = utils.getRes("infolist_res", "BUGROBJECT_BUGR", old_lang)
                            sCtxYourAttitude = utils.getRes("infolist_res", "pBUGRSTATE_" & sCtxYCState, old_lang)
                            sCtxMyState = utils.getRes("infolist_res", "BUGROBJECT_BUGR", old_lang)
                            sMsgText = Replace(Replace(Replace(utils.getRes("wksmsg_res", "BUGRACTION_" & sAction, old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                        Case "REQR"
                            sObjName = utils.getRes("infolist_res", "REQROBJECT_REQR", old_lang)
                            sCtxYourAttitude = utils.getRes("infolist_res", "pREQRSTATE_" & sCtxYCState, old_lang)
                            sCtxMyState = utils.getRes("infolist_res", "REQROBJECT_REQR", old_lang)
                            sMsgText = Replace(Replace(Replace(utils.getRes("wksmsg_res", "REQRACTION_" & sAction, old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                        Case "PROJ_STATE"
                            ' The same E_ split as the query branch chooses between estimate
                            ' templates with PROAPPLYSTATE_ state names and project-state
                            ' templates with PROJECTSTATE_ names.
                            If Left(UCase(sAction & ""), 2) = "E_" Then
                                sCtxYourAttitude = utils.getRes("infolist_res", "PROAPPLYSTATE_" & sCtxYCState, old_lang)
                                sMsgText = Replace(Replace(Replace(utils.getRes("wksmsg_res", "ESTIMATEACTION_" & sAction, old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                            Else
                                sCtxYourAttitude = utils.getRes("infolist_res", "PROJECTSTATE_" & sCtxYCState, old_lang)
                                sMsgText = Replace(Replace(Replace(utils.getRes("wksmsg_res", "PROJSTATEACTION_" & sAction, old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                            End If


                        ' Project comments fill only $USER$, because no record was loaded for
                        ' them.
                        Case "PROJ_C"
                            sMsgText = Replace(utils.getRes("comment_res", "PROJ_C_Title", old_lang), "$USER$", utils.getUserValue(sUguid, "uname"))
                        Case "ESTIMATE_C"
                            sCtxYourAttitude = utils.getRes("infolist_res", "PROAPPLYSTATE_" & sCtxYCState, old_lang)
                            sMsgText = Replace(Replace(Replace(utils.getRes("comment_res", "ESTIMATE_C_Title", old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                        Case "PROJ_STATE_C"
                            sCtxYourAttitude = utils.getRes("infolist_res", "PROAPPLYSTATE_" & sCtxYCState, old_lang)
                            sMsgText = Replace(Replace(Replace(utils.getRes("comment_res", "PROJ_STATE_C_Title", old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude)
                        Case "REQR_C"
                            ' Requirement, check and bug comment templates get $USER$ and $CODE$
                            ' only, with no state substitution.
                            sMsgText = Replace(Replace(utils.getRes("comment_res", "REQR_C_Title", old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline)
                        Case "CHKR_C"
                            sMsgText = Replace(Replace(utils.getRes("comment_res", "CHKR_C_Title", old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline)
                        Case "BUGR_C"
                            sMsgText = Replace(Replace(utils.getRes("comment_res", "BUGR_C_Title", old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline)
                    End Select

                    ' For W_ report actions, the REPORT_ACTION_ template replaces whatever text
                    ' the Select built. That template also fills $OBJECT$ with the localized
                    ' object name, which only the CHKR, BUGR and REQR branches set.
                    If Left(UCase(sAction), 2) = "W_" Then
                        If Right(UCase(sAction), 2) <> "_P" Then
                            sMsgTitle = utils.getRes("pub_res", "gs_SREPORT", old_lang)
                        End If
                        sMsgText = Replace(Replace(Replace(Replace(utils.getRes("wksmsg_res", "REPORT_ACTION_" & sAction, old_lang), "$USER$", utils.getUserValue(sUguid, "uname")), "$CODE$", sObjOutline), "$STATE$", sCtxYourAttitude), "$OBJECT$", sCtxMyState)
                    End If

                    ' Every message text is prefixed with the project name and "==>", so project
                    ' Alpha gives "Alpha==>...". Project-state messages get no HTML detail block.
                    If UCase(sObjTable & "") = "PROJ_STATE" Then
                        sMsgText = utils.getProjValue(sPGuid, "pname") & "==>" & sMsgText
                    Else
                        ' Comment notifications show the comment title, the attachment count and
                        ' the comment body. Title and body are HTML-encoded because
                        ' caller-supplied text is placed into markup.
                        If UCase(sObjTable & "") = "PROJ_C" Or UCase(sObjTable & "") = "ESTIMATE_C" Or UCase(sObjTable & "") = "PROJ_STATE_C" Or UCase(sObjTable & "") = "REQR_C" Or UCase(sObjTable & "") = "CHKR_C" Or UCase(sObjTable & "") = "BUGR_C" Then
                            sMsgCode = sMsgCode & "<font color=""gray"">" & utils.getRes("comment_res", "ptCOMM_TITLE", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & HttpUtility.HtmlEncode(cTitle & "") & " ("
                            sMsgCode = sMsgCode & "<font color=""gray"">" & utils.getRes("pman_res", "attach_file_count", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & AttCount & ")<br>"
                            sMsgCode = sMsgCode & "<font color=""gray"">" & utils.getRes("comment_res", "ptCOMM_CONTENT", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & HttpUtility.HtmlEncode(sComment & "")
                            sMsgText = utils.getProjValue(sPGuid, "pname") & "==>" & sMsgText
                        Else

                            ' Record notifications list the project name, the version name looked
                            ' up from column 2, the module name looked up from column 3 and the
                            ' HTML-encoded column 1. Each value follows a gray label.
                            sMsgCode = sMsgCode & "<font color=""gray"">" & utils.getRes("ptest_res", "ptPROJ_NAME", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & utils.getProjValue(sPGuid, "pname") & "<br>" & _
                         "<font color=""gray"">" & utils.getRes("ptest_res", "ptVER_VALID", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & utils.getProjVerValue(sPGuid, sCtxOutline, "pvname") & "<br>" & _
                         "<font color=""gray"">" & utils.getRes("ptest_res", "ptMD_NAME", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & utils.getProjModValue(sPGuid, sCtxMCState, "pmname") & "<br>" & _
                         "<font color=""gray"">" & utils.getRes("ptest_res", "ptPPRM_DESC", old_lang) & utils.getRes("pub_res", "gsColonTip", old_lang) & "</font>" & HttpUtility.HtmlEncode(cvalid & "") & "<br>"

                            sMsgText = utils.getProjValue(sPGuid, "pname") & "==>" & sMsgText
                        End If
                    End If

                    ' This comparison is case-exact, unlike the UCase Select above. PROJ_C
                    ' notifications are typed W_ plus the action.
                    If sObjTable = "PROJ_C" Then
                        utils.TaskNotify(sPGuid, sUguid, sUserCode, "W_" & sAction, sMsgText, sMsgCode, sMsgUrl)
                    Else
                        ' Other types are the table's first letter, an underscore and the action,
                        ' all uppercased. For example, table "bugr" with action "fix_Y" gives
                        ' "B_FIX_Y".
                        utils.TaskNotify(sPGuid, sUguid, sUserCode, UCase(Left(sObjTable, 1) & "_" & sAction), sMsgText, sMsgCode, sMsgUrl)
                    End If
                End If
            Next
        End If

    End Function
End Class
