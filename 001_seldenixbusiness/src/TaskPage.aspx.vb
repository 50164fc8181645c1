Imports System.Web
Imports System.Web.UI
Imports seldenix.common.utils

Partial Public Class TaskPage
    Inherits Page

    ''' <summary>
    ''' Builds the HTML block for one kind of task (Funtp) belonging to one user in one project. The
    ''' Select Case picks the captions and URL bases, GetTaskList supplies the rows, and each row is
    ''' rendered in one of two ways: with absolute links when Showtp = 0, or with relative and
    ''' javascript links plus detail popups for any other Showtp. The return value stays Nothing
    ''' when a permission check fails or GetTaskList returns no records, so the caller gets no table
    ''' at all in those cases.
    ''' </summary>
    Function GetTaskListHtml(ByVal Pguid, ByVal Uguid, ByVal Funtp, ByVal Showtp, Optional ByVal sdeflang = "") As Object
        ' These untyped locals are Object. Any local that the matched case does not assign stays
        ' Nothing and concatenates as empty text; waction in particular is set only for the eight
        ' report-flow kinds.
        Dim Records, Opers, link, act, ns, detail, title, showdetail, bakguid, waction, showBody, itemp, titleval, titleval1, titleval2, titleval3
        Dim imgHtml, imgHtmlUrl As String
        ' gCountTR and sGuidListString live outside this function. They are reset on entry so that
        ' a count or guid list from an earlier call on the same page does not leak into this one,
        ' even when the function exits early.
        gCountTR = 0
        sGuidListString = ""
        ' A blank user guid falls back to the logged-in user, and appending "" lets a Nothing
        ' argument compare as empty. The resolved Uguid then drives the permission checks, the
        ' query, the server name and the wkuguid/cnuguid parameters of the list URLs.
        If (Uguid & "") = "" Then
            Uguid = getLoginInfo("gguid") & ""
        End If
        ' The default blue palette colours the caption band, the column caption row and every
        ' second data row.
        Dim projTitleBkcolor = "#96BAE6", fileTitleBkcolor = "#9fd1ff", showTrBkcolor = "#E3ECF8"
        ' Kinds whose name contains "CONF" switch to a yellow palette. This covers the seven names
        ' C_CONF, C_TCONF, B_CONF, B_DCONF, B_TCONF, R_CONF and R_ACONF. The test is a
        ' case-sensitive substring match, so "b_conf" would keep the blue palette.
        If InStr(1, Funtp, "CONF", vbBinaryCompare) > 0 Then
            projTitleBkcolor = "#ffd700"
            fileTitleBkcolor = "#f0e68c"
            showTrBkcolor = "#ffffe0"
        End If
        ' Each case fills the same set of variables. showBody is the band caption; titleval to
        ' titleval3, showdetail and itemp are column captions; link is the base of the name link;
        ' detail and bakguid are the base and text of the action link; title is the "more" list
        ' page. act is always "showdetail" followed by Funtp. An unmatched Funtp leaves all of
        ' them Nothing, yet the query and the table rendering still run.
        Select Case Funtp
            Case "C_NOPASS"
                '项目检验 修改未通过
                showBody = getRes("mytask_res", "ptMYTSK_C_NOPASS_Tbody", sdeflang)
                ' titleval heads the state column in every kind; titleval1 and titleval2 head the
                ' name column and the brief-text column.
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_C_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_C_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                ' The three NOPASS kinds share the BUGRACTION_B_W_N action label and act on state
                ' W, with act values C_W_N, B_W_N and R_W_N.
                bakguid = getRes("infolist_res", "BUGRACTION_B_W_N" ,sdeflang)

                ' Each URL base ends with its guid parameter name so that the record guid Opers(1)
                ' can be appended directly. For example, record "g1" yields
                ' "...&act=C_W_N&cguid=g1". Check kinds use cguid, defect kinds bguid and
                ' requirement kinds rguid.
                detail = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=W&acttype=MODIFY&act=C_W_N&cguid="
                link = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&cguid="
                act = "showdetailC_NOPASS"
                ' title is a site-relative list page. The ">>>>" link in the caption band prefixes
                ' it with scheme, server and site when Showtp = 0, or with "../" otherwise.
                title = "main2.aspx?u=pprm/chkr_list.aspx"

            Case "C_CONF"
                '项目检验 审核确认
                If getUPerm(Uguid, Pguid, "chkr_cconfirm") = False Then
                    Exit Function
                End If
                showBody = getRes("mytask_res", "ptMYTSK_C_CONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_C_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_C_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)

                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                ' showdetail heads the user column, which is filled from Opers(6), so each kind
                ' names there the person role it shows. itemp heads the time column, which is
                ' filled from Opers(5).
                showdetail = getRes("mytask_res", "ptMYTSK_ADDMAN", sdeflang)

                link = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&cguid="
                act = "showdetailC_CONF"
                title = "main2.aspx?u=pprm/chkr_list_ny.aspx"
                bakguid = getRes("infolist_res", "BUGRACTION_B_N_Y", sdeflang)
                ' C_CONF, B_CONF and R_CONF all act on state N, with act values C_N_Y, B_N_Y and
                ' R_N_Y, and each has its own _ny list page.
                detail = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=N&acttype=MODIFY&act=C_N_Y&cguid="

            Case "C_TEST"
                '项目检验 测试
                showBody = getRes("mytask_res", "ptMYTSK_C_TEST_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_C_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_C_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)

                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                ' Eight report-flow kinds carry m=1 and use wacttype/wact instead of acttype/act:
                ' C_TEST, C_TCONF, B_DEBUG, B_DCONF, B_TEST, B_TCONF, R_ANALY and R_ACONF. The
                ' same eight must also appear in the action-link Select and the waction Select
                ' further down, or their rows lose the wguid/tguid parameters.
                link = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&cguid="
                act = "showdetailC_TEST"
                ' Submitting kinds pass the user to the list page as wkuguid. Confirming kinds
                ' such as C_TCONF pass it as cnuguid instead.
                title = "main2.aspx?u=pprm/chkr_list_test_nw.aspx?wkuguid=" & Uguid
                bakguid = getRes("infolist_res", "REPORT_ACTION_W_P_N", sdeflang)
                ' Submitting kinds pair REPORT_SUBMIT/W_P_N with the REPORT_ACTION_W_P_N label.
                ' Confirming kinds pair REPORT_MODIFY/W_N_Y with BUGRACTION_B_N_Y.
                detail = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&from=title&state=P&wacttype=REPORT_SUBMIT&wact=W_P_N&cguid="

            Case "C_TCONF"
                '项目检验 测试确认
                showBody = getRes("mytask_res", "ptMYTSK_C_TCONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_C_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_C_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)

                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)
                showdetail = getRes("mytask_res", "ptMYTSK_TESTMAN", sdeflang)

                link = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&cguid="
                act = "showdetailC_TCONF"
                title = "main2.aspx?u=pprm/chkr_list_test_n.aspx?cnuguid=" & Uguid

                bakguid = getRes("infolist_res", "BUGRACTION_B_N_Y", sdeflang)
                detail = "pprm/chkr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&from=title&state=N&wacttype=REPORT_MODIFY&wact=W_N_Y&cguid="

            Case "B_NOPASS"
                '缺陷跟踪 修改未通过
                showBody = getRes("mytask_res", "ptMYTSK_B_NOPASS_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                ' Defect kinds use their own B_Title2 to B_Title4 captions.
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                ' Defect URLs point at bugr_detail_frame.aspx and end in bguid.
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&bguid="
                act = "showdetailB_NOPASS"
                title = "main2.aspx?u=pprm/bugr_list.aspx"
                bakguid = getRes("infolist_res", "BUGRACTION_B_W_N", sdeflang)
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=W&acttype=MODIFY&act=B_W_N&bguid="
                
            Case "B_CHECK"
                '缺陷跟踪 确认
                showBody = getRes("mytask_res", "ptMYTSK_B_CHECK_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)

                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&bguid="
                act = "showdetailB_CHECK"
                title = "main2.aspx?u=pprm/bugr_list_wcy.aspx"
                bakguid = getRes("infolist_res", "BUGRACTION_B_C_Y", sdeflang)

                ' B_CHECK is the only kind that acts on state C, with act B_C_Y.
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=C&acttype=MODIFY&act=B_C_Y&bguid="
                
            Case "B_CONF"
                '缺陷跟踪 审核
                If getUPerm(Uguid, Pguid, "bugr_bconfirm") = False Then
                    Exit Function
                End If

                showBody = getRes("mytask_res", "ptMYTSK_B_CONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                showdetail = getRes("mytask_res", "ptMYTSK_ADDMAN", sdeflang)
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&bguid="
                act = "showdetailB_CONF"
                title = "main2.aspx?u=pprm/bugr_list_ny.aspx"
                bakguid = getRes("infolist_res", "BUGRACTION_B_N_Y", sdeflang)
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=N&acttype=MODIFY&act=B_N_Y&bguid="
            Case "B_DEBUG"
                '缺陷跟踪 整改
                showBody = getRes("mytask_res", "ptMYTSK_B_DEBUG_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)

                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&bguid="
                act = "showdetailB_DEBUG"
                title = "main2.aspx?u=pprm/bugr_list_debug_nw.aspx?wkuguid=" & Uguid
                bakguid = getRes("infolist_res", "REPORT_ACTION_W_P_N", sdeflang)
                ' The two rectification kinds, B_DEBUG and B_DCONF, add a wType/wtype=BUGRR
                ' parameter to the action URL. The two defect test kinds add wtype=BUGRT only in
                ' their Showtp ≠ 0 action links.
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&wType=BUGRR&m=1&from=title&state=P&wacttype=REPORT_SUBMIT&wact=W_P_N&bguid="

            Case "B_DCONF"
                '缺陷跟踪 整改确认
                showBody = getRes("mytask_res", "ptMYTSK_B_DCONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)

                showdetail = getRes("mytask_res", "ptMYTSK_MODIFYMAN", sdeflang)
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&bguid="
                act = "showdetailB_DCONF"
                title = "main2.aspx?u=pprm/bugr_list_debug_n.aspx?cnuguid=" & Uguid
                bakguid = getRes("infolist_res", "BUGRACTION_B_N_Y", sdeflang)
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&wtype=BUGRR&m=1&from=title&state=N&wacttype=REPORT_MODIFY&wact=W_N_Y&bguid="

            Case "B_TEST"
                '缺陷跟踪 测试
                showBody = getRes("mytask_res", "ptMYTSK_B_TEST_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)

                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&bguid="
                act = "showdetailB_TEST"
                title = "main2.aspx?u=pprm/bugr_list_test_nw.aspx?wkuguid=" & Uguid
                bakguid = getRes("infolist_res", "REPORT_ACTION_W_P_N", sdeflang)
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&from=title&state=P&wacttype=REPORT_SUBMIT&wact=W_P_N&bguid="

            Case "B_TCONF"
                '缺陷跟踪 测试确认
                showBody = getRes("mytask_res", "ptMYTSK_B_TCONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_B_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_B_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_B_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)

                showdetail = getRes("mytask_res", "ptMYTSK_RETESTMAN", sdeflang)
                link = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&bguid="
                act = "showdetailB_TCONF"
                title = "main2.aspx?u=pprm/bugr_list_test_n.aspx?cnuguid=" & Uguid
                bakguid = getRes("infolist_res", "BUGRACTION_B_N_Y", sdeflang)
                detail = "pprm/bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&from=title&state=N&wacttype=REPORT_MODIFY&wact=W_N_Y&bguid="

            Case "R_NOPASS"
                '需求分析 修改未通过
                showBody = getRes("mytask_res", "ptMYTSK_R_NOPASS_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                ' Requirement kinds take their name and text captions from R_Title2 and R_Title3
                ' but share C_Title4 with the check kinds.
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)

                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                act = "showdetailR_NOPASS"
                title = "main2.aspx?u=pprm/reqr_list.aspx"
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                bakguid = getRes("infolist_res", "BUGRACTION_B_W_N", sdeflang)

                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=W&acttype=MODIFY&act=R_W_N&rguid="
            ' R_NEEDANALY, R_NEEDAPPROVE, R_NEEDREPLY and R_NEEDDESIGN share the
            ' reqr_list_lgfs.aspx list page. They differ only in the state and action written into
            ' their action URLs: L/R_L_G, G/R_G_F, F/R_F_S and S/R_S_Y.
            Case "R_NEEDANALY"
                '需求分析 需要分析
                showBody = getRes("mytask_res", "ptMYTSK_R_NEEDANALY_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                act = "showdetailR_NEEDANALY"
                title = "main2.aspx?u=pprm/reqr_list_lgfs.aspx"
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                bakguid = getRes("infolist_res", "REQRACTION_R_L_G", sdeflang)
                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=L&acttype=MODIFY&act=R_L_G&rguid="
            Case "R_NEEDAPPROVE"
                '需求分析 返回修改审核
                If getUPerm(Uguid, Pguid, "reqr_rapproval") = False Then
                    Exit Function
                End If
                showBody = getRes("mytask_res", "ptMYTSK_R_NEEDAPPROVE_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)

                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                act = "showdetailR_NEEDAPPROVE"
                title = "main2.aspx?u=pprm/reqr_list_lgfs.aspx"

                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                bakguid = getRes("infolist_res", "REQRACTION_R_G_F", sdeflang)
                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=G&acttype=MODIFY&act=R_G_F&rguid="
            Case "R_NEEDREPLY"
                '需求分析 返回修改
                showBody = getRes("mytask_res", "ptMYTSK_R_NEEDREPLY_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                act = "showdetailR_NEEDREPLY"
                title = "main2.aspx?u=pprm/reqr_list_lgfs.aspx"
                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)

                bakguid = getRes("infolist_res", "REQRACTION_R_F_S", sdeflang)
                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=F&acttype=MODIFY&act=R_F_S&rguid="
            Case "R_NEEDDESIGN"
                '需求分析 需要设计
                showBody = getRes("mytask_res", "ptMYTSK_R_NEEDDESIGN_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                act = "showdetailR_NEEDDESIGN"
                title = "main2.aspx?u=pprm/reqr_list_lgfs.aspx"

                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                bakguid = getRes("infolist_res", "REQRACTION_R_S_Y", sdeflang)
                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=S&acttype=MODIFY&act=R_S_Y&rguid="

            Case "R_CONF"
                '需求分析 审核确认
                If getUPerm(Uguid, Pguid, "reqr_rconfirm") = False Then
                    Exit Function
                End If
                showBody = getRes("mytask_res", "ptMYTSK_R_CONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_C_Title5", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&rguid="
                act = "showdetailR_CONF"
                title = "main2.aspx?u=pprm/reqr_list_ny.aspx"
                showdetail = getRes("mytask_res", "ptMYTSK_ADDMAN", sdeflang)
                bakguid = getRes("infolist_res", "REQRACTION_R_N_Y", sdeflang)
                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&from=title&state=N&acttype=MODIFY&act=R_N_Y&rguid="
            Case "R_ANALY"
                '需求分析 分析
                showBody = getRes("mytask_res", "ptMYTSK_R_ANALY_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)

                showdetail = getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&rguid="
                act = "showdetailR_ANALY"
                title = "main2.aspx?u=pprm/reqr_list_analy_ny.aspx?wkuguid=" & Uguid

                bakguid = getRes("infolist_res", "REPORT_ACTION_W_P_N", sdeflang)
                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&from=title&wstate=P&wacttype=REPORT_SUBMIT&wact=W_P_N&rguid="

            Case "R_ACONF"
                '需求分析 分析确认
                showBody = getRes("mytask_res", "ptMYTSK_R_ACONF_Tbody", sdeflang)
                titleval = getRes("mytask_res", "ptMYTSK_STATE", sdeflang)
                titleval1 = getRes("mytask_res", "ptMYTSK_R_Title2", sdeflang)
                titleval2 = getRes("mytask_res", "ptMYTSK_R_Title3", sdeflang)
                titleval3 = getRes("mytask_res", "ptMYTSK_C_Title4", sdeflang)
                itemp = getRes("mytask_res", "ptMYTSK_PREDATE", sdeflang)

                showdetail = getRes("mytask_res", "ptMYTSK_ANALYSEMAN", sdeflang)
                link = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&rguid="
                act = "showdetailR_ACONF"
                title = "main2.aspx?u=pprm/reqr_list_anyly_n.aspx?cnuguid=" & Uguid
                bakguid = getRes("infolist_res", "BUGRACTION_B_N_Y", sdeflang)

                detail = "pprm/reqr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&from=title&state=N&wacttype=REPORT_MODIFY&wact=W_N_Y&rguid="


        End Select

        ' GetTaskList returns an array of records for this project, user and kind. An empty array
        ' has UBound -1 and skips all rendering, leaving the result Nothing.
        Records = GetTaskList(Pguid, Uguid, Funtp)
        If UBound(Records) >= 0 Then
            ' gCountTR and the red badge count every record, not just the rows rendered under the
            ' cap below. For example, 30 records show "(30)" in the caption even though only 12
            ' rows render when PageRecCount() is 20.
            gCountTR = UBound(Records) + 1
            ' The outer table has seven columns. Its first row spans all seven and holds a nested
            ' two-cell table containing the caption band and the "more" link.
            GetTaskListHtml = GetTaskListHtml & "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""Navy""  cellPadding=""0"" cellSpacing=""0""  width='80%' align=center style='FONT-SIZE:9pt'>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<tr ><td colspan=7>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<table border=0 cellSpacing=""0""  cellPadding=""0"" width='100%' align=center style='FONT-SIZE:9pt'>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<tr height=20 bgcolor=" & projTitleBkcolor & ">" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td class=tdcap>" & getRes("pub_res", "gsWSpace", sdeflang) & showBody & "<font color=red>(" & UBound(Records) + 1 & ")</font></td>"
            If Showtp = 0 Then
                ' Absolute links reuse the scheme of the current request. The HTTPS server
                ' variable equal to "on", in any letter case, picks https; any other value,
                ' including a missing variable, picks http. The server part comes from
                ' GetServerNm(Uguid) and the site part from getSiteNm().
                If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
                    GetTaskListHtml = GetTaskListHtml & "<td  class=tdcap align=right><a href='https://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/" & title & "' target=_top title='" & getRes("mytask_res", "ptMoreDetailMsg", sdeflang) & ">'>>>></a>&nbsp;&nbsp;" & vbCrLf
                Else
                    GetTaskListHtml = GetTaskListHtml & "<td  class=tdcap align=right><a href='http://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/" & title & "' target=_top title='" & getRes("mytask_res", "ptMoreDetailMsg", sdeflang) & ">'>>>></a>&nbsp;&nbsp;" & vbCrLf

                End If
            Else
                ' When Showtp is not 0, the link is relative to the parent folder, and target=_top
                ' replaces the whole window rather than the current frame.
                GetTaskListHtml = GetTaskListHtml & "<td  class=tdcap align=right><a href=../" & title & " target=_top title='" & getRes("mytask_res", "ptMoreDetailMsg", sdeflang) & ">'>>>></a>&nbsp;&nbsp;" & vbCrLf
            End If
            GetTaskListHtml = GetTaskListHtml & "</td></tr>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "</table>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "</td></tr>" & vbCrLf
            ' The caption row must follow the same order as the data cells: state, name, brief
            ' text, user (showdetail), version (titleval3), time (itemp), operation.
            GetTaskListHtml = GetTaskListHtml & "<tr height=18 bgcolor=" & fileTitleBkcolor & ">" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td width='5%' align=center class=tdcap>" & titleval & "</td>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td width='15%' align=center class=tdcap>" & titleval1 & "</td>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td width='40%' align=center class=tdcap>" & titleval2 & "</td>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td width='10%' align=center class=tdcap>" & showdetail & "</td>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td width='10%' align=center class=tdcap>" & titleval3 & "</td>" & vbCrLf

            GetTaskListHtml = GetTaskListHtml & "<td width='10%' align=center class=tdcap>" & itemp & "</td>" & vbCrLf
            GetTaskListHtml = GetTaskListHtml & "<td width='10%' align=center class=tdcap>" & getRes("pdaily_res", "msOPERATE", sdeflang) & "</td>" & vbCrLf

            GetTaskListHtml = GetTaskListHtml & "</tr>" & vbCrLf
            ' ns counts rendered rows starting from 1. It numbers the javascript calls, picks the
            ' row shading and enforces the row cap.
            ns = 0
            For Each Opers In Records
                ' An Opers(9) value above zero adds a clip image after the name. The relative form
                ' serves Showtp ≠ 0 rows and the absolute form serves Showtp = 0 rows.
                If CInt(Opers(9)) > 0 Then
                    imgHtml = "<img src=../images/clip.gif>"
                    imgHtmlUrl = "<img src=http://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/images/clip.gif>"
                Else
                    imgHtml = ""
                    imgHtmlUrl = ""
                End If

                ' The cap is checked before ns is incremented, so rows render until ns reaches
                ' CInt(PageRecCount()/2)+2. With PageRecCount() = 20 the limit is 11: rows 1 to 12
                ' render and the 13th iteration exits. CInt rounds halves to even, so a value of 5
                ' gives 2.5 → 2, a limit of 3, and four rows.
                If ns > CInt(PageRecCount() / 2) + 1 Then
                    Exit For
                End If
                ns = ns + 1
                ' Even-numbered rows (2, 4, 6 and so on) get the shaded background; odd-numbered
                ' rows keep the default.
                If ns Mod 2 = 0 Then
                    GetTaskListHtml = GetTaskListHtml & "<tr bgcolor=" & showTrBkcolor & ">" & vbCrLf
                Else
                    GetTaskListHtml = GetTaskListHtml & "<tr>" & vbCrLf
                End If

                If Showtp = 0 Then
                    ' Showtp = 0 rows show the state through OutputWorkSate in the requested
                    ' language, and link the name with an absolute URL.
                    GetTaskListHtml = GetTaskListHtml & "<td align=middle nowrap>" & OutputWorkSate(Opers(0), sdeflang) & "</td>" & vbCrLf


                    If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
                        ' The link target is link followed by the record guid Opers(1). The
                        ' visible text is Opers(2), HTML-encoded.
                        GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href='https://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/" & link & Opers(1) & "' alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & ">" & HtmlEncode(Opers(2)) & "</a>" & imgHtmlUrl & "</td>" & vbCrLf
                    Else
                        GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href='http://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/" & link & Opers(1) & "' alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & ">" & HtmlEncode(Opers(2)) & "</a>" & imgHtmlUrl & "</td>" & vbCrLf

                    End If
                Else
                    ' The first letter of Funtp picks the state code table: PCHKRSTATE, PBUGRSTATE
                    ' or PREQRSTATE. Only C, B and R prefixes write a state cell.
                    If Left(Funtp, 1) = "C" Then
                        GetTaskListHtml = GetTaskListHtml & "<td align=middle nowrap>" & ViewWorkState("PCHKRSTATE", Opers(0), "") & "</td>" & vbCrLf
                    ElseIf Left(Funtp, 1) = "B" Then
                        GetTaskListHtml = GetTaskListHtml & "<td align=middle nowrap>" & ViewWorkState("PBUGRSTATE", Opers(0), "") & "</td>" & vbCrLf

                    ElseIf Left(Funtp, 1) = "R" Then
                        GetTaskListHtml = GetTaskListHtml & "<td align=middle nowrap>" & ViewWorkState("PREQRSTATE", Opers(0), "") & "</td>" & vbCrLf

                    End If
                    ' The name link calls the javascript function named by act with the 1-based
                    ' row number and the record guid, for example showdetailB_CHECK(3, 'g3').
                    GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""javascript:" & act & "(" & ns & ", '" & Opers(1) & "');"" alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & ">" & HtmlEncode(Opers(2)) & "</a>" & imgHtml & "</td>" & vbCrLf
                End If
                
                ' The full Opers(3) text goes HTML-encoded into the tooltip, while the cell shows
                ' only GetBrief(Opers(3), 30).
                GetTaskListHtml = GetTaskListHtml & "	<td  align=left title='" & HtmlEncode(Opers(3)) & "'>" & GetBrief(Opers(3), 30) & "</td>" & vbCrLf
                ' An empty user guid still writes a cell containing &nbsp;, so the row keeps its
                ' seven columns.
                If (Opers(6) & "") = "" Then
                    GetTaskListHtml = GetTaskListHtml & "	<td  align=middle> &nbsp;</td>" & vbCrLf
                Else
                    ' The user guid in Opers(6) is resolved to its uname for display.
                    GetTaskListHtml = GetTaskListHtml & "	<td  align=middle>" & getUserValue(Opers(6) & "", "uname") & "</td>" & vbCrLf
                End If
                ' The version name is looked up from Opers(4) within the project. The trailing
                ' &nbsp; keeps the cell visible when no name comes back.
                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle>" & getProjVerValue(Pguid, Opers(4), "pvname") & " &nbsp;</td>" & vbCrLf
                ' The time in Opers(5) is shown through FmtTime2.
                GetTaskListHtml = GetTaskListHtml & "	<td align=middle>" & FmtTime2(Opers(5)) & "</td>" & vbCrLf

                If Showtp = 0 Then

                    If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
                        ' The action link is built from server, site, detail and the record guid,
                        ' and labelled with bakguid.
                        GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href='https://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/" & detail & Opers(1) & "'>" & bakguid & "</a></td>" & vbCrLf
                    Else
                        GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href='http://" & GetServerNm(Uguid) & "/" & getSiteNm() & "/" & detail & Opers(1) & "' >" & bakguid & "</a></td>" & vbCrLf
                    End If

                Else
                    ' When the list belongs to a user other than the one logged in, the action
                    ' column shows "-" instead of a link.
                    If Uguid & "" <> getLoginInfo("gguid") & "" Then
                        GetTaskListHtml = GetTaskListHtml & "	<td  align=middle>-</td>" & vbCrLf
                    Else
                        ' Report-flow kinds get a direct link that opens in a new window and also
                        ' carries Opers(7) as wguid and Opers(8) as tguid. All other kinds fall
                        ' through to Case Else.
                        Select Case Funtp
                            Case "R_ANALY"
                                '需求分析 分析
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""reqr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&rguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_SUBMIT&wact=W_P_N"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case "R_ACONF"
                                '需求分析 分析确认
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""reqr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&rguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_MODIFY&wact=W_N_Y"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case "B_DEBUG"
                                '缺陷跟踪 整改
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&bguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_SUBMIT&wact=W_P_N&wtype=BUGRR"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case "B_DCONF"
                                '缺陷跟踪 整改确认
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&bguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_MODIFY&wact=W_N_Y&wtype=BUGRR"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case "B_TEST"
                                '缺陷跟踪 测试
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&bguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_SUBMIT&wact=W_P_N&wtype=BUGRT"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case "B_TCONF"
                                '缺陷跟踪 测试确认
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""bugr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&bguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_MODIFY&wact=W_N_Y&wtype=BUGRT"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                                '=========项目检验=================
                            Case "C_TEST"
                                '项目检验 测试
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""chkr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&cguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_SUBMIT&wact=W_P_N"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case "C_TCONF"
                                '项目检验 测试确认
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""chkr_detail_frame.aspx?" & getLastPCdUrl() & "&m=1&wguid=" & Opers(7) & "&cguid=" & Opers(1) & "&tguid=" & Opers(8) & "&wacttype=REPORT_MODIFY&wact=W_N_Y"" target=""_blank"">" & bakguid & "</a></td>" & vbCrLf

                            Case Else
                                ' Every other kind calls act & "Quick" with the same row number
                                ' and guid as the name link, for example showdetailR_CONFQuick(2,
                                ' 'g2').
                                GetTaskListHtml = GetTaskListHtml & "	<td  align=middle><a href=""javascript:" & act & "Quick(" & ns & ", '" & Opers(1) & "');"" alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & ">" & bakguid & "</a></td>" & vbCrLf
                        End Select
                    End If
                End If

                GetTaskListHtml = GetTaskListHtml & "</tr>" & vbCrLf

                Select Case Funtp
                    ' These are the same eight report-flow kinds as above. waction is overwritten
                    ' on each row, so after the loop it holds the wguid and tguid of the last
                    ' rendered row.
                    Case "R_ANALY", "R_ACONF", "B_TCONF", "B_TEST", "B_DCONF", "B_DEBUG", "C_TCONF", "C_TEST"

                        waction = "&wguid=" & Opers(7) & "&tguid=" & Opers(8)
                End Select

                ' sGuidListString collects the guid of each rendered row, separated by commas with
                ' no trailing comma, for example "g1,g2,g3". Rows past the cap are never added.
                If sGuidListString <> "" Then
                    sGuidListString = sGuidListString & ","
                End If
                sGuidListString = sGuidListString & Opers(1)

            Next

            ' waction is appended only after all row links are written, so it affects just the
            ' Quick popup base below. For non-report kinds it is Nothing and adds nothing.
            detail = detail & waction
            GetTaskListHtml = GetTaskListHtml & "</table><br><br>" & vbCrLf
            ' Popups are written only when Showtp ≠ 0, the mode whose row links call javascript.
            If Not (Showtp = 0) Then
                ' The popup writer receives Funtp, the guid list and the site-rooted name-link
                ' base. The second call uses Funtp & "Quick" with the action base, pairing with
                ' the name link and the Quick action link written in the rows.
                GetTaskListHtml = GetTaskListHtml & objList.WGWriteShowDetailPopup(Funtp, sGuidListString, "/" & getSiteNm() & "/" & link) & vbCrLf
                GetTaskListHtml = GetTaskListHtml & objList.WGWriteShowDetailPopup(Funtp & "Quick", sGuidListString, "/" & getSiteNm() & "/" & detail) & vbCrLf
            End If
        End If
    End Function
End Class
