Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports seldenix.common
Partial Public Class bugr
    Inherits ProjectParamsPage
    ''' <summary>
    ''' All four init methods reset and refill these same two instances.
    ''' </summary>
    Public editlib As New common.EditPage
    ''' <summary>
    ''' Every init method calls WKSInit on this instance and then adds its WKSAddAction rows. A
    ''' row's third argument is a code string such as W_P_N or B_N_Y. Where the same form also
    ''' registers that code with editlib.WEAddAction, the two tables meet only through that exact
    ''' string, so renaming a code means changing both calls.
    ''' </summary>
    Public wkslib As New common.WorkflowPage
    ''' <summary>
    ''' Sets up the debug form. First its REPORT_ edit actions and controls, then the REPORT_
    ''' workflow rows and the shared B_ rows. WEInit is called here without a host object, unlike
    ''' bugr_edit_init.
    ''' </summary>
    Public Function bugr_debug_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot)
        '=== EDIT.INIT ===
        editlib.WEInit(sPguid, sForm, sPathRoot)
        '==================
        '=== 初始化ACTIONS ===
        editlib.WEResetActionsArray(12)
        ' The 12 passed to WEResetActionsArray counts this blank row plus the eleven rows below.
        ' Adding or removing a row means changing that number.
        editlib.WEAddAction("", "", "")
        ' Every field list that names fields begins with fileguid and includes <mtime>. Keep the
        ' same angle and square bracket marking when copying a field from one list to another.
        editlib.WEAddAction("REPORT_SUBMIT", "W_P_N", "fileguid,<mtime>,[changetoversion],bugrcausestyle,<uguid>,<btime>,[changeoutline],changesource,changedoc,changedb,changememo,[worktime]")
        ' This list is the W_P_N list plus <checkuguid>, [checkresult] and <checktime>, so going
        ' straight to Y also records the check fields.
        editlib.WEAddAction("REPORT_SUBMIT", "W_P_Y", "fileguid,<mtime>,[changetoversion],bugrcausestyle,<uguid>,<btime>,<checkuguid>,[checkresult],<checktime>,[changeoutline],changesource,changedoc,changedb,changememo,[worktime]")
        ' W_N_Z and the W_Z_N row below take the same five fields: the file, mtime and the three
        ' check fields. The move into Z and the move back out of it therefore record the same
        ' columns.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_Z", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>")
        editlib.WEAddAction("REPORT_MODIFY", "W_Z_N", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>")
        ' Neither W_N_N nor W_W_N names uguid, btime or any check field. This list is the W_P_N
        ' list with <uguid> and <btime> taken out, leaving the change fields, bugrcausestyle and
        ' worktime.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_N", "fileguid,<mtime>,[changetoversion],bugrcausestyle,[changeoutline],changesource,changedoc,changedb,changememo,[worktime]")
        ' W_N_W repeats the W_N_Z list word for word.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_W", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>")
        ' W_N_Y is the W_N_W check list with [changetoversion] placed between [checkresult] and
        ' <checktime>.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_Y", "fileguid,<mtime>,<checkuguid>,[checkresult],[changetoversion],<checktime>")
        ' W_W_N matches W_N_N exactly, so the change fields are named again on the way from W back
        ' to N.
        editlib.WEAddAction("REPORT_MODIFY", "W_W_N", "fileguid,<mtime>,[changetoversion],bugrcausestyle,[changeoutline],changesource,changedoc,changedb,changememo,[worktime]")
        ' This code matches the REPORT_DELETE row of the workflow table below, and its list names
        ' no field.
        editlib.WEAddAction("REPORT_DELETE", "W_DELETE_D", "")
        ' W_EDITP names state, uguid, btime, checkuguid and checkresult without brackets, where
        ' the other rows mark them.
        editlib.WEAddAction("REPORT_EDITP", "W_EDITP", "fileguid,<mtime>,changeoutline,changetoversion,changesource,changedoc,changedb,changememo,<checktime>,checkuguid,checkresult,state,uguid,btime,bugrcausestyle,worktime")
        ' This is the twelfth entry of the action table. Apart from the blank first row, W_UNLOCK
        ' and W_DELETE_D are the only codes here whose lists are empty.
        editlib.WEAddAction("REPORT_UNLOCK", "W_UNLOCK", "")
        '==================
        '=== 初始化CONTROLS ===
        editlib.WEResetControlsArray(22)
        ' The 22 reserved above equals the controls added from here down to worktime.
        editlib.WEAddControl("bugrcd", "bugrcd", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res", "ptALL_CD"), "50", False, "width:120px", "")
        ' None of this form's field lists names bugrcd, mguid, vguid, bugradduguid, bugraddtime or
        ' bugroutline. mguid and vguid pass False as the eighth argument here. bugr_edit_init
        ' passes True for both, and bugr_test_init passes True for vguid.
        editlib.WEAddControl("mguid", "mguid", "SELECT", "PMOD", "VARCHAR", getRes("ptest_res", "ptMD_NAME"), "", False, "width:120px", "")
        editlib.WEAddControl("vguid", "vguid", "SELECT", "PVER", "VARCHAR", getRes("ptest_res", "ptVER_VALID"), "", False, "width:120px", "")
        ' WEAddControlExt takes the ten arguments of WEAddControl in the same order, plus seven
        ' more. Across this file the sixteenth carries defaults such as sUguid, Now, "#time#",
        ' "0", "NORMAL" or "Y". The fourteenth carries a per-kind value such as pBUGSTYLE,
        ' PROJPHASE, an object type or a width style. Here both are empty.
        editlib.WEAddControlExt("bugradduguid", "bugradduguid", "SELECT", "PMEM", "VARCHAR", getRes("bugr_res", "ptREPORT_MAN"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        ' Unlike btime, which gets Now, bugraddtime passes an empty sixteenth argument.
        editlib.WEAddControlExt("bugraddtime", "bugraddtime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        ' bugroutline passes an empty length here, while bugr_edit_init and bugr_workflow_init
        ' pass "200" for the same field.
        editlib.WEAddControl("bugroutline", "bugroutline", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptOutline"), "", False, "width:730px", "colspan=7")
        ' changetoversion is the only control in this form with True as its eighth argument. It is
        ' bracketed in every list that names it except W_EDITP.
        editlib.WEAddControl("changetoversion", "changetoversion", "SELECT", "PVER", "VARCHAR", getRes("bugr_res", "ptBg_Chtover"), "", True, "width:120px", "")
        ' uguid and checkuguid default to the sUguid passed in.
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "PMEM", "VARCHAR", getRes("bugr_res", "ptBUGR_TEST_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' Now is evaluated when this init runs, so btime defaults to the time the form was set up.
        ' mtime just below gets the literal "#time#" token instead.
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptMODIFY_TIME"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        ' mtime shares its label key, ptBUGR_ADDDATE, with bugraddtime, so both get the label text
        ' of that one key.
        editlib.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        ' pBUGSTYLE is passed for bugrcausestyle in the debug, edit and retest forms alike. In
        ' this form the field sits unbracketed in the W_P_N, W_P_Y, W_N_N, W_W_N and W_EDITP
        ' lists.
        editlib.WEAddControlExt("bugrcausestyle", "bugrcausestyle", "SELECT", "INFO", "NVARCHAR", getRes("bugr_res", "ptBUGR_STYLE"), "", False, "width:120px", "", False, True, "", "pBUGSTYLE", "", "", "")
        ' The five MEDIT controls from here to changememo share the 65535 length, the 730 by 40
        ' pixel style and colspan=7. Of them, only changeoutline is ever bracketed in a field
        ' list. W_EDITP names all five without brackets.
        editlib.WEAddControl("changeoutline", "changeoutline", "UCONTROL", "MEDIT", "NVARCHAR", getRes("bugr_res", "ptBg_Choutline"), "65535", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControl("changesource", "changesource", "UCONTROL", "MEDIT", "NVARCHAR", getRes("bugr_res", "ptBg_Chsource"), "65535", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControl("changedoc", "changedoc", "UCONTROL", "MEDIT", "NVARCHAR", getRes("bugr_res", "ptBg_Chdoc"), "65535", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControl("changedb", "changedb", "UCONTROL", "MEDIT", "NVARCHAR", getRes("bugr_res", "ptBg_Chdb"), "65535", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControl("changememo", "changememo", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "ptMEMO"), "65535", False, "width:730px;height:40px", "colspan=7")
        ' Field lists refer to this control by its first argument, fileguid, not by attachfiles0.
        ' The fourteenth argument differs per form: ptObjBgRepTp here, ptObjBgTp in bugr_edit_init
        ' and ptObjBgTstTp in bugr_test_init.
        editlib.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", ptObjBgRepTp, "", "", "")
        ' checkuguid, checkresult and checktime appear together, in the same angle and square
        ' bracket pattern, in W_P_Y, W_N_Z, W_Z_N, W_N_W and W_N_Y.
        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptQUE_TIME"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "PMEM", "VARCHAR", getRes("bugr_res", "ptBUGR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' checkresult is labelled with pt_MEMO_VALIDATION here and in the retest form, while the
        ' edit and workflow forms use pt_MEMO_CONF.
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_VALIDATION"), "65535", False, "width:730px;height:40px", "colspan=7")
        ' In this form only W_EDITP names state. In bugr_test_init, every non-empty list does.
        editlib.WEAddControl("state", "state", "STATE", "WORK", "VARCHAR", getRes("bugr_res", "ptBUGR_CURSTATE"), "", False, "width:80px", "")
        ' In this form, worktime is an hours figure: a DOUBLE input stored as INT, defaulting to
        ' "0". In bugr_edit_init, the same name is a date control filled with "#time#", so the two
        ' forms do not share its meaning. The label is the time-used text followed by the hour
        ' text in parentheses.
        editlib.WEAddControlExt("worktime", "worktime", "INPUT", "DOUBLE", "INT", getRes("selfcheck_res", "scTIME_USED") & "(" & getRes("plan_res", "ptHOUR") & ")", "", False, "width:120px", "", False, True, "", "Y", "0", "0", "")
        '==================
        wkslib.WKSInit(sPguid, sForm, sPathRoot)
        ' 27 = this blank row + 14 REPORT_ rows + 12 B_ MODIFY rows. Update the count when the
        ' rows below change.
        wkslib.WKSResetActionsArray(27)
        ' The blank first row has no action, states, code or label, and fills only the first pair,
        ' [project]/bugr_bbrow. The debug, retest and edit forms begin with this same row;
        ' bugr_workflow_init has none.
        wkslib.WKSAddAction("", "", "", "", "", "[project]", "bugr_bbrow", "", "", "")
        '添加报错
        wkslib.WKSAddAction("REPORT_SUBMIT", "P", "W_P_N", "N", getRes("infolist_res", "REPORT_ACTION_W_P_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        ' W_P_Y leaves its second pair empty, whereas W_P_N names prm_task/checkuguid there. Both
        ' rows start from P, and W__P further down is the only row whose target is P.
        wkslib.WKSAddAction("REPORT_SUBMIT", "P", "W_P_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_P_Y"), "prm_task", "checkuguid", "", "", "")
        '修改报错?
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_N", "N", getRes("infolist_res", "REPORT_ACTION_W_N_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        ' From N, W_N_Y names a single pair, prm_task/checkuguid, and no second pair.
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_N_Y"), "prm_task", "checkuguid", "", "", "")
        ' Starting from W, this row reuses the W_N_Y code instead of a code of its own. The W_N_Y
        ' field list registered above is keyed by that code alone, so editing that list changes
        ' what both the N and the W starting states record.
        wkslib.WKSAddAction("REPORT_MODIFY", "W", "W_N_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_N_Y"), "prm_task", "checkuguid", "", "", "")
        ' W_N_W puts checkuguid in the first pair and testuguid in the second. That is the reverse
        ' of the W_N_N row, whose first pair is testuguid.
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_W", "W", getRes("infolist_res", "REPORT_ACTION_W_N_W"), "prm_task", "checkuguid", "prm_task", "testuguid", "")
        ' Starting from Y, this row reuses the W_N_W code. The one W_N_W field list serves both
        ' starting states.
        wkslib.WKSAddAction("REPORT_MODIFY", "Y", "W_N_W", "W", getRes("infolist_res", "REPORT_ACTION_W_N_W"), "prm_task", "checkuguid", "prm_task", "testuguid", "")
        ' W_W_N goes back from W to N under a code of its own. Its pairs are ordered like those of
        ' W_N_N: testuguid first, then checkuguid.
        wkslib.WKSAddAction("REPORT_MODIFY", "W", "W_W_N", "N", getRes("infolist_res", "REPORT_ACTION_W_W_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        ' In this table Z is entered only from N, through W_N_Z, and left only for N, through
        ' W_Z_N. Each of these rows names checkuguid alone.
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_Z", "Z", getRes("infolist_res", "REPORT_ACTION_W_N_Z"), "prm_task", "checkuguid", "", "", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "Z", "W_Z_N", "N", getRes("infolist_res", "REPORT_ACTION_W_Z_N"), "prm_task", "checkuguid", "", "", "")
        ' W_EDITP, W_UNLOCK, W_DELETE_D and W__P leave both state arguments empty, unlike the
        ' state-to-state rows above.
        wkslib.WKSAddAction("REPORT_EDITP", "", "W_EDITP", "", getRes("infolist_res", "REPORT_ACTION_W_EDITP"), "[project]", "padmin", "", "", "")
        ' The unlock row here names bugr_resulta in its third list. bugr_test_init names
        ' bugr_resultb in the same place, and bugr_edit_init names bugr, so the forms do not share
        ' one lock source.
        wkslib.WKSAddAction("REPORT_UNLOCK", "", "W_UNLOCK", "", getRes("infolist_res", "REPORT_ACTION_W_UNLOCK"), "[project],[project]", "padmin,tadmin", "bugr_resulta,bugr_resulta", "lockuguid,pauseuguid", "")
        ' Delete is checked against padmin alone, while the unlock row above also lists tadmin.
        ' The W__P row that follows is the only REPORT_ code in this table with no WEAddAction row
        ' in this form's action list.
        wkslib.WKSAddAction("REPORT_DELETE", "", "W_DELETE_D", "", getRes("infolist_res", "REPORT_ACTION_W_DELETE_D"), "[project]", "padmin", "", "", "")
        ' The same W__P row appears in bugr_edit_init with a label and an empty first pair. Here
        ' it has no label, and its first pair is [project]/bugr_bconfirm.
        wkslib.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", "", "[project]", "bugr_bconfirm", "prm_task", "testuguid", "")
        '确认并返修
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_M", "M", "", "", "", "", "", "")
        ' Counting the B_ rows: Y, M and R each move to the other two of those states and to V,
        ' giving 3 × 3 = 9. V then moves to Y, M and R, adding 3, for 12 in all. None of these B_
        ' codes has a WEAddAction row in this form, and every one leaves its label and first pair
        ' empty.
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_R", "R", "", "", "", "", "", "")
        ' The three rows into V, from Y, M and R, are the only B_ rows here with a second pair:
        ' bugr,bugr matched with uguid,checkuguid.
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        ' M reaches Y through its own B_M_Y code, just as V reaches Y through B_V_Y.
        wkslib.WKSAddAction("MODIFY", "M", "B_M_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_R", "R", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        ' The R rows mirror the M rows: R to M, R to Y and R to V, each under an R-prefixed code.
        wkslib.WKSAddAction("MODIFY", "R", "B_R_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        ' B_V_Y is the only code in this group that starts with the V prefix.
        wkslib.WKSAddAction("MODIFY", "V", "B_V_Y", "Y", "", "", "", "", "", "")
        ' Starting from V, these two rows reuse the B_Y_M and B_Y_R codes instead of V-prefixed
        ' ones. bugr_edit_init does the same for V, so keep the codes identical in all four init
        ' methods.
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_R", "R", "", "", "", "", "", "")
        '=============================
    End Function
    ''' <summary>
    ''' Sets up the main report edit form: SUBMIT, MODIFY, CONVERT and admin actions, the named
    ''' controls, the udf controls, and the full B_ state table with labels and permissions. oHost
    ''' is passed ByRef to WEInit.
    ''' </summary>
    Public Function bugr_edit_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot, ByRef oHost)
        '=== EDIT.INIT ===
        editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
        '==================
        '=== 初始化ACTIONS ===
        editlib.WEResetActionsArray(20)
        ' The 20 reserved above counts this blank row, the 14 SUBMIT and MODIFY rows, and the five
        ' CONVERT, EDITP, CHANGESTATE, DELETE and UNLOCK rows.
        editlib.WEAddAction("", "", "")
        ' The SUBMIT codes leave the from-state slot empty, as in B__N and B__Y, and their
        ' workflow rows below likewise leave the starting state empty. Field lists name txt_chid
        ' and txt_custid, which are the first arguments of the chkrguid and custguid controls.
        editlib.WEAddAction("SUBMIT", "B__N", "fileguid,<mtime>,bugrcd,pguid,txt_chid,txt_custid,<uguid>,<btime>,[bugrdesc],bugrtp,resolvetype,resolvedesc,[bugroutline],[vguid],[mguid],[priority],[severity],projphase,[testlanguage],[reshow],hardenv,softenv,bugrcauseuser,finduser,finddate,[weight],willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' This list is the B__N list with [bugroccurphase] added at the end.
        editlib.WEAddAction("SUBMIT", "B__Y", "fileguid,<mtime>,bugrcd,pguid,txt_chid,txt_custid,<uguid>,<btime>,[bugrdesc],bugrtp,resolvetype,resolvedesc,[bugroutline],[vguid],[mguid],[priority],[severity],projphase,[testlanguage],[reshow],hardenv,softenv,bugrcauseuser,finduser,finddate,[weight],willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,[bugroccurphase]")
        ' B_N_N is the B__N list without <uguid> and <btime>. Every other field, udf1 to udf8
        ' included, is the same and in the same order.
        editlib.WEAddAction("MODIFY", "B_N_N", "fileguid,<mtime>,bugrcd,pguid,txt_chid,txt_custid,[bugrdesc],bugrtp,resolvetype,resolvedesc,[bugroutline],[vguid],[mguid],[priority],[severity],projphase,[testlanguage],[reshow],hardenv,softenv,bugrcauseuser,finduser,finddate,[weight],willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' B_N_W names the three check fields plus bugrtp and the udf fields, and none of the
        ' report description fields.
        editlib.WEAddAction("MODIFY", "B_N_W", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,bugrtp,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Apart from B_EDITP, B_N_C is the only list that names workuguid, and it brackets it. The
        ' workuguid control passes an empty default.
        editlib.WEAddAction("MODIFY", "B_N_C", "fileguid,<mtime>,[workuguid],<checkuguid>,[checkresult],resolvetype,resolvedesc,<checktime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' vguidchange is written only by this list and by B_EDITP.
        editlib.WEAddAction("MODIFY", "B_N_Y", "fileguid,<mtime>,[priority],[severity],[weight],projphase,bugrtp,vguidchange,bugrcauseuser,bugrcausestyle,<checkuguid>,[checkresult],<checktime>,resolvetype,resolvedesc,willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,[bugroccurphase]")
        ' B_Y_O and B_EDITP are the only lists that name closeuguid and closetime. Here both take
        ' angle brackets, and the closeuguid control defaults to sUguid.
        editlib.WEAddAction("MODIFY", "B_Y_O", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,<closeuguid>,<closetime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,[bugroccurphase]")
        ' B_W_N differs from B_N_N in three ways. It has no pguid, it has no resolvetype or
        ' resolvedesc, and it adds bugroccurphase at the end without the brackets that B__Y, B_N_Y
        ' and B_Y_O put around it.
        editlib.WEAddAction("MODIFY", "B_W_N", "fileguid,<mtime>,bugrcd,txt_chid,txt_custid,[bugrdesc],bugrtp,[bugroutline],[vguid],[mguid],[priority],[severity],projphase,[testlanguage],[reshow],hardenv,softenv,bugrcauseuser,finduser,finddate,[weight],willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,bugroccurphase")
        ' B_C_W and B_C_Y carry identical lists, so leaving C for W or for Y names the same
        ' fields.
        editlib.WEAddAction("MODIFY", "B_C_W", "fileguid,<mtime>,[checkresult],<worktime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        editlib.WEAddAction("MODIFY", "B_C_Y", "fileguid,<mtime>,[checkresult],<worktime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' B_Y_V names no check field. Besides the file and mtime, it takes only the two resolve
        ' fields and the udf fields.
        editlib.WEAddAction("MODIFY", "B_Y_V", "fileguid,<mtime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' B_V_Y is the one list that pairs the check fields with willdate but names neither
        ' resolvetype nor resolvedesc.
        editlib.WEAddAction("MODIFY", "B_V_Y", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' B_N_Z puts [checkresult] before <checkuguid>, an order different from the other check
        ' lists. The CONVERT list, which also leads to Z, instead names the full set of report
        ' fields.
        editlib.WEAddAction("MODIFY", "B_N_Z", "fileguid,<mtime>,bugrtp,[checkresult],<checkuguid>,<checktime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' B_Z_N repeats the B__N list exactly, <uguid> and <btime> included, so a report brought
        ' back from Z to N names the same fields as a new submit.
        editlib.WEAddAction("MODIFY", "B_Z_N", "fileguid,<mtime>,bugrcd,pguid,txt_chid,txt_custid,<uguid>,<btime>,[bugrdesc],bugrtp,resolvetype,resolvedesc,[bugroutline],[vguid],[mguid],[priority],[severity],projphase,[testlanguage],[reshow],hardenv,softenv,bugrcauseuser,finduser,finddate,[weight],willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        '=== 转化成需求 ===
        editlib.WEAddAction("CONVERT", "B_CONVERT_Z", "fileguid,<uguid>,checkresult,<mtime>,bugrtp,bugrcd,txt_chid,txt_custid,[bugrdesc],[bugroutline],[vguid],[mguid],[priority],[severity],projphase,[testlanguage],[reshow],hardenv,softenv,bugrcauseuser,finduser,finddate,[weight],willdate,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' B_EDITP writes btime, uguid, checktime, worktime and closetime without angle brackets,
        ' and it omits pguid and state. It is the only list that names all of the checking,
        ' solving and closing fields together.
        editlib.WEAddAction("EDITP", "B_EDITP", "fileguid,<mtime>,btime,bugrcd,txt_chid,txt_custid,[vguid],[mguid],projphase,bugroccurphase,finduser,finddate,[weight],bugrtp,[testlanguage],[reshow],hardenv,softenv,[bugroutline],[bugrdesc],uguid,bugrcausestyle,bugrcauseuser,willdate,vguidchange,[priority],[severity],resolvetype,resolvedesc,checkuguid,checkresult,checktime,workuguid,worktime,closeuguid,closetime,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' These three actions take an empty field list.
        editlib.WEAddAction("CHANGESTATE", "B_CHANGE", "")
        editlib.WEAddAction("DELETE", "B_DELETE_D", "")
        editlib.WEAddAction("UNLOCK", "B_UNLOCK", "")
        '==================
        '=== 初始化CONTROLS ===
        editlib.WEResetControlsArray(46)
        '==================
        editlib.WEAddControl("bugrcd", "bugrcd", "CODEINPUT", ptObjBgTp, "NVARCHAR", getRes("ptest_res", "ptALL_CD"), "13", True, "width:120px", "colspan=3")
        ' bugrcd above and state here take ptObjBgTp as their fourth argument, where the debug and
        ' retest forms pass TEXT and WORK. No field list in this form names state, B_EDITP
        ' included.
        editlib.WEAddControl("state", "state", "STATE", ptObjBgTp, "VARCHAR", getRes("bugr_res", "ptBUGR_CURSTATE"), "", False, "width:80px", "")
        ' pguid is hidden and defaults to the sPguid passed in.
        editlib.WEAddControlExt("pguid", "pguid", "HIDDEN", "PROJ", "VARCHAR", getRes("ptest_res", "ptPROJ_NAME"), "", False, "width:120px", "", False, True, "", "", "", sPguid, "")
        ' projphase and bugroccurphase both use the PROJPHASE list key, so they draw on one list
        ' under two labels.
        editlib.WEAddControlExt("projphase", "projphase", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptC_ProjPhase"), "", True, "width:120px", "", False, True, "", "PROJPHASE", "", "", "")
        editlib.WEAddControlExt("bugroccurphase", "bugroccurphase", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "strHappen"), "", True, "width:120px", "", False, True, "", "PROJPHASE", "", "", "")
        ' Among the literal defaults in this form, priority gets NORMAL, severity gets AVERAGE,
        ' reshow gets Y and weight gets "1". The other defaults are sPguid, sUguid, Now or the
        ' "#time#" token.
        editlib.WEAddControlExt("priority", "priority", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptALL_PRIORITY"), "", True, "width:120px", "", False, True, "", "PRIORITY", "", "NORMAL", "")
        editlib.WEAddControlExt("severity", "severity", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptALL_SEVERITY"), "", True, "width:120px", "", False, True, "", "SEVERITY", "", "AVERAGE", "")
        ' vguid and mguid pass True in the eighth argument here, while the debug form passes False
        ' for both.
        editlib.WEAddControl("vguid", "vguid", "SELECT", "PVER", "VARCHAR", getRes("ptest_res", "ptVER_VALID"), "", True, "width:120px", "")
        editlib.WEAddControl("mguid", "mguid", "SELECT", "PMOD", "VARCHAR", getRes("ptest_res", "ptMD_NAME"), "", True, "width:120px", "")
        ' testlanguage, reshow, bugrtp, bugrcausestyle and resolvetype each name a list key in the
        ' fourteenth argument: prm_language, pREAPPEAR, prm_errtype, pBUGSTYLE and pRESOLVETYPE.
        editlib.WEAddControlExt("testlanguage", "testlanguage", "SELECT", "INFO", "NVARCHAR", getRes("bugr_res", "ptLANGUAGE_ENVI"), "", True, "width:120px", "", False, True, "", "prm_language", "", "", "")
        editlib.WEAddControlExt("reshow", "reshow", "SELECT", "INFO", "NVARCHAR", getRes("bugr_res", "ptSHOW_AGAIN"), "", True, "width:120px", "", False, True, "", "pREAPPEAR", "", "Y", "")
        ' hardenv and softenv are the only controls here that are 323 pixels wide. Each has a
        ' 200-character limit and colspan=3.
        editlib.WEAddControl("hardenv", "hardenv", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptHARD_ENVI"), "200", True, "width:323px", "colspan=3")
        editlib.WEAddControl("softenv", "softenv", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptSOFT_ENVI"), "200", True, "width:323px", "colspan=3")
        ' bugroutline passes False in the eighth argument here, while bugr_test_init and
        ' bugr_workflow_init pass True for it.
        editlib.WEAddControl("bugroutline", "bugroutline", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptOutline"), "200", False, "width:730px", "colspan=7")
        ' bugrdesc is an MEDIT2 control, 60 pixels high here and 30 in bugr_workflow_init. Both
        ' forms label it with ptERROR.
        editlib.WEAddControl("bugrdesc", "bugrdesc", "UCONTROL", "MEDIT2", "NVARCHAR", getRes("bugr_res", "ptERROR"), "65535", False, "width:730px;height:60px", "colspan=7")
        ' uguid, checkuguid, bugrcauseuser, workuguid and closeuguid all use MSGPMEM here, where
        ' the debug and retest forms use PMEM for their member selects.
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("bugr_res", "ptREPORT_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' finduser is a free-text input, not a member select, and passes an empty default.
        editlib.WEAddControlExt("finduser", "finduser", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res", "ptB_FINDUSER"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        editlib.WEAddControl("finddate", "finddate", "UCONTROL", "TIME", "DATE", getRes("ptest_res", "ptB_FINDDATE"), "", False, "width:120px", "")
        ' txt_custid and txt_chid are USELECT controls that put width:70px in the ninth argument
        ' and width:120px in the fourteenth. txt_chid passes ptObjChTp as its fourth argument.
        editlib.WEAddControlExt("txt_custid", "custguid", "USELECT", "CUST", "VARCHAR", getRes("bugr_res", "ptBUGR_CUSTOMER"), "", False, "width:70px", "", False, True, "", "width:120px", "", "", "")
        editlib.WEAddControlExt("txt_chid", "chkrguid", "USELECT", ptObjChTp, "VARCHAR", getRes("bugr_res", "ptBUGR_PARENTCHKR"), "", False, "width:70px", "", False, True, "", "width:120px", "", "", "")
        ' checkresult is labelled here with pt_MEMO_CONF, the same key bugr_workflow_init uses.
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_CONF"), "65535", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("bugr_res", "ptBUGR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptQUE_TIME"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        ' bugrtp draws on the prm_errtype list and appears without brackets in every list that
        ' names it.
        editlib.WEAddControlExt("bugrtp", "bugrtp", "SELECT", "INFO", "NVARCHAR", getRes("bugr_res", "ptbugr_TYPE"), "", True, "width:120px", "", False, True, "", "prm_errtype", "", "", "")
        ' willdate passes an empty default, unlike the date controls that get "#time#" or Now.
        ' finddate, registered with WEAddControl, passes no default either.
        editlib.WEAddControlExt("willdate", "willdate", "UCONTROL", "TIME", "DATE", getRes("mytask_res", "ptMYTSK_PREDATE"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        ' bugrcauseuser is registered with WEAddControl, so unlike the other MSGPMEM controls it
        ' is given no default.
        editlib.WEAddControl("bugrcauseuser", "bugrcauseuser", "SELECT", "MSGPMEM", "VARCHAR", getRes("bugr_res", "ptBUG_CAUSER"), "", False, "width:120px", "")
        editlib.WEAddControlExt("bugrcausestyle", "bugrcausestyle", "SELECT", "INFO", "NVARCHAR", getRes("bugr_res", "ptBUGR_STYLE"), "", True, "width:120px", "", False, True, "", "pBUGSTYLE", "", "", "")
        editlib.WEAddControlExt("resolvetype", "resolvetype", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptSolveType"), "", True, "width:120px", "", False, True, "", "pRESOLVETYPE", "", "", "")
        ' workuguid passes an empty default, whereas closeuguid and checkuguid default to sUguid.
        editlib.WEAddControlExt("workuguid", "workuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("ptest_res", "ptSolver"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        ' Here worktime is a date. It appears as <worktime> only in the B_C_W and B_C_Y lists.
        editlib.WEAddControlExt("worktime", "worktime", "UCONTROL", "TIME", "DATE", getRes("ptest_res", "ptSolveTime"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        editlib.WEAddControlExt("closeuguid", "closeuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("ptest_res", "ptCloser"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("closetime", "closetime", "UCONTROL", "TIME", "DATE", getRes("ptest_res", "ptCloseTime"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        ' resolvedesc is labelled with ptSolveSchedule here and in bugr_workflow_init. resolvetype
        ' and resolvedesc appear together in every list that names either of them.
        editlib.WEAddControl("resolvedesc", "resolvedesc", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "ptSolveSchedule"), "65535", False, "width:730px;height:40px", "colspan=7")
        ' As in the other forms, btime defaults to Now taken during this init. mtime, checktime,
        ' worktime and closetime get the "#time#" token.
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        ' mtime here is labelled with ptBUGR_ADDDATE, the same key as btime just above.
        editlib.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        ' vguidchange uses the same PVER kind as vguid, and it shares the ptBg_Chtover label key
        ' with the debug form's changetoversion.
        editlib.WEAddControl("vguidchange", "vguidchange", "SELECT", "PVER", "VARCHAR", getRes("bugr_res", "ptBg_Chtover"), "", True, "width:120px", "")
        ' fileguid here passes ptObjBgTp, the same object type handed to WEAddUDFControls below.
        editlib.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", ptObjBgTp, "", "", "")
        ' This is the 38th control added by name. The 46 reserved with WEResetControlsArray leaves
        ' room for eight more, matching udf1 to udf8, which every SUBMIT, MODIFY, CONVERT and
        ' EDITP field list above names. Adding or dropping a named control means changing 46 to
        ' match.
        editlib.WEAddControlExt("weight", "weight", "INPUT", "NUMBER", "INT", getRes("reqr_res", "ptREQR_WEIGHT"), "100000", False, "width:120px", "", True, False, "", "", "1", "1", "")
        '==================
        editlib.WEAddUDFControls(sPguid, ptObjBgTp, False)
        ' WKSInit gets no host object here, even though WEInit received oHost. All four forms pass
        ' WKSInit the same three arguments.
        wkslib.WKSInit(sPguid, sForm, sPathRoot)
        ' 39 equals the rows added below, the blank first row included.
        wkslib.WKSResetActionsArray(39)
        wkslib.WKSAddAction("", "", "", "", "", "[project]", "bugr_bbrow", "", "", "")
        ' Each entry of the role list pairs with the [project] entry in the same position:
        ' bugr_baddnew, padmin and tadmin.
        wkslib.WKSAddAction("SUBMIT", "", "B__N", "N", getRes("infolist_res", "BUGRACTION_B__N"), "[project],[project],[project]", "bugr_baddnew,padmin,tadmin", "[project]", "bugr_bconfirm", "")
        ' B__Y names only bugr_bconfirm and has no second pair, where B__N lists three roles in
        ' its first pair.
        wkslib.WKSAddAction("SUBMIT", "", "B__Y", "Y", getRes("infolist_res", "BUGRACTION_B__Y"), "[project]", "bugr_bconfirm", "", "", "")
        ' B_N_N checks bugr/uguid first and [project]/bugr_bconfirm second, the reverse of the
        ' order on the N-starting B_N_Y row.
        wkslib.WKSAddAction("MODIFY", "N", "B_N_N", "N", getRes("infolist_res", "BUGRACTION_B_N_N"), "bugr", "uguid", "[project]", "bugr_bconfirm", "")
        wkslib.WKSAddAction("MODIFY", "N", "B_N_Y", "Y", getRes("infolist_res", "BUGRACTION_B_N_Y"), "[project]", "bugr_bconfirm", "bugr", "uguid", "")
        ' Starting from W, this row reuses B_N_Y. The B_N_Y field list above is therefore filled
        ' in from both N and W, while the permission pair differs: [project]/bugr_bconfirm from N,
        ' bugr/checkuguid from W.
        wkslib.WKSAddAction("MODIFY", "W", "B_N_Y", "Y", getRes("infolist_res", "BUGRACTION_B_N_Y"), "bugr", "checkuguid", "bugr", "uguid", "")
        ' From N, B_N_W uses [project]/bugr_bconfirm and then bugr/uguid, the same two pairs as
        ' B_N_Y from N.
        wkslib.WKSAddAction("MODIFY", "N", "B_N_W", "W", getRes("infolist_res", "BUGRACTION_B_N_W"), "[project]", "bugr_bconfirm", "bugr", "uguid", "")
        ' Starting from Y, this row reuses B_N_W. It is checked against bugr/checkuguid instead of
        ' the project role used from N.
        wkslib.WKSAddAction("MODIFY", "Y", "B_N_W", "W", getRes("infolist_res", "BUGRACTION_B_N_W"), "bugr", "checkuguid", "bugr", "uguid", "")
        ' The tenth argument is Y on this row but empty on the B_N_C rows from Y and Z. In this
        ' table it is Y on five rows: B_N_C from N, B_W_N, B_C_Y, B_Y_O from V and B_Z_N.
        wkslib.WKSAddAction("MODIFY", "N", "B_N_C", "C", getRes("infolist_res", "BUGRACTION_B_N_C"), "[project]", "bugr_bconfirm", "bugr", "workuguid", "Y")
        ' From Y, the same B_N_C code is checked against bugr/checkuguid instead of the project
        ' role, and the second pair stays bugr/workuguid.
        wkslib.WKSAddAction("MODIFY", "Y", "B_N_C", "C", getRes("infolist_res", "BUGRACTION_B_N_C"), "bugr", "checkuguid", "bugr", "workuguid", "")
        ' B_W_N puts bugr/uguid first and bugr/checkuguid second, the reverse of the W-starting
        ' B_N_Y row.
        wkslib.WKSAddAction("MODIFY", "W", "B_W_N", "N", getRes("infolist_res", "BUGRACTION_B_W_N"), "bugr", "uguid", "bugr", "checkuguid", "Y")
        ' B_C_Y and B_C_W both use bugr/workuguid first and name two entries in the second pair,
        ' bugr,bugr with uguid,checkuguid. Only B_C_Y sets the tenth argument.
        wkslib.WKSAddAction("MODIFY", "C", "B_C_Y", "Y", getRes("infolist_res", "BUGRACTION_B_C_Y"), "bugr", "workuguid", "bugr,bugr", "uguid,checkuguid", "Y")
        wkslib.WKSAddAction("MODIFY", "C", "B_C_W", "W", getRes("infolist_res", "BUGRACTION_B_C_W"), "bugr", "workuguid", "bugr,bugr", "uguid,checkuguid", "")
        '确认并返修
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_V", "V", getRes("infolist_res", "BUGRACTION_B_Y_V"), "bugr,[project],[project]", "checkuguid,padmin,tadmin", "bugr,bugr", "uguid,checkuguid", "")
        ' B_V_Y matches three tables with three fields: [project]/padmin, [project]/tadmin and
        ' bugr/uguid.
        wkslib.WKSAddAction("MODIFY", "V", "B_V_Y", "Y", getRes("infolist_res", "BUGRACTION_B_V_Y"), "[project],[project],bugr", "padmin,tadmin,uguid", "bugr", "checkuguid", "")
        ' Starting from O, this row reuses B_V_Y. The B_V_Y field list (checkuguid, checkresult,
        ' checktime, willdate and the udf fields) applies to both the V and the O starting states.
        wkslib.WKSAddAction("MODIFY", "O", "B_V_Y", "Y", getRes("infolist_res", "BUGRACTION_B_V_Y"), "[project],[project]", "padmin,tadmin", "bugr,bugr", "checkuguid,closeuguid", "")
        ' From Y, B_Y_O names bugr_bconfirm alone. The V row below widens the first pair to four
        ' entries and adds bugr_bclose.
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_O", "O", getRes("infolist_res", "BUGRACTION_B_Y_O"), "[project]", "bugr_bconfirm", "bugr", "uguid", "")
        ' Starting from V, this row reuses B_Y_O. The closeuguid and closetime fields in the B_Y_O
        ' list are then recorded from V as well as from Y. In every row the comma list of tables
        ' and the comma list of fields after it have the same number of entries: four and four
        ' here. Keep that count equal when adding a role.
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_O", "O", getRes("infolist_res", "BUGRACTION_B_Y_O"), "[project],[project],bugr,[project]", "padmin,tadmin,uguid,bugr_bclose", "bugr", "uguid", "Y")
        '==================
        '转化成需求
        wkslib.WKSAddAction("CONVERT", "N", "B_CONVERT_Z", "Z", getRes("infolist_res", "BUGRACTION_B_CONVERT_Z"), "[project]", "bugr_bconfirm", "bugr", "uguid", "")
        ' The MODIFY route to Z uses its own code, B_N_Z, next to the CONVERT route above. B_Z_N
        ' below is the only way back to N.
        wkslib.WKSAddAction("MODIFY", "N", "B_N_Z", "Z", getRes("infolist_res", "BUGRACTION_B_N_Z"), "[project]", "bugr_bconfirm", "bugr", "uguid", "")
        ' B_Z_N leaves its second pair empty and sets the tenth argument to Y.
        wkslib.WKSAddAction("MODIFY", "Z", "B_Z_N", "N", getRes("infolist_res", "BUGRACTION_B_Z_N"), "[project]", "bugr_bconfirm", "", "", "Y")
        ' These three rows let Z reach Y, W and C through the B_N_ codes. Their field lists are
        ' shared with the moves out of N.
        wkslib.WKSAddAction("MODIFY", "Z", "B_N_Y", "Y", getRes("infolist_res", "BUGRACTION_B_N_Y"), "bugr", "checkuguid", "bugr", "uguid", "")
        ' The Z rows into W and C use bugr/checkuguid as their first pair, as the Y-starting rows
        ' for the same codes do.
        wkslib.WKSAddAction("MODIFY", "Z", "B_N_W", "W", getRes("infolist_res", "BUGRACTION_B_N_W"), "bugr", "checkuguid", "bugr", "uguid", "")
        wkslib.WKSAddAction("MODIFY", "Z", "B_N_C", "C", getRes("infolist_res", "BUGRACTION_B_N_C"), "bugr", "checkuguid", "bugr", "workuguid", "")
        '==================
        wkslib.WKSAddAction("CHANGESTATE", "", "B_CHANGE", "", getRes("infolist_res", "BUGRACTION_B_CHANGE"), "[project]", "padmin", "", "", "")
        ' EDITP lists two [project] entries for two roles, padmin and bugr_beditp.
        wkslib.WKSAddAction("EDITP", "", "B_EDITP", "", getRes("infolist_res", "BUGRACTION_B_EDITP"), "[project],[project]", "padmin,bugr_beditp", "", "", "")
        wkslib.WKSAddAction("DELETE", "", "B_DELETE_D", "", getRes("infolist_res", "BUGRACTION_B_DELETE_D"), "[project]", "padmin", "", "", "")
        ' The unlock row lists three project roles and names the bugr table twice in its second
        ' list, once for lockuguid and once for pauseuguid.
        wkslib.WKSAddAction("UNLOCK", "", "B_UNLOCK", "", getRes("infolist_res", "BUGRACTION_B_UNLOCK"), "[project],[project],[project]", "bugr_bconfirm,padmin,tadmin", "bugr,bugr", "lockuguid,pauseuguid", "")
        ' Unlike the W__P rows in the other init methods, this one carries a label and leaves the
        ' first permission pair empty.
        wkslib.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", getRes("infolist_res", "REPORT_ACTION_W__P"), "", "", "prm_task", "testuguid", "")
        ' From here to the end, B_Y_M and B_Y_R are reused from Y, M, R and V, including M to M
        ' through B_Y_M and R to R through B_Y_R. In this form the rows out of M and R lead only
        ' to M or R. These ten rows carry labels but leave every pair empty.
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_M", "M", getRes("infolist_res", "BUGRACTION_B_Y_M"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_Y_M", "M", getRes("infolist_res", "BUGRACTION_B_Y_M"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_Y_M", "M", getRes("infolist_res", "BUGRACTION_B_Y_M"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_M", "M", getRes("infolist_res", "BUGRACTION_B_Y_M"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_R", "R", getRes("infolist_res", "BUGRACTION_B_Y_R"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_Y_R", "R", getRes("infolist_res", "BUGRACTION_B_Y_R"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_Y_R", "R", getRes("infolist_res", "BUGRACTION_B_Y_R"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_R", "R", getRes("infolist_res", "BUGRACTION_B_Y_R"), "", "", "", "", "")
        ' B_M_R and B_R_M cover the same M to R and R to M moves as the reused B_Y_R and B_Y_M
        ' rows above, each under its own code.
        wkslib.WKSAddAction("MODIFY", "M", "B_M_R", "R", getRes("infolist_res", "BUGRACTION_B_M_R"), "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_M", "M", getRes("infolist_res", "BUGRACTION_B_R_M"), "", "", "", "", "")
        '=============================
    End Function
    ''' <summary>
    ''' Sets up the retest form. Its action codes and workflow rows match bugr_debug_init apart from
    ''' the unlock source. Its field lists record testresult and isok instead of the change fields.
    ''' </summary>
    Public Function bugr_test_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot)
        '=== EDIT.INIT ===
        editlib.WEInit(sPguid, sForm, sPathRoot)
        '==================
        '=== 初始化ACTIONS ===
        editlib.WEResetActionsArray(12)
        ' 12 counts this blank row plus the eleven REPORT_ rows below.
        editlib.WEAddAction("", "", "")
        ' The retest W_P_N list names state and the hidden wguid, tguid and bugrguid fields, and
        ' it brackets isok. W_P_Y names isok without brackets, drops the hidden fields and adds
        ' the three check fields.
        editlib.WEAddAction("REPORT_SUBMIT", "W_P_N", "fileguid,state,<mtime>,wguid,tguid,bugrguid,<uguid>,<btime>,[testresult],[isok]")
        editlib.WEAddAction("REPORT_SUBMIT", "W_P_Y", "fileguid,state,<mtime>,<uguid>,<btime>,[testresult],isok,<checkuguid>,[checkresult],<checktime>")
        ' W_N_Z and W_Z_N record [testresult] beside the check person and time, where the debug
        ' form records [checkresult]. Both name isok without brackets.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_Z", "fileguid,state,<mtime>,<checkuguid>,[testresult],<checktime>,isok")
        editlib.WEAddAction("REPORT_MODIFY", "W_Z_N", "fileguid,state,<mtime>,<checkuguid>,[testresult],<checktime>,isok")
        ' W_N_N and W_W_N carry the same list, the test result and isok only, just as those two
        ' codes also match in the debug form.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_N", "fileguid,state,<mtime>,[testresult],[isok]")
        ' W_N_W and W_N_Y are identical here, both naming the check fields and isok. In the debug
        ' form, W_N_Y differs from W_N_W by [changetoversion].
        editlib.WEAddAction("REPORT_MODIFY", "W_N_W", "fileguid,state,<mtime>,<checkuguid>,[checkresult],isok,<checktime>")
        editlib.WEAddAction("REPORT_MODIFY", "W_N_Y", "fileguid,state,<mtime>,<checkuguid>,[checkresult],isok,<checktime>")
        editlib.WEAddAction("REPORT_MODIFY", "W_W_N", "fileguid,state,<mtime>,[testresult],[isok]")
        editlib.WEAddAction("REPORT_DELETE", "W_DELETE_D", "")
        ' W_EDITP names btime, checktime, checkuguid, checkresult, isok and uguid without
        ' brackets.
        editlib.WEAddAction("REPORT_EDITP", "W_EDITP", "fileguid,state,<mtime>,btime,[testresult],checktime,checkuguid,checkresult,isok,uguid")
        editlib.WEAddAction("REPORT_UNLOCK", "W_UNLOCK", "")
        '==================
        '=== 初始化CONTROLS ===
        editlib.WEResetControlsArray(21)
        '==================
        editlib.WEAddControl("bugrcd", "bugrcd", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res", "ptALL_CD"), "50", False, "width:120px", "")
        ' The 21 reserved above counts the bugrcd control just before this line plus the twenty
        ' that follow.
        editlib.WEAddControl("mguid", "mguid", "SELECT", "PMOD", "VARCHAR", getRes("ptest_res", "ptMD_NAME"), "", False, "width:120px", "")
        ' vguid, bugroutline and vguidchange are the controls in this form that pass True in the
        ' eighth argument.
        editlib.WEAddControl("vguid", "vguid", "SELECT", "PVER", "VARCHAR", getRes("ptest_res", "ptVER_VALID"), "", True, "width:120px", "")
        editlib.WEAddControlExt("bugradduguid", "bugradduguid", "SELECT", "PMEM", "VARCHAR", getRes("bugr_res", "ptREPORT_MAN"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        editlib.WEAddControlExt("bugraddtime", "bugraddtime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        editlib.WEAddControl("bugroutline", "bugroutline", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptOutline"), "", True, "width:730px", "colspan=7")
        ' uguid here is labelled with ptMYTSK_RETESTMAN from mytask_res, and btime with
        ' ptBUGR_RETEST_TIME, in place of the debug form's reporter and modify-time labels.
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "PMEM", "VARCHAR", getRes("mytask_res", "ptMYTSK_RETESTMAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_RETEST_TIME"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        ' mtime passes an empty label, as do the three hidden guid fields below.
        editlib.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", "", "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        ' testresult is 60 pixels high, taller than checkresult's 40. It is bracketed in every
        ' list that names it, W_EDITP included.
        editlib.WEAddControl("testresult", "testresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("bugr_res", "ptTEST_RESULT"), "65535", False, "width:730px;height:60px", "colspan=7")
        ' Of the controls registered here, bugrcd, mguid, vguid, bugradduguid, bugraddtime,
        ' bugroutline, bugrcausestyle and vguidchange appear in none of this form's field lists.
        editlib.WEAddControlExt("bugrcausestyle", "bugrcausestyle", "SELECT", "INFO", "NVARCHAR", getRes("bugr_res", "ptBUGR_STYLE"), "", False, "width:120px", "", False, True, "", "pBUGSTYLE", "", "", "")
        editlib.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", ptObjBgTstTp, "", "", "")
        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptQUE_TIME"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "PMEM", "VARCHAR", getRes("bugr_res", "ptBUGR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_VALIDATION"), "65535", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControl("state", "state", "STATE", "WORK", "VARCHAR", getRes("bugr_res", "ptBUGR_CURSTATE"), "", False, "width:80px", "")
        ' wguid, tguid and bugrguid appear only in the W_P_N field list, so they are carried along
        ' only on that submit.
        editlib.WEAddControl("wguid", "wguid", "HIDDEN", "HIDE", "VARCHAR", "", "", False, "", "")
        editlib.WEAddControl("tguid", "tguid", "HIDDEN", "HIDE", "VARCHAR", "", "", False, "", "")
        editlib.WEAddControl("bugrguid", "bugrguid", "HIDDEN", "HIDE", "VARCHAR", "", "", False, "", "")
        editlib.WEAddControl("vguidchange", "vguidchange", "SELECT", "PVER", "VARCHAR", getRes("bugr_res", "ptBg_Chtover"), "", True, "width:120px", "")
        ' isok draws on the PASS list key and passes no default. Besides fileguid, state and
        ' mtime, it is the only field present in every non-empty list of this form.
        editlib.WEAddControlExt("isok", "isok", "SELECT", "INFO", "VARCHAR", getRes("ptest_res", "ptPPRM_ISOK"), "", False, "width:120px", "", False, True, "", "PASS", "", "", "")
        '==================
        wkslib.WKSInit(sPguid, sForm, sPathRoot)
        ' 27 uses the same layout as in bugr_debug_init: one blank row, 14 REPORT_ rows and 12 B_
        ' MODIFY rows.
        wkslib.WKSResetActionsArray(27)
        wkslib.WKSAddAction("", "", "", "", "", "[project]", "bugr_bbrow", "", "", "")
        '添加报错
        wkslib.WKSAddAction("REPORT_SUBMIT", "P", "W_P_N", "N", getRes("infolist_res", "REPORT_ACTION_W_P_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        wkslib.WKSAddAction("REPORT_SUBMIT", "P", "W_P_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_P_Y"), "prm_task", "checkuguid", "", "", "")
        '修改报错?
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_N", "N", getRes("infolist_res", "REPORT_ACTION_W_N_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_N_Y"), "prm_task", "checkuguid", "", "", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "W", "W_N_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_N_Y"), "prm_task", "checkuguid", "", "", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_W", "W", getRes("infolist_res", "REPORT_ACTION_W_N_W"), "prm_task", "checkuguid", "prm_task", "testuguid", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "Y", "W_N_W", "W", getRes("infolist_res", "REPORT_ACTION_W_N_W"), "prm_task", "checkuguid", "prm_task", "testuguid", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "W", "W_W_N", "N", getRes("infolist_res", "REPORT_ACTION_W_W_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "N", "W_N_Z", "Z", getRes("infolist_res", "REPORT_ACTION_W_N_Z"), "prm_task", "checkuguid", "", "", "")
        wkslib.WKSAddAction("REPORT_MODIFY", "Z", "W_Z_N", "N", getRes("infolist_res", "REPORT_ACTION_W_Z_N"), "prm_task", "checkuguid", "", "", "")
        wkslib.WKSAddAction("REPORT_EDITP", "", "W_EDITP", "", getRes("infolist_res", "REPORT_ACTION_W_EDITP"), "[project]", "padmin", "", "", "")
        wkslib.WKSAddAction("REPORT_UNLOCK", "", "W_UNLOCK", "", getRes("infolist_res", "REPORT_ACTION_W_UNLOCK"), "[project],[project]", "padmin,tadmin", "bugr_resultb,bugr_resultb", "lockuguid,pauseuguid", "")
        wkslib.WKSAddAction("REPORT_DELETE", "", "W_DELETE_D", "", getRes("infolist_res", "REPORT_ACTION_W_DELETE_D"), "[project]", "padmin", "", "", "")
        ' As in the debug form, W__P has no matching WEAddAction row in this form's action list.
        wkslib.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", "", "[project]", "bugr_bconfirm", "prm_task", "testuguid", "")
        '确认并返修
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_R", "R", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_R", "R", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_V_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_R", "R", "", "", "", "", "", "")
        '=============================
    End Function
    ''' <summary>
    ''' Sets up the workflow form. On the edit side it registers controls only, with no action rows.
    ''' On the workflow side it registers the W__P row and the shared B_ rows.
    ''' </summary>
    Public Function bugr_workflow_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot, ByRef oHost)
        '=== EDIT.INIT ===
        editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
        '==================
        '=== 初始化CONTROLS ===
        editlib.WEResetControlsArray(8)
        ' The 8 reserved above equals the controls added from here to btime.
        editlib.WEAddControl("bugroutline", "bugroutline", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptOutline"), "200", True, "width:730px", "colspan=7")
        ' These eight controls are a subset of the edit form's. bugrdesc, checkresult and
        ' resolvedesc are 30 pixels high here instead of 60 or 40.
        editlib.WEAddControl("bugrdesc", "bugrdesc", "UCONTROL", "MEDIT2", "NVARCHAR", getRes("bugr_res", "ptERROR"), "65535", False, "width:730px;height:30px", "colspan=7")
        ' uguid and checkuguid default to sUguid and checktime to "#time#", as in the edit form.
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("bugr_res", "ptREPORT_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_CONF"), "65535", False, "width:730px;height:30px", "colspan=7")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("bugr_res", "ptBUGR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptQUE_TIME"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        editlib.WEAddControl("resolvedesc", "resolvedesc", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "ptSolveSchedule"), "65535", False, "width:730px;height:30px", "colspan=7")
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        '==================
        wkslib.WKSInit(sPguid, sForm, sPathRoot)
        ' 13 = the W__P row + the twelve B_ MODIFY rows.
        wkslib.WKSResetActionsArray(13)
        ' With no blank first row like the one the other forms start with, this table opens
        ' directly on W__P, whose first pair is [project]/bugr_bconfirm.
        wkslib.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", "", "[project]", "bugr_bconfirm", "prm_task", "testuguid", "")
        '确认并返修
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_M", "M", "", "", "", "", "", "")
        ' The B_ rows from here to the end are the same twelve rows, in the same order, as in
        ' bugr_debug_init and bugr_test_init.
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_R", "R", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "Y", "B_Y_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_R", "R", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "M", "B_M_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "R", "B_R_V", "V", "", "", "", "bugr,bugr", "uguid,checkuguid", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_V_Y", "Y", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_M", "M", "", "", "", "", "", "")
        wkslib.WKSAddAction("MODIFY", "V", "B_Y_R", "R", "", "", "", "", "", "")
        '=============================
    End Function
    ''' <summary>
    ''' Every lookup below reads from the bugr_res resource set.
    ''' </summary>
    Public Function getBugr_res(ByVal sCode)
        ' getRes is called with the set name first and the key second, the same order the init
        ' methods use with ptest_res, infolist_res and the other sets. The result is returned by
        ' assigning to the function name, and with no As clause the function returns Object.
        getBugr_res = getRes("bugr_res", sCode)
    End Function
    ''' <summary>
    ''' Each pt function below returns the bugr_res entry whose key is spelled exactly like the
    ''' function name. Renaming a function does not change the key unless the string changes too.
    ''' </summary>
    Public Function ptREPORT_MAN()
        ' The uguid label in the edit and workflow forms and the bugradduguid label in the debug
        ' and retest forms read this same key directly through getRes.
        ptREPORT_MAN = getBugr_res("ptREPORT_MAN")
    End Function
    Public Function ptBUGR_TEST_MAN()
        ' The debug form reads this key directly for its uguid label.
        ptBUGR_TEST_MAN = getBugr_res("ptBUGR_TEST_MAN")
    End Function
    Public Function ptBUGR_TESTFLOW_MAN()
        ' Like every getter here, this returns by assigning to its own name, so its return type is
        ' Object.
        ptBUGR_TESTFLOW_MAN = getBugr_res("ptBUGR_TESTFLOW_MAN")
    End Function
    Public Function ptBUGR_RETEST_MAN()
        ptBUGR_RETEST_MAN = getBugr_res("ptBUGR_RETEST_MAN")
    End Function
    Public Function ptBUGR_CONF_MAN()
        ' All four init methods label checkuguid with this key through getRes.
        ptBUGR_CONF_MAN = getBugr_res("ptBUGR_CONF_MAN")
    End Function
    Public Function ptBUGR_ACT_MAN()
        ptBUGR_ACT_MAN = getBugr_res("ptBUGR_ACT_MAN")
    End Function
    Public Function ptCHKR_ADD_MAN()
        ptCHKR_ADD_MAN = getBugr_res("ptCHKR_ADD_MAN")
    End Function
    Public Function ptALL_ADD_MAN()
        ptALL_ADD_MAN = getBugr_res("ptALL_ADD_MAN")
    End Function
    Public Function ptALLBUGR_ADD_MAN()
        ptALLBUGR_ADD_MAN = getBugr_res("ptALLBUGR_ADD_MAN")
    End Function
    Public Function ptALL_QUE_MAN()
        ptALL_QUE_MAN = getBugr_res("ptALL_QUE_MAN")
    End Function
    Public Function ptALL_REPORT_MAN()
        ptALL_REPORT_MAN = getBugr_res("ptALL_REPORT_MAN")
    End Function
    Public Function ptALL_Modify_MAN()
        ptALL_Modify_MAN = getBugr_res("ptALL_Modify_MAN")
    End Function
    Public Function ptALL_RETEST_MAN()
        ptALL_RETEST_MAN = getBugr_res("ptALL_RETEST_MAN")
    End Function

    Public Function ptbugr_TESTFLOW()
        ptbugr_TESTFLOW = getBugr_res("ptbugr_TESTFLOW")
    End Function
    Public Function ptbugr_DeubgFLOW()
        ptbugr_DeubgFLOW = getBugr_res("ptbugr_DeubgFLOW")
    End Function
    Public Function ptBUGR_AddToWork()
        ptBUGR_AddToWork = getBugr_res("ptBUGR_AddToWork")
    End Function
    Public Function ptBUGR_DETAIL()
        ptBUGR_DETAIL = getBugr_res("ptBUGR_DETAIL")
    End Function
    Public Function ptManage_TITLE()
        ptManage_TITLE = getBugr_res("ptManage_TITLE")
    End Function
    Public Function ptADD_TITLE()
        ptADD_TITLE = getBugr_res("ptADD_TITLE")
    End Function
    Public Function ptEDIT_TITLE()
        ptEDIT_TITLE = getBugr_res("ptEDIT_TITLE")
    End Function
    Public Function ptADDCONF_TITLE()
        ptADDCONF_TITLE = getBugr_res("ptADDCONF_TITLE")
    End Function
    Public Function ptBUGRPASS_TITLE()
        ptBUGRPASS_TITLE = getBugr_res("ptBUGRPASS_TITLE")
    End Function
    Public Function ptBUGRNOPASS_TITLE()
        ptBUGRNOPASS_TITLE = getBugr_res("ptBUGRNOPASS_TITLE")
    End Function
    Public Function ptDEBUGRPASS_TITLE()
        ptDEBUGRPASS_TITLE = getBugr_res("ptDEBUGRPASS_TITLE")
    End Function
    Public Function ptDEBUGRNOPASS_TITLE()
        ptDEBUGRNOPASS_TITLE = getBugr_res("ptDEBUGRNOPASS_TITLE")
    End Function
    Public Function ptTESTPASS_TITLE()
        ptTESTPASS_TITLE = getBugr_res("ptTESTPASS_TITLE")
    End Function
    Public Function ptTESTNOPASS_TITLE()
        ptTESTNOPASS_TITLE = getBugr_res("ptTESTNOPASS_TITLE")
    End Function
    Public Function ptMODIFY_REPORT()
        ptMODIFY_REPORT = getBugr_res("ptMODIFY_REPORT")
    End Function
    Public Function ptMODIFY_CONF()
        ptMODIFY_CONF = getBugr_res("ptMODIFY_CONF")
    End Function
    Public Function ptMODIFY_TEST()
        ptMODIFY_TEST = getBugr_res("ptMODIFY_TEST")
    End Function
    Public Function ptMODIFY_TESTCONF()
        ptMODIFY_TESTCONF = getBugr_res("ptMODIFY_TESTCONF")
    End Function
    Public Function ptBUGR_TITLE_NM()
        ptBUGR_TITLE_NM = getBugr_res("ptBUGR_TITLE_NM")
    End Function
    Public Function ptBUGR_CURSTATE()
        ' The state control's label in the debug, edit and retest forms reads this key.
        ptBUGR_CURSTATE = getBugr_res("ptBUGR_CURSTATE")
    End Function
    Public Function ptBUGR_ADDDATE()
        ' This key labels bugraddtime in the debug and retest forms, mtime in the debug and edit
        ' forms, and btime in the edit and workflow forms.
        ptBUGR_ADDDATE = getBugr_res("ptBUGR_ADDDATE")
    End Function
    Public Function ptMODIFY_TIME()
        ' The debug form's btime control reads this key through getRes.
        ptMODIFY_TIME = getBugr_res("ptMODIFY_TIME")
    End Function
    Public Function ptQUE_TIME()
        ' Each of the four forms labels checktime with this key.
        ptQUE_TIME = getBugr_res("ptQUE_TIME")
    End Function
    Public Function ptBUGR_RETEST_TIME()
        ' The retest form's btime label reads this key.
        ptBUGR_RETEST_TIME = getBugr_res("ptBUGR_RETEST_TIME")
    End Function
    Public Function ptMODIFY_DO_TIME()
        ptMODIFY_DO_TIME = getBugr_res("ptMODIFY_DO_TIME")
    End Function

    Public Function ptDTSTART()
        ptDTSTART = getBugr_res("ptDTSTART")
    End Function
    Public Function ptDTEND()
        ptDTEND = getBugr_res("ptDTEND")
    End Function
    Public Function ptDTACT()
        ptDTACT = getBugr_res("ptDTACT")
    End Function
    Public Function ptOutline()
        ' bugroutline is labelled with this key in all four forms.
        ptOutline = getBugr_res("ptOutline")
    End Function
    Public Function ptERROR()
        ' bugrdesc uses this key in the edit and workflow forms.
        ptERROR = getBugr_res("ptERROR")
    End Function
    Public Function ptHIS_ACT()
        ptHIS_ACT = getBugr_res("ptHIS_ACT")
    End Function
    Public Function ptNOPASSMEMO()
        ptNOPASSMEMO = getBugr_res("ptNOPASSMEMO")
    End Function
    Public Function ptRETEST_RESULT()
        ptRETEST_RESULT = getBugr_res("ptRETEST_RESULT")
    End Function
    Public Function ptBUGR_TITLE()
        ptBUGR_TITLE = getBugr_res("ptBUGR_TITLE")
    End Function
    Public Function ptBUGR_QUERY()
        ptBUGR_QUERY = getBugr_res("ptBUGR_QUERY")
    End Function
    Public Function ptBUGR_TEST_QUERY()
        ptBUGR_TEST_QUERY = getBugr_res("ptBUGR_TEST_QUERY")
    End Function

    Public Function ptBUGR_TEST_REPORT()
        ptBUGR_TEST_REPORT = getBugr_res("ptBUGR_TEST_REPORT")
    End Function
    Public Function ptBUGR_RETEST_REPORT()
        ptBUGR_RETEST_REPORT = getBugr_res("ptBUGR_RETEST_REPORT")
    End Function
    Public Function ptBUGR_NOPASS()
        ptBUGR_NOPASS = getBugr_res("ptBUGR_NOPASS")
    End Function
    Public Function ptBUGR_NOCHECK()
        ptBUGR_NOCHECK = getBugr_res("ptBUGR_NOCHECK")
    End Function
    Public Function ptBUGR_NODEALM()
        ptBUGR_NODEALM = getBugr_res("ptBUGR_NODEALM")
    End Function
    Public Function ptBUGR_NOCHECKM()
        ptBUGR_NOCHECKM = getBugr_res("ptBUGR_NOCHECKM")
    End Function
    Public Function ptBUGR_NODEALR()
        ptBUGR_NODEALR = getBugr_res("ptBUGR_NODEALR")
    End Function
    Public Function ptBUGR_NOCHECKR()
        ptBUGR_NOCHECKR = getBugr_res("ptBUGR_NOCHECKR")
    End Function
    Public Function ptBUGR_DEALED()
        ptBUGR_DEALED = getBugr_res("ptBUGR_DEALED")
    End Function
    Public Function ptBUGR_NUM()
        ptBUGR_NUM = getBugr_res("ptBUGR_NUM")
    End Function
    Public Function ptBUGR_RETEST_NUM()
        ptBUGR_RETEST_NUM = getBugr_res("ptBUGR_RETEST_NUM")
    End Function
    Public Function ptAttachFiles()
        ptAttachFiles = getBugr_res("ptAttachFiles")
    End Function
    Public Function ptTEST_TITLE()
        ptTEST_TITLE = getBugr_res("ptTEST_TITLE")
    End Function
    Public Function ptBUGR_STEST()
        ptBUGR_STEST = getBugr_res("ptBUGR_STEST")
    End Function
    Public Function ptMsgViewDetail()
        ptMsgViewDetail = getBugr_res("ptMsgViewDetail")
    End Function
    Public Function ptMsgFillSTEST()
        ptMsgFillSTEST = getBugr_res("ptMsgFillSTEST")
    End Function
    Public Function ptInput()
        ptInput = getBugr_res("ptInput")
    End Function

    Public Function ptClickEnt()
        ptClickEnt = getBugr_res("ptClickEnt")
    End Function
    Public Function ptBUGR_CODE()
        ptBUGR_CODE = getBugr_res("ptBUGR_CODE")
    End Function

    Public Function ptIID()
        ptIID = getBugr_res("ptIID")
    End Function
    Public Function ptIID_DESC()
        ptIID_DESC = getBugr_res("ptIID_DESC")
    End Function

    Public Function ptBUGR_CHKRID()
        ptBUGR_CHKRID = getBugr_res("ptBUGR_CHKRID")
    End Function
    Public Function ptBUGR_CUSTID()
        ptBUGR_CUSTID = getBugr_res("ptBUGR_CUSTID")
    End Function

    Public Function ptTESTBUG()
        ptTESTBUG = getBugr_res("ptTESTBUG")
    End Function
    Public Function ptTESTCHKR()
        ptTESTCHKR = getBugr_res("ptTESTCHKR")
    End Function
    Public Function ptCONTEXT()
        ptCONTEXT = getBugr_res("ptCONTEXT")
    End Function
    Public Function ptBUGR_TYPE()
        ptBUGR_TYPE = getBugr_res("ptBUGR_TYPE")
    End Function
    Public Function ptSHOW_AGAIN()
        ' The edit form's reshow control reads this key for its label.
        ptSHOW_AGAIN = getBugr_res("ptSHOW_AGAIN")
    End Function
    Public Function ptBUGR_STEP()
        ptBUGR_STEP = getBugr_res("ptBUGR_STEP")
    End Function

    Public Function ptHARD_ENVI()
        ' hardenv in the edit form reads this key, and softenv reads the ptSOFT_ENVI key below.
        ptHARD_ENVI = getBugr_res("ptHARD_ENVI")
    End Function
    Public Function ptSOFT_ENVI()
        ptSOFT_ENVI = getBugr_res("ptSOFT_ENVI")
    End Function
    Public Function ptLANGUAGE_ENVI()
        ' The edit form's testlanguage control is labelled with this key.
        ptLANGUAGE_ENVI = getBugr_res("ptLANGUAGE_ENVI")
    End Function
    Public Function ptBUGR_REPTASK()
        ptBUGR_REPTASK = getBugr_res("ptBUGR_REPTASK")
    End Function
    Public Function ptBUGR_LEVEL()
        ptBUGR_LEVEL = getBugr_res("ptBUGR_LEVEL")
    End Function
    Public Function ptERROR_ATTACH()
        ptERROR_ATTACH = getBugr_res("ptERROR_ATTACH")
    End Function
    Public Function ptHARD_PC_ENI()
        ptHARD_PC_ENI = getBugr_res("ptHARD_PC_ENI")
    End Function
    Public Function ptORDER()
        ptORDER = getBugr_res("ptORDER")
    End Function
    Public Function ptBTN_HISTORY()
        ptBTN_HISTORY = getBugr_res("ptBTN_HISTORY")
    End Function
    Public Function ptBTN_VIEWCHKR()
        ptBTN_VIEWCHKR = getBugr_res("ptBTN_VIEWCHKR")
    End Function
    Public Function ptBUGR_CHAGESTATE()
        ptBUGR_CHAGESTATE = getBugr_res("ptBUGR_CHAGESTATE")
    End Function
    Public Function ptMEMO2()
        ptMEMO2 = getBugr_res("ptMEMO2")
    End Function

    Public Function ptBUGR_ATTACH()
        ' fileguid is labelled with this key in the debug, edit and retest forms.
        ptBUGR_ATTACH = getBugr_res("ptBUGR_ATTACH")
    End Function
    Public Function ptHAVE_ATTACH()
        ptHAVE_ATTACH = getBugr_res("ptHAVE_ATTACH")
    End Function
    Public Function ptN0HAVE()
        ptN0HAVE = getBugr_res("ptN0HAVE")
    End Function
    Public Function ptSEL_ALL()
        ptSEL_ALL = getBugr_res("ptSEL_ALL")
    End Function
    Public Function ptBUG_CAUSE()
        ptBUG_CAUSE = getBugr_res("ptBUG_CAUSE")
    End Function
    Public Function ptBUG_CAUSE_CONF()
        ptBUG_CAUSE_CONF = getBugr_res("ptBUG_CAUSE_CONF")
    End Function
    Public Function ptBUG_CONF_RESULT()
        ptBUG_CONF_RESULT = getBugr_res("ptBUG_CONF_RESULT")
    End Function
    Public Function ptTEST_RESULT()
        ' The retest form labels its testresult control with this key.
        ptTEST_RESULT = getBugr_res("ptTEST_RESULT")
    End Function
    Public Function ptTEST_SHOW()
        ptTEST_SHOW = getBugr_res("ptTEST_SHOW")
    End Function
    Public Function ptREASON()
        ptREASON = getBugr_res("ptREASON")
    End Function
    Public Function ptSTATUS()
        ptSTATUS = getBugr_res("ptSTATUS")
    End Function
    Public Function ptWORD()
        ptWORD = getBugr_res("ptWORD")
    End Function
    Public Function ptBUG_SEARCH()
        ptBUG_SEARCH = getBugr_res("ptBUG_SEARCH")
    End Function
    Public Function ptBUG_SEARCH1()
        ptBUG_SEARCH1 = getBugr_res("ptBUG_SEARCH1")
    End Function
    Public Function ptBUG_SEARCH2()
        ptBUG_SEARCH2 = getBugr_res("ptBUG_SEARCH2")
    End Function

    Public Function ptBUILD_VER()
        ptBUILD_VER = getBugr_res("ptBUILD_VER")
    End Function
    Public Function ptMODIFY_VER()
        ptMODIFY_VER = getBugr_res("ptMODIFY_VER")
    End Function
    Public Function ptDATE()
        ptDATE = getBugr_res("ptDATE")
    End Function
    Public Function ptCONF_RESULT()
        ptCONF_RESULT = getBugr_res("ptCONF_RESULT")
    End Function
    Public Function ptBg_Choutline()
        ' This key and the ptBg_Chsource, ptBg_Chdoc and ptBg_Chdb keys after it label
        ' changeoutline, changesource, changedoc and changedb in the debug form.
        ptBg_Choutline = getBugr_res("ptBg_Choutline")
    End Function
    Public Function ptBg_Chsource()
        ptBg_Chsource = getBugr_res("ptBg_Chsource")
    End Function
    Public Function ptBg_Chdoc()
        ptBg_Chdoc = getBugr_res("ptBg_Chdoc")
    End Function
    Public Function ptBg_Chdb()
        ptBg_Chdb = getBugr_res("ptBg_Chdb")
    End Function
    Public Function ptBg_Chtover()
        ' ptBg_Chtover labels changetoversion in the debug form and vguidchange in the edit and
        ' retest forms.
        ptBg_Chtover = getBugr_res("ptBg_Chtover")
    End Function

    Public Function ptLOG_B1()
        ptLOG_B1 = getBugr_res("ptLOG_B1")
    End Function
    Public Function ptLOG_B2()
        ptLOG_B2 = getBugr_res("ptLOG_B2")
    End Function
    Public Function ptLOG_B3()
        ptLOG_B3 = getBugr_res("ptLOG_B3")
    End Function
    Public Function ptLOG_B4()
        ptLOG_B4 = getBugr_res("ptLOG_B4")
    End Function
    Public Function ptLOG_B42()
        ptLOG_B42 = getBugr_res("ptLOG_B42")
    End Function
    Public Function ptLOG_B5()
        ptLOG_B5 = getBugr_res("ptLOG_B5")
    End Function
    Public Function ptLOG_B52()
        ptLOG_B52 = getBugr_res("ptLOG_B52")
    End Function
    Public Function ptLOG_B6()
        ptLOG_B6 = getBugr_res("ptLOG_B6")
    End Function
    Public Function ptLOG_B7()
        ptLOG_B7 = getBugr_res("ptLOG_B7")
    End Function
    Public Function ptLOG_B8()
        ptLOG_B8 = getBugr_res("ptLOG_B8")
    End Function
    Public Function ptLOG_B9()
        ptLOG_B9 = getBugr_res("ptLOG_B9")
    End Function
    Public Function ptLOG_B10()
        ptLOG_B10 = getBugr_res("ptLOG_B10")
    End Function
    Public Function ptLOG_B11()
        ptLOG_B11 = getBugr_res("ptLOG_B11")
    End Function
    Public Function ptLOG_B12()
        ptLOG_B12 = getBugr_res("ptLOG_B12")
    End Function
    Public Function ptLOG_BDEL()
        ptLOG_BDEL = getBugr_res("ptLOG_BDEL")
    End Function

    Public Function ptLOG_B0()
        ptLOG_B0 = getBugr_res("ptLOG_B0")
    End Function
    Public Function ptLOG_BA()
        ptLOG_BA = getBugr_res("ptLOG_BA")
    End Function
    Public Function ptLOG_BB()
        ptLOG_BB = getBugr_res("ptLOG_BB")
    End Function
    Public Function ptLOG_BC()
        ptLOG_BC = getBugr_res("ptLOG_BC")
    End Function
    Public Function ptLOG_BD()
        ptLOG_BD = getBugr_res("ptLOG_BD")
    End Function
    Public Function ptLOG_BE()
        ptLOG_BE = getBugr_res("ptLOG_BE")
    End Function
    Public Function ptLOG_BF()
        ptLOG_BF = getBugr_res("ptLOG_BF")
    End Function
    Public Function ptLOG_BG()
        ptLOG_BG = getBugr_res("ptLOG_BG")
    End Function
    Public Function ptLOG_BH()
        ptLOG_BH = getBugr_res("ptLOG_BH")
    End Function
    Public Function ptLOG_BUGSEARCH()
        ptLOG_BUGSEARCH = getBugr_res("ptLOG_BUGSEARCH")
    End Function
    Public Function ptSchKeyDesc()
        ptSchKeyDesc = getBugr_res("ptSchKeyDesc")
    End Function
    Public Function ptBugrlistDesc()
        ptBugrlistDesc = getBugr_res("ptBugrlistDesc")
    End Function
    Public Function ptBugrTaskDesc()
        ptBugrTaskDesc = getBugr_res("ptBugrTaskDesc")
    End Function
    Public Function ptBugrTaskADD()
        ptBugrTaskADD = getBugr_res("ptBugrTaskADD")
    End Function
    Public Function ptBugrTask2ADD()
        ptBugrTask2ADD = getBugr_res("ptBugrTask2ADD")
    End Function
    Public Function ptBUGR_TEST_TIME()
        ptBUGR_TEST_TIME = getBugr_res("ptBUGR_TEST_TIME")
    End Function
    Public Function ptBUGR_STYLE()
        ' bugrcausestyle carries this label in the debug, edit and retest forms.
        ptBUGR_STYLE = getBugr_res("ptBUGR_STYLE")
    End Function
    Public Function ptBUGR_STYLE_UNKNOWN()
        ptBUGR_STYLE_UNKNOWN = getBugr_res("ptBUGR_STYLE_UNKNOWN")
    End Function
    Public Function ptBUGR_REQR_CONVERT()
        ptBUGR_REQR_CONVERT = getBugr_res("ptBUGR_REQR_CONVERT")
    End Function
    Public Function ptCONVERT_MSG()
        ptCONVERT_MSG = getBugr_res("ptCONVERT_MSG")
    End Function
    Public Function ptLOG_CADD()
        ptLOG_CADD = getBugr_res("ptLOG_CADD")
    End Function
    Public Function ptSpecialReqr()
        ptSpecialReqr = getBugr_res("ptSpecialReqr")
    End Function
    Public Function ptALLBROW_BUGRR_MSG()
        ptALLBROW_BUGRR_MSG = getBugr_res("ptALLBROW_BUGRR_MSG")
    End Function
    Public Function ptALLBROW_BUGRT_MSG()
        ptALLBROW_BUGRT_MSG = getBugr_res("ptALLBROW_BUGRT_MSG")
    End Function
    Public Function ptBUGR_REVISE_MEMO()
        ptBUGR_REVISE_MEMO = getBugr_res("ptBUGR_REVISE_MEMO")
    End Function
    Public Function ptBugCustID()
        ptBugCustID = getBugr_res("ptBugCustID")
    End Function
    Public Function ptBugCHKRID()
        ' ptBugCustID and ptBugCHKRID read keys that are distinct strings from ptBUGR_CUSTID and
        ' ptBUGR_CHKRID above. Each getter reads only the exact string it passes.
        ptBugCHKRID = getBugr_res("ptBugCHKRID")
    End Function
End Class
