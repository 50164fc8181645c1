' Configures the checklist edit, test-report and workflow forms by filling two shared helper
' objects, and supplies resource strings from the chkr_res set. Each init method calls WEInit on
' editlib, resets an array to the exact number of entries it then appends, and adds edit actions
' and form controls. An edit action gives an action group, an action code and the fields that
' action handles. A form control gives a field, hook, type, label, size, style and starting value.
' Each init method then calls WKSInit on WorkflowLibrary and appends transition rows naming the
' current state, an action code and the next state, so the two tables meet through shared codes
' such as C_N_Y or W_P_N. All other functions are one-line lookups through getchkr_res.
Imports seldenix.common.utils


Partial Public Class CheckFormSetup
    Inherits ProjectParamsPage

    ''' <summary>
    ''' Shared by the three init methods: each calls WEInit on this one instance and then resets and
    ''' appends its own actions and controls, so its contents come from whichever init method ran on
    ''' this page object.
    ''' </summary>
    Public editlib As New common.EditPage
    ''' <summary>
    ''' Transition table shared the same way: each init method calls WKSInit and
    ''' WKSResetActionsArray on it before adding rows, and the action codes in those rows are the
    ''' codes keyed in editlib's action list.
    ''' </summary>
    Public WorkflowLibrary As New common.WorkflowPage

    ''' <summary>
    ''' Builds the checklist item form: 16 edit actions, 26 named controls plus the project's
    ''' user-defined ones, and 24 transition rows. The parameters are untyped, so they arrive as
    ''' Object; sUguid becomes the starting user for the uguid, checkuguid and closeuguid controls.
    ''' The function never assigns its own name, so it returns Nothing and works only through
    ''' editlib and WorkflowLibrary.
    ''' </summary>
    Public Function chkr_edit_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot, ByRef oHost)
        ' WEInit runs before any reset or add call, with the project id, form name and path root;
        ' oHost is passed on by reference.
        editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
        ' 16 equals the number of WEAddAction calls that follow: the blank entry plus 15 coded
        ' actions. Keep this count in step when adding or removing an action.
        editlib.WEResetActionsArray(16)
        '		oActionsArray/oControlsArray + ACTION + STATE + FIELDS
        editlib.WEAddAction("", "", "")
        ' Codes have the form C_<from>_<to>, and the to-part always equals the next state in the
        ' matching transition rows; an empty from-part marks a first submit, so C__N stores a new
        ' item into N and C__Y into Y. Every angle-bracketed field here and below (<mtime>,
        ' <uguid>, <btime>, <checkuguid>, <checktime>, <closeuguid>, <closetime>) has a control
        ' whose starting value is sUguid, Now or the #time# token.
        editlib.WEAddAction("SUBMIT", "C__N", "fileguid,<mtime>,chkrcd,pguid,txt_chid,txt_reqrid,txt_bugid,<uguid>,<btime>,testtp,[weight],[chkroutline],[chkrtestdesc],chkrexpectation,[vguid],[mguid],[priority],[severity],projphase,testenv,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Same field set as C__N, only ordered differently: [chkroutline] follows chkrexpectation
        ' instead of [weight].
        editlib.WEAddAction("SUBMIT", "C__Y", "fileguid,<mtime>,chkrcd,pguid,txt_chid,txt_reqrid,txt_bugid,<uguid>,<btime>,testtp,[weight],[chkrtestdesc],chkrexpectation,[chkroutline],[vguid],[mguid],[priority],[severity],projphase,testenv,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Editing within state N names the content fields again but leaves out <uguid> and
        ' <btime>, so this action does not name the creator or creation time.
        editlib.WEAddAction("MODIFY", "C_N_N", "fileguid,<mtime>,chkrcd,pguid,txt_chid,txt_reqrid,txt_bugid,[chkrtestdesc],testtp,[weight],chkrexpectation,[chkroutline],[vguid],[mguid],[priority],[severity],projphase,testenv,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Confirmation fields only (checker, result, time) plus udf1 to udf8; C_V_Y below uses the
        ' identical list.
        editlib.WEAddAction("MODIFY", "C_N_W", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Besides the confirmation fields this lists priority, severity, phase, test type, weight
        ' and vguidchange; C_EDITP is the only other list that names vguidchange.
        editlib.WEAddAction("MODIFY", "C_N_Y", "fileguid,<mtime>,[priority],[severity],projphase,vguidchange,testtp,[weight],<checkuguid>,[checkresult],<checktime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Adds <closeuguid> and <closetime> to the confirmation fields; apart from C_EDITP this is
        ' the only action naming them.
        editlib.WEAddAction("MODIFY", "C_Y_O", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,<closeuguid>,<closetime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Moving from W to N names the content fields, but without pguid, testtp, <uguid> and
        ' <btime>.
        editlib.WEAddAction("MODIFY", "C_W_N", "fileguid,<mtime>,chkrcd,txt_chid,txt_reqrid,txt_bugid,[chkrtestdesc],[chkroutline],chkrexpectation,[vguid],[mguid],[priority],[severity],[weight],projphase,testenv,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Only testtp and the user-defined fields are named for the Y to V move.
        editlib.WEAddAction("MODIFY", "C_Y_V", "fileguid,<mtime>,testtp,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        editlib.WEAddAction("MODIFY", "C_V_Y", "fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Names [checkresult] and <checktime> but not <checkuguid>, unlike the other actions that
        ' record a check.
        editlib.WEAddAction("MODIFY", "C_N_Z", "fileguid,<mtime>,testtp,[checkresult],<checktime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Field list identical to C__N, including <uguid> and <btime>, so moving from Z back to N
        ' names the same fields as a first submit.
        editlib.WEAddAction("MODIFY", "C_Z_N", "fileguid,<mtime>,chkrcd,pguid,txt_chid,txt_reqrid,txt_bugid,<uguid>,<btime>,testtp,[weight],[chkroutline],[chkrtestdesc],chkrexpectation,[vguid],[mguid],[priority],[severity],projphase,testenv,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' Administrative edit naming nearly every column; the user and time fields (btime, uguid,
        ' checktime, closetime) appear bare here, while <mtime> keeps its brackets.
        editlib.WEAddAction("EDITP", "C_EDITP", "fileguid,<mtime>,btime,chkrcd,txt_chid,txt_reqrid,txt_bugid,[vguid],[mguid],projphase,testenv,[chkroutline],[chkrtestdesc],chkrexpectation,uguid,vguidchange,[priority],[severity],testtp,[weight],checkuguid,checkresult,checktime,workuguid,worktime,closeuguid,closetime,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8")
        ' CHANGESTATE, DELETE and UNLOCK pass an empty field list, so these three actions name no
        ' form fields.
        editlib.WEAddAction("CHANGESTATE", "C_CHANGE", "")
        editlib.WEAddAction("DELETE", "C_DELETE_D", "")
        editlib.WEAddAction("UNLOCK", "C_UNLOCK", "")

        '		oActionsArray/oControlsArray + FIELD + Hook +TYPE + DBTYPE + LABEL + TITLE + VALUE + MAXLENTH + ISBLANK + STYLE + CLASS + ISSPAN + ISCALC 
        editlib.WEResetControlsArray(34)
        ' 26 controls are added by name from here to the attachment control, eight fewer than the
        ' 34 passed to the reset; the action lists name udf1 to udf8, none of which is added by
        ' name. chkrcd is a CODEINPUT with size argument 13 here, whereas chkr_test_init defines
        ' it as a plain TEXT input sized 50.
        editlib.WEAddControl("chkrcd", "chkrcd", "CODEINPUT", ptObjChTp, "NVARCHAR", getRes("ptest_res", "ptALL_CD"), "13", True, "width:120px", "colspan=3")
        ' The state control takes ptObjChTp as its subtype here; the test form uses WORK and a
        ' label from bugr_res instead.
        editlib.WEAddControl("state", "state", "STATE", ptObjChTp, "NVARCHAR", getRes("chkr_res", "ptCHKR_CURSTATE"), "", False, "width:80px", "")

        ' getLastPCd() is evaluated once, when this method runs, and its result becomes the
        ' starting value in the 16th argument of this hidden field.
        editlib.WEAddControlExt("pguid", "pguid", "HIDDEN", "PROJ", "VARCHAR", getRes("ptest_res", "ptPROJ_NAME"), "", False, "width:120px", "", False, True, "", "", "", getLastPCd(), "")
        editlib.WEAddControlExt("projphase", "projphase", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptC_ProjPhase"), "", True, "width:120px", "", False, True, "", "PROJPHASE", "", "", "")
        ' INFO selects carry a list name in the 14th argument (PROJPHASE, PRIORITY, SEVERITY,
        ' prm_testtype) and a starting value in the 16th, so a new item starts at NORMAL priority
        ' and, on the next line, AVERAGE severity; projphase and testtp get no starting value.
        editlib.WEAddControlExt("priority", "priority", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptALL_PRIORITY"), "", True, "width:120px", "", False, True, "", "PRIORITY", "", "NORMAL", "")
        editlib.WEAddControlExt("severity", "severity", "SELECT", "INFO", "NVARCHAR", getRes("ptest_res", "ptALL_SEVERITY"), "", True, "width:120px", "", False, True, "", "SEVERITY", "", "AVERAGE", "")
        ' vguid and mguid use the shorter WEAddControl form, which has no starting-value argument;
        ' vguidchange further down uses the same PVER subtype as vguid.
        editlib.WEAddControl("vguid", "vguid", "SELECT", "PVER", "VARCHAR", getRes("ptest_res", "ptVER_VALID"), "", True, "width:120px", "")
        editlib.WEAddControl("mguid", "mguid", "SELECT", "PMOD", "VARCHAR", getRes("ptest_res", "ptMD_NAME"), "", True, "width:120px", "")
        editlib.WEAddControlExt("testenv", "testenv", "INPUT", "TEXT", "NVARCHAR", getRes("chkr_res", "ptCHKR_ENVI"), "", True, "width:323px", "colspan=3", False, True, "", "", "", "", "")
        editlib.WEAddControlExt("chkroutline", "chkroutline", "INPUT", "TEXT", "NVARCHAR", getRes("chkr_res", "ptCHKR_FUN_DESC"), "", False, "width:730px", "colspan=7", False, True, "", "", "", "", "")
        ' The multi-line MEDIT2 and MEDIT fields take size 65535 and a 730px width with colspan=7
        ' for a full row, while testenv above spans three cells at 323px.
        editlib.WEAddControlExt("chkrtestdesc", "chkrtestdesc", "UCONTROL", "MEDIT2", "NVARCHAR", getRes("chkr_res", "ptCHKR_OPERATION"), "65535", False, "width:730px;height:40px", "colspan=7", False, True, "", "", "", "", "")
        editlib.WEAddControlExt("chkrexpectation", "chkrexpectation", "UCONTROL", "MEDIT", "NVARCHAR", getRes("chkr_res", "ptCHKR_RESULT"), "65535", False, "width:730px;height:40px", "colspan=7", False, True, "", "", "", "", "")

        ' sUguid, the user passed in, is the starting creator; the same value seeds checkuguid and
        ' closeuguid below.
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_ADD_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' Now is evaluated when this method runs, so btime starts at the setup time as a date
        ' value, whereas mtime, checktime and closetime receive the literal text #time# in the
        ' same slot.
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("chkr_res", "ptCHKR_ADDDATE"), "", True, "width:120px", "", False, True, "", "", "", Now, "")

        ' Field name and hook differ here (txt_reqrid and reqrguid, next line txt_bugid and
        ' bugrguid); the action lists use the first argument. For these USELECT controls the 14th
        ' argument is a second width style rather than a list name.
        editlib.WEAddControlExt("txt_reqrid", "reqrguid", "USELECT", ptObjRhTp, "VARCHAR", getRes("chkr_res", "ptCHKR_PARENTDEMID"), "", True, "width:70px", "", False, True, "", "width:120px", "", "", "")
        editlib.WEAddControlExt("txt_bugid", "bugrguid", "USELECT", ptObjBgTp, "VARCHAR", getRes("chkr_res", "ptCHKR_PARENTBUGR"), "", True, "width:70px", "", False, True, "", "width:120px", "", "", "")

        editlib.WEAddControl("vguidchange", "vguidchange", "SELECT", "PVER", "VARCHAR", getRes("ptest_res", "ptCHANGEVER"), "", True, "width:120px", "")
        ' Options come from prm_testtype, named in the 14th argument like the INFO selects above.
        editlib.WEAddControlExt("testtp", "testtp", "SELECT", "INFO", "NVARCHAR", getRes("chkr_res", "ptCHKR_TYPE"), "", True, "width:120px", "", False, True, "", "prm_testtype", "", "", "")

        ' Size 200 and label pt_MEMO_CONF here, against 65535 and pt_MEMO_VALIDATION for
        ' checkresult in chkr_test_init.
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_CONF"), "200", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("closeuguid", "closeuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("ptest_res", "ptCloser"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' checktime and closetime start from the #time# token like mtime, not from Now.
        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("chkr_res", "ptDTCONF"), "", True, "width:120px", "", False, True, "", "", "", "#time#", "")
        editlib.WEAddControlExt("closetime", "closetime", "UCONTROL", "TIME", "DATE", getRes("ptest_res", "ptCloseTime"), "", True, "width:120px", "", False, True, "", "", "", "#time#", "")

        ' The only control whose 11th and 12th arguments are True, False where every other
        ' extended call passes False, True; it is an INT NUMBER input with size 100000 and 1 in
        ' both the 15th and 16th arguments.
        editlib.WEAddControlExt("weight", "weight", "INPUT", "NUMBER", "INT", getRes("reqr_res", "ptREQR_WEIGHT"), "100000", False, "width:120px", "", True, False, "", "", "1", "1", "")
        ' mtime has no label or style; every action with a non-empty field list names it as
        ' <mtime>.
        editlib.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", "", "", False, "", "", False, True, "", "", "", "#time#", "")
        ' The attachment field binds to hook attachfiles0 and passes the checklist object type
        ' ptObjChTp in the 14th argument; the test form passes ptObjBgTstTp there.
        editlib.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", getRes("chkr_res", "ptCHKR_ATTACH"), "", False, "", "colspan=7", False, True, "", ptObjChTp, "", "", "")
        ' Appended after all named controls, with the project id and the same object type as the
        ' attachment control.
        editlib.WEAddUDFControls(sPguid, ptObjChTp, False)

        '----------wks_actionsarray----------
        WorkflowLibrary.WKSInit(sPguid, sForm, sPathRoot)
        ' 24 equals the WKSAddAction rows below, counting the blank first row and the report and
        ' C_Y_T rows at the end.
        WorkflowLibrary.WKSResetActionsArray(24)
        ' oActionsArray/oControlsArray + ACTIONGRP + ACTION + STATE + MESSAGE + TITLE + CONDITION + HOOK + FIELD1 + FUNCTIONNAME 
        WorkflowLibrary.WKSAddAction("", "", "", "", "", "[project]", "chkr_cbrow", "", "", "")
        ' Row layout used throughout: group, current state, action code, next state, a message
        ' from infolist_res keyed CHKRACTION_ plus the code, then two comma lists paired by
        ' position, two more paired lists, and a final flag. Here [project] pairs with padmin,
        ' tadmin and chkr_caddnew in turn, then [project] with chkr_cconfirm; every row keeps each
        ' pair of lists the same length.
        WorkflowLibrary.WKSAddAction("SUBMIT", "", "C__N", "N", getRes("infolist_res", "CHKRACTION_C__N"), "[project],[project],[project]", "padmin,tadmin,chkr_caddnew", "[project]", "chkr_cconfirm", "")
        WorkflowLibrary.WKSAddAction("SUBMIT", "", "C__Y", "Y", getRes("infolist_res", "CHKRACTION_C__Y"), "[project]", "chkr_cconfirm", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "N", "C_N_N", "N", getRes("infolist_res", "CHKRACTION_C_N_N"), "chkr", "uguid", "[project]", "chkr_cconfirm", "")
        ' The trailing Y flag is set on only four rows of this table: here, W to N, V to O, and Z
        ' to N.
        WorkflowLibrary.WKSAddAction("MODIFY", "N", "C_N_Y", "Y", getRes("infolist_res", "CHKRACTION_C_N_Y"), "[project]", "chkr_cconfirm", "chkr", "uguid", "Y")
        ' Same code C_N_Y, but from state W; editlib has a single C_N_Y field list, shared by the
        ' rows for N, W and Z, so the current-state argument need not match the code's middle
        ' letter.
        WorkflowLibrary.WKSAddAction("MODIFY", "W", "C_N_Y", "Y", getRes("infolist_res", "CHKRACTION_C_N_Y"), "chkr", "checkuguid", "chkr", "uguid", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "N", "C_N_W", "W", getRes("infolist_res", "CHKRACTION_C_N_W"), "[project]", "chkr_cconfirm", "chkr", "uguid", "")
        ' Y back to W reuses C_N_W, whose field list is the confirmation set.
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_N_W", "W", getRes("infolist_res", "CHKRACTION_C_N_W"), "chkr", "checkuguid", "chkr", "uguid", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "W", "C_W_N", "N", getRes("infolist_res", "CHKRACTION_C_W_N"), "chkr", "uguid", "chkr", "checkuguid", "Y")
        ' Three condition pairs: chkr/checkuguid, [project]/padmin, [project]/tadmin; then two
        ' field pairs, chkr/uguid and chkr/checkuguid.
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "chkr,[project],[project]", "checkuguid,padmin,tadmin", "chkr,chkr", "uguid,checkuguid", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "V", "C_V_Y", "Y", getRes("infolist_res", "CHKRACTION_C_V_Y"), "[project],[project],chkr", "padmin,tadmin,uguid", "chkr", "checkuguid", "")
        ' From O back to Y reuses C_V_Y; its field pairs name both checkuguid and closeuguid.
        WorkflowLibrary.WKSAddAction("MODIFY", "O", "C_V_Y", "Y", getRes("infolist_res", "CHKRACTION_C_V_Y"), "[project],[project]", "padmin,tadmin", "chkr,chkr", "checkuguid,closeuguid", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_O", "O", getRes("infolist_res", "CHKRACTION_C_Y_O"), "[project],[project]", "padmin,tadmin", "chkr", "uguid", "")
        ' Four condition pairs, the last being [project]/chkr_cclose; the V to O move uses the
        ' same code C_Y_O as Y to O on the previous row.
        WorkflowLibrary.WKSAddAction("MODIFY", "V", "C_Y_O", "O", getRes("infolist_res", "CHKRACTION_C_Y_O"), "[project],[project],chkr,[project]", "padmin,tadmin,uguid,chkr_cclose", "chkr", "uguid", "Y")
        WorkflowLibrary.WKSAddAction("MODIFY", "N", "C_N_Z", "Z", getRes("infolist_res", "CHKRACTION_C_N_Z"), "[project]", "chkr_cconfirm", "chkr", "uguid", "")
        ' Z returns to N through C_Z_N, whose field list matches a first submit; its second pair
        ' lists are empty.
        WorkflowLibrary.WKSAddAction("MODIFY", "Z", "C_Z_N", "N", getRes("infolist_res", "CHKRACTION_C_Z_N"), "[project]", "chkr_cconfirm", "", "", "Y")
        ' From Z an item can also go to Y or W, reusing the N-state codes C_N_Y and C_N_W.
        WorkflowLibrary.WKSAddAction("MODIFY", "Z", "C_N_Y", "Y", getRes("infolist_res", "CHKRACTION_C_N_Y"), "chkr", "checkuguid", "chkr", "uguid", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "Z", "C_N_W", "W", getRes("infolist_res", "CHKRACTION_C_N_W"), "chkr", "checkuguid", "chkr", "uguid", "")

        ' Stateless rows: CHANGESTATE, EDITP, DELETE and UNLOCK leave current and next state
        ' empty, and their group and code match the corresponding edit actions.
        WorkflowLibrary.WKSAddAction("CHANGESTATE", "", "C_CHANGE", "", getRes("infolist_res", "CHKRACTION_C_CHANGE"), "[project]", "padmin", "", "", "")

        WorkflowLibrary.WKSAddAction("EDITP", "", "C_EDITP", "", getRes("infolist_res", "CHKRACTION_C_EDITP"), "[project],[project]", "padmin,chkr_ceditp", "", "", "")
        WorkflowLibrary.WKSAddAction("DELETE", "", "C_DELETE_D", "", getRes("infolist_res", "CHKRACTION_C_DELETE_D"), "[project]", "padmin", "", "", "")
        ' Three condition pairs; the field pairs name chkr with lockuguid and with pauseuguid.
        WorkflowLibrary.WKSAddAction("UNLOCK", "", "C_UNLOCK", "", getRes("infolist_res", "CHKRACTION_C_UNLOCK"), "[project],[project],[project]", "chkr_cconfirm,padmin,tadmin", "chkr,chkr", "lockuguid,pauseuguid", "")
        '			REPORT
        WorkflowLibrary.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", getRes("infolist_res", "REPORT_ACTION_W__P"), "", "", "prm_task", "testuguid", "")

        ' Y to T with every list empty; this move and the other Y, T and V moves are also
        ' registered in chkr_test_init and chkr_workflow_init.
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")

    End Function

    ''' <summary>
    ''' Builds the test-report form: 12 REPORT_ actions with W_ codes, 18 controls and 21 transition
    ''' rows over report states P, N, Y, W and Z, ending with the W__P entry and six moves among Y,
    ''' T and V. Like chkr_edit_init it returns Nothing and works only through the two shared
    ''' fields; sUguid seeds uguid and checkuguid.
    ''' </summary>
    Public Function chkr_test_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot, ByRef oHost)
        '			oActionsArray/oControlsArray + ACTION + STATE + FIELDS
        editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
        ' 12 equals the WEAddAction calls that follow, blank entry included.
        editlib.WEResetActionsArray(12)
        editlib.WEAddAction("", "", "")
        '			REPORT
        editlib.WEAddAction("REPORT_SUBMIT", "W_P_N", "fileguid,<mtime>,wguid,tguid,chkrguid,<uguid>,<btime>,[testresult],[isok]")
        ' P straight to Y: checkresult and isok appear without brackets here, and no <checkuguid>
        ' is named.
        editlib.WEAddAction("REPORT_SUBMIT", "W_P_Y", "fileguid,<mtime>,<uguid>,<btime>,[testresult],checkresult,isok,<checktime>")
        ' W_N_Z and W_Z_N name the same fields, so a report moving into or out of Z records the
        ' same set.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_Z", "fileguid,<mtime>,<checkuguid>,[testresult],<checktime>,isok")
        editlib.WEAddAction("REPORT_MODIFY", "W_Z_N", "fileguid,<mtime>,<checkuguid>,[testresult],<checktime>,isok")
        ' W_N_N and W_W_N share this list: only the test result and the pass flag besides the file
        ' and time fields.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_N", "fileguid,<mtime>,[testresult],[isok]")
        ' W_N_W and W_N_Y share this list, naming the checker, check result, isok and check time.
        editlib.WEAddAction("REPORT_MODIFY", "W_N_W", "fileguid,<mtime>,<checkuguid>,[checkresult],isok,<checktime>")
        editlib.WEAddAction("REPORT_MODIFY", "W_N_Y", "fileguid,<mtime>,<checkuguid>,[checkresult],isok,<checktime>")
        editlib.WEAddAction("REPORT_MODIFY", "W_W_N", "fileguid,<mtime>,[testresult],[isok]")
        editlib.WEAddAction("REPORT_DELETE", "W_DELETE_D", "")
        ' Administrative edit names btime, checktime, checkuguid and uguid bare, not in angle
        ' brackets.
        editlib.WEAddAction("REPORT_EDITP", "W_EDITP", "fileguid,<mtime>,btime,[testresult],checktime,checkuguid,checkresult,isok,uguid")
        editlib.WEAddAction("REPORT_UNLOCK", "W_UNLOCK", "")

        '			oActionsArray/oControlsArray + FIELD + Hook + TYPE + DBTYPE + LABEL + TITLE + VALUE + MAXLENTH + ISBLANK + STYLE + CLASS + ISSPAN + ISCALC 
        editlib.WEResetControlsArray(18)
        ' 18 controls follow, matching the reset size. chkrcd is a plain TEXT input sized 50 here
        ' rather than the CODEINPUT sized 13 of the edit form.
        editlib.WEAddControl("chkrcd", "chkrcd", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res", "ptALL_CD"), "50", False, "width:120px", "")
        editlib.WEAddControl("mguid", "mguid", "SELECT", "PMOD", "VARCHAR", getRes("ptest_res", "ptMD_NAME"), "", False, "width:120px", "")
        editlib.WEAddControl("vguid", "vguid", "SELECT", "PVER", "VARCHAR", getRes("ptest_res", "ptVER_VALID"), "", True, "width:120px", "")
        ' No starting value, unlike uguid below, which takes sUguid.
        editlib.WEAddControlExt("adduguid", "adduguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_ADD_MAN"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        editlib.WEAddControl("chkroutline", "chkroutline", "INPUT", "TEXT", "NVARCHAR", getRes("chkr_res", "ptCHKR_FUN_DESC"), "", True, "width:730px", "colspan=7")
        ' The tester is stored in uguid, labelled with key ptCHKR_TEST_MAN.
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_TEST_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' Now is captured when this method runs; mtime and checktime get the #time# text instead.
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("chkr_res", "ptDTTEST"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        editlib.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", "", "", False, "width:120px", "", False, True, "", "", "", "#time#", "")

        editlib.WEAddControl("testresult", "testresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("chkr_res", "ptTEST_RESULT"), "65535", False, "width:730px;height:90px", "colspan=7")
        ' Attachments for test reports pass ptObjBgTstTp where the edit form passes ptObjChTp.
        editlib.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", getRes("chkr_res", "ptCHKR_ATTACH"), "", False, "", "colspan=7", False, True, "", ptObjBgTstTp, "", "", "")

        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("chkr_res", "ptDTCONF"), "", False, "width:120px", "", False, True, "", "", "", "#time#", "")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        ' Size 65535 with label pt_MEMO_VALIDATION, where the edit form sizes checkresult at 200
        ' with pt_MEMO_CONF.
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_VALIDATION"), "65535", False, "width:730px;height:40px", "colspan=7")

        ' State control with subtype WORK, reading its label from bugr_res.
        editlib.WEAddControl("state", "state", "STATE", "WORK", "VARCHAR", getRes("bugr_res", "ptBUGR_CURSTATE"), "", False, "width:80px", "")
        ' Hidden identifier fields, each with True in the eighth argument and no label or style.
        editlib.WEAddControl("wguid", "wguid", "HIDDEN", "HIDE", "VARCHAR", "", "", True, "", "")
        editlib.WEAddControl("tguid", "tguid", "HIDDEN", "HIDE", "VARCHAR", "", "", True, "", "")
        editlib.WEAddControl("chkrguid", "chkrguid", "HIDDEN", "HIDE", "VARCHAR", "", "", True, "", "")

        ' The 14th argument carries PASS for this INFO select, and no starting value is given.
        editlib.WEAddControlExt("isok", "isok", "SELECT", "INFO", "VARCHAR", getRes("ptest_res", "ptPPRM_ISOK"), "", False, "width:120px", "", False, True, "", "PASS", "", "", "")
        '----------wks_actionsarray----------
        WorkflowLibrary.WKSInit(sPguid, sForm, sPathRoot)
        ' 21 equals the rows added below.
        WorkflowLibrary.WKSResetActionsArray(21)
        ' oActionsArray/oControlsArray + ACTIONGRP + ACTION + STATE + MESSAGE + TITLE + CONDITION + HOOK + FIELD1 + FUNCTIONNAME
        WorkflowLibrary.WKSAddAction("", "", "", "", "", "[project]", "chkr_cbrow", "", "", "")
        ' P to N: condition prm_task/testuguid, field pair prm_task/checkuguid; the report rows
        ' name prm_task where the checklist rows name chkr.
        WorkflowLibrary.WKSAddAction("REPORT_SUBMIT", "P", "W_P_N", "N", getRes("infolist_res", "REPORT_ACTION_W_P_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        WorkflowLibrary.WKSAddAction("REPORT_SUBMIT", "P", "W_P_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_P_Y"), "prm_task", "checkuguid", "", "", "")
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "N", "W_N_N", "N", getRes("infolist_res", "REPORT_ACTION_W_N_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "N", "W_N_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_N_Y"), "prm_task", "checkuguid", "", "", "")
        ' W to Y reuses W_N_Y, and Y to W two rows down reuses W_N_W, just as the checklist table
        ' reuses its C_N_ codes.
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "W", "W_N_Y", "Y", getRes("infolist_res", "REPORT_ACTION_W_N_Y"), "prm_task", "checkuguid", "", "", "")
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "N", "W_N_W", "W", getRes("infolist_res", "REPORT_ACTION_W_N_W"), "prm_task", "checkuguid", "prm_task", "testuguid", "")
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "Y", "W_N_W", "W", getRes("infolist_res", "REPORT_ACTION_W_N_W"), "prm_task", "checkuguid", "prm_task", "testuguid", "")
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "W", "W_W_N", "N", getRes("infolist_res", "REPORT_ACTION_W_W_N"), "prm_task", "testuguid", "prm_task", "checkuguid", "")

        ' N to Z and back, each guarded only by prm_task/checkuguid.
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "N", "W_N_Z", "Z", getRes("infolist_res", "REPORT_ACTION_W_N_Z"), "prm_task", "checkuguid", "", "", "")
        WorkflowLibrary.WKSAddAction("REPORT_MODIFY", "Z", "W_Z_N", "N", getRes("infolist_res", "REPORT_ACTION_W_Z_N"), "prm_task", "checkuguid", "", "", "")

        ' Stateless report rows: EDITP and DELETE pair [project] with padmin only, UNLOCK pairs it
        ' with padmin and tadmin.
        WorkflowLibrary.WKSAddAction("REPORT_EDITP", "", "W_EDITP", "", getRes("infolist_res", "REPORT_ACTION_W_EDITP"), "[project]", "padmin", "", "", "")
        ' Field pairs name chkr_result with lockuguid and pauseuguid, where the checklist UNLOCK
        ' row names chkr.
        WorkflowLibrary.WKSAddAction("REPORT_UNLOCK", "", "W_UNLOCK", "", getRes("infolist_res", "REPORT_ACTION_W_UNLOCK"), "[project],[project]", "padmin,tadmin", "chkr_result,chkr_result", "lockuguid,pauseuguid", "")
        WorkflowLibrary.WKSAddAction("REPORT_DELETE", "", "W_DELETE_D", "", getRes("infolist_res", "REPORT_ACTION_W_DELETE_D"), "[project]", "padmin", "", "", "")

        ' W__P here has an empty message and the [project]/chkr_cconfirm condition, unlike the
        ' W__P row in chkr_edit_init; chkr_workflow_init repeats this row exactly.
        WorkflowLibrary.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", "", "[project]", "chkr_cconfirm", "prm_task", "testuguid", "")

        ' Six moves among Y, T and V, none with conditions: Y to T, Y to V, T to Y, T to V, V to
        ' Y, V to T. Codes are reused across states, for example T to V uses C_Y_V and V to T uses
        ' C_Y_T; chkr_workflow_init registers the same six rows.
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "T", "C_T_Y", "Y", getRes("infolist_res", "CHKRACTION_C_T_Y"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "T", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "V", "C_V_Y", "Y", getRes("infolist_res", "CHKRACTION_C_V_Y"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "V", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")

    End Function

    ''' <summary>
    ''' Builds a reduced form: eight controls and seven transition rows, with no WEResetActionsArray
    ''' or WEAddAction call, so it sets up no edit actions of its own. Returns Nothing like the
    ''' other init methods.
    ''' </summary>
    Public Function chkr_workflow_init(ByVal sPguid, ByVal sUguid, ByVal sForm, ByVal sPathRoot, ByRef oHost)
        '			oActionsArray/oControlsArray + ACTION + STATE + FIELDS

        editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
        ' 8 equals the controls added below.
        editlib.WEResetControlsArray(8)
        '			oActionsArray/oControlsArray + FIELD + Hook +TYPE + DBTYPE + LABEL + TITLE + VALUE + MAXLENTH + ISBLANK + STYLE + CLASS + ISSPAN + ISCALC 
        editlib.WEAddControlExt("chkroutline", "chkroutline", "INPUT", "TEXT", "NVARCHAR", getRes("chkr_res", "ptCHKR_FUN_DESC"), "", True, "width:730px", "colspan=7", False, True, "", "", "", "", "")

        ' The seven controls from here match their chkr_edit_init definitions argument for
        ' argument, so a change to one there needs the same change here to keep the forms alike.
        editlib.WEAddControlExt("chkrtestdesc", "chkrtestdesc", "UCONTROL", "MEDIT2", "NVARCHAR", getRes("chkr_res", "ptCHKR_OPERATION"), "65535", False, "width:730px;height:40px", "colspan=7", False, True, "", "", "", "", "")
        editlib.WEAddControlExt("chkrexpectation", "chkrexpectation", "UCONTROL", "MEDIT", "NVARCHAR", getRes("chkr_res", "ptCHKR_RESULT"), "65535", False, "width:730px;height:40px", "colspan=7", False, True, "", "", "", "", "")
        editlib.WEAddControlExt("uguid", "uguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_ADD_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", getRes("chkr_res", "ptCHKR_ADDDATE"), "", True, "width:120px", "", False, True, "", "", "", Now, "")
        editlib.WEAddControl("checkresult", "checkresult", "UCONTROL", "MEDIT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_CONF"), "200", False, "width:730px;height:40px", "colspan=7")
        editlib.WEAddControlExt("checkuguid", "checkuguid", "SELECT", "MSGPMEM", "VARCHAR", getRes("chkr_res", "ptCHKR_CONF_MAN"), "", False, "width:120px", "", False, True, "", "", "", sUguid, "")
        editlib.WEAddControlExt("checktime", "checktime", "UCONTROL", "TIME", "DATE", getRes("chkr_res", "ptDTCONF"), "", True, "width:120px", "", False, True, "", "", "", "#time#", "")
        '----------wks_actionsarray----------
        WorkflowLibrary.WKSInit(sPguid, sForm, sPathRoot)
        ' 7 equals the rows below: the W__P entry and the six Y, T, V moves, all identical to the
        ' closing rows of chkr_test_init.
        WorkflowLibrary.WKSResetActionsArray(7)
        ' oActionsArray/oControlsArray + ACTIONGRP + ACTION + STATE + MESSAGE + TITLE + CONDITION + HOOK + FIELD1 + FUNCTIONNAME
        WorkflowLibrary.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", "", "[project]", "chkr_cconfirm", "prm_task", "testuguid", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "Y", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "T", "C_T_Y", "Y", getRes("infolist_res", "CHKRACTION_C_T_Y"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "T", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "V", "C_V_Y", "Y", getRes("infolist_res", "CHKRACTION_C_V_Y"), "", "", "", "", "")
        WorkflowLibrary.WKSAddAction("MODIFY", "V", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")

    End Function
    ''' <summary>
    ''' Fixes the resource set to chkr_res and returns getRes's result for sCode; having no As
    ''' clause, it and every accessor below return Object.
    ''' </summary>
    Public Function getchkr_res(ByVal sCode)
        getchkr_res = getRes("chkr_res", sCode)
    End Function
    ''' <summary>
    ''' Every accessor from here to the end of the class passes a string literal equal to its own
    ''' name to getchkr_res, so each reads the chkr_res set, and renaming a function leaves its key,
    ''' and so its text, unchanged.
    ''' </summary>
    Public Function ptTEST_TITLE()
        ptTEST_TITLE = getchkr_res("ptTEST_TITLE")
    End Function
    Public Function ptCHKR_TITLE()
        ptCHKR_TITLE = getchkr_res("ptCHKR_TITLE")
    End Function

    ''' <summary>
    ''' Reads ptBUGR_TITLE from chkr_res, not from bugr_res, which the test form's state label uses;
    ''' the fixed argument in getchkr_res, not the key prefix, selects the set.
    ''' </summary>
    Public Function ptBUGR_TITLE()
        ptBUGR_TITLE = getchkr_res("ptBUGR_TITLE")
    End Function
    Public Function ptCHKR_FUN()
        ptCHKR_FUN = getchkr_res("ptCHKR_FUN")
    End Function
    Public Function ptCHKR_MYTASK()
        ptCHKR_MYTASK = getchkr_res("ptCHKR_MYTASK")
    End Function
    Public Function ptCHKR_GUIDE()
        ptCHKR_GUIDE = getchkr_res("ptCHKR_GUIDE")
    End Function

    Public Function ptCHKR_ADD()
        ptCHKR_ADD = getchkr_res("ptCHKR_ADD")
    End Function

    Public Function ptCHKR_CONF()
        ptCHKR_CONF = getchkr_res("ptCHKR_CONF")
    End Function
    Public Function ptCHKR_TEST()
        ptCHKR_TEST = getchkr_res("ptCHKR_TEST")
    End Function

    Public Function ptCHKR_TEST_CONF()
        ptCHKR_TEST_CONF = getchkr_res("ptCHKR_TEST_CONF")
    End Function

    Public Function ptSearch()
        ptSearch = getchkr_res("ptSearch")
    End Function

    Public Function ptReport()
        ptReport = getchkr_res("ptReport")
    End Function

    Public Function ptClickEnt()
        ptClickEnt = getchkr_res("ptClickEnt")
    End Function
    Public Function ptCHKR_AddToWork()
        ptCHKR_AddToWork = getchkr_res("ptCHKR_AddToWork")
    End Function
    ''' <summary>
    ''' Like every accessor here, this calls getRes again on each use; the class keeps no copy of
    ''' the text.
    ''' </summary>
    Public Function ptMsgProjTips_1()
        ptMsgProjTips_1 = getchkr_res("ptMsgProjTips_1")
    End Function
    Public Function ptMsgProjTips_2()
        ptMsgProjTips_2 = getchkr_res("ptMsgProjTips_2")
    End Function
    Public Function ptMsgViewDetail()
        ptMsgViewDetail = getchkr_res("ptMsgViewDetail")
    End Function
    Public Function ptMsgFillSTEST()
        ptMsgFillSTEST = getchkr_res("ptMsgFillSTEST")
    End Function
    Public Function ptMsgFillBUG()
        ptMsgFillBUG = getchkr_res("ptMsgFillBUG")
    End Function
    Public Function ptMsgFillTEST()
        ptMsgFillTEST = getchkr_res("ptMsgFillTEST")
    End Function
    Public Function ptCHKR_GUIDEDESC()
        ptCHKR_GUIDEDESC = getchkr_res("ptCHKR_GUIDEDESC")
    End Function
    Public Function ptCHKR_ADDDESC()
        ptCHKR_ADDDESC = getchkr_res("ptCHKR_ADDDESC")
    End Function
    Public Function ptCHKR_GUIDETIP()
        ptCHKR_GUIDETIP = getchkr_res("ptCHKR_GUIDETIP")
    End Function
    Public Function ptManage_TITLE()
        ptManage_TITLE = getchkr_res("ptManage_TITLE")
    End Function
    Public Function ptADD_TITLE()
        ptADD_TITLE = getchkr_res("ptADD_TITLE")
    End Function
    Public Function ptEDIT_TITLE()
        ptEDIT_TITLE = getchkr_res("ptEDIT_TITLE")
    End Function
    Public Function ptADDCONF_TITLE()
        ptADDCONF_TITLE = getchkr_res("ptADDCONF_TITLE")
    End Function
    Public Function ptCHKR_TESTFLOW()
        ptCHKR_TESTFLOW = getchkr_res("ptCHKR_TESTFLOW")
    End Function
    Public Function ptREQR_RELATECHKR()
        ptREQR_RELATECHKR = getchkr_res("ptREQR_RELATECHKR")
    End Function

    ''' <summary>
    ''' The init methods above never call these accessors; their labels go to getRes directly.
    ''' </summary>
    Public Function ptTEST_PAGETITLE()
        ptTEST_PAGETITLE = getchkr_res("ptTEST_PAGETITLE")
    End Function
    Public Function ptTEST_CONFTITLE()
        ptTEST_CONFTITLE = getchkr_res("ptTEST_CONFTITLE")
    End Function
    Public Function ptTEST_SEARCH3TITLE()
        ptTEST_SEARCH3TITLE = getchkr_res("ptTEST_SEARCH3TITLE")
    End Function
    Public Function ptTEST_SEARCH0TITLE()
        ptTEST_SEARCH0TITLE = getchkr_res("ptTEST_SEARCH0TITLE")
    End Function
    Public Function ptTEST_SEARCHTITLE()
        ptTEST_SEARCHTITLE = getchkr_res("ptTEST_SEARCHTITLE")
    End Function
    Public Function ptCHKR_SEARCHTITLE()
        ptCHKR_SEARCHTITLE = getchkr_res("ptCHKR_SEARCHTITLE")
    End Function
    Public Function ptCHKR_REPORT()
        ptCHKR_REPORT = getchkr_res("ptCHKR_REPORT")
    End Function
    Public Function ptCHKR_DETAIL()
        ptCHKR_DETAIL = getchkr_res("ptCHKR_DETAIL")
    End Function
    Public Function ptCHKRPASS_TITLE()
        ptCHKRPASS_TITLE = getchkr_res("ptCHKRPASS_TITLE")
    End Function
    Public Function ptCHKRNOPASS_TITLE()
        ptCHKRNOPASS_TITLE = getchkr_res("ptCHKRNOPASS_TITLE")
    End Function
    Public Function ptTestPASS_TITLE()
        ptTestPASS_TITLE = getchkr_res("ptTestPASS_TITLE")
    End Function
    Public Function ptTestNOPASS_TITLE()
        ptTestNOPASS_TITLE = getchkr_res("ptTestNOPASS_TITLE")
    End Function

    Public Function ptIID()
        ptIID = getchkr_res("ptIID")
    End Function
    Public Function ptCHKR_CODE()
        ptCHKR_CODE = getchkr_res("ptCHKR_CODE")
    End Function

    Public Function ptIID_DESC()
        ptIID_DESC = getchkr_res("ptIID_DESC")
    End Function
    Public Function ptCHKR_PRE_MAN()
        ptCHKR_PRE_MAN = getchkr_res("ptCHKR_PRE_MAN")
    End Function

    ''' <summary>
    ''' Same set and key as the uguid control label in chkr_edit_init and chkr_workflow_init, so
    ''' both give the same text.
    ''' </summary>
    Public Function ptCHKR_ADD_MAN()
        ptCHKR_ADD_MAN = getchkr_res("ptCHKR_ADD_MAN")
    End Function
    ''' <summary>
    ''' Same lookup as the uguid label in chkr_test_init.
    ''' </summary>
    Public Function ptCHKR_TEST_MAN()
        ptCHKR_TEST_MAN = getchkr_res("ptCHKR_TEST_MAN")
    End Function
    Public Function ptCHKR_ACT_MAN()
        ptCHKR_ACT_MAN = getchkr_res("ptCHKR_ACT_MAN")
    End Function
    ''' <summary>
    ''' Same lookup as the checkuguid label in all three init methods.
    ''' </summary>
    Public Function ptCHKR_CONF_MAN()
        ptCHKR_CONF_MAN = getchkr_res("ptCHKR_CONF_MAN")
    End Function
    Public Function ptCHKR_QUERY()
        ptCHKR_QUERY = getchkr_res("ptCHKR_QUERY")
    End Function
    Public Function ptCHKR_TEST_QUERY()
        ptCHKR_TEST_QUERY = getchkr_res("ptCHKR_TEST_QUERY")
    End Function
    Public Function ptCHKR_TEST_REPORT()
        ptCHKR_TEST_REPORT = getchkr_res("ptCHKR_TEST_REPORT")
    End Function
    Public Function ptCHKR_NOPASS()
        ptCHKR_NOPASS = getchkr_res("ptCHKR_NOPASS")
    End Function
    Public Function ptCHKR_NOCHECK()
        ptCHKR_NOCHECK = getchkr_res("ptCHKR_NOCHECK")
    End Function
    Public Function ptCHKR_NODEAL()
        ptCHKR_NODEAL = getchkr_res("ptCHKR_NODEAL")
    End Function
    Public Function ptCHKR_DEALED()
        ptCHKR_DEALED = getchkr_res("ptCHKR_DEALED")
    End Function
    ''' <summary>
    ''' These ptALL_ keys come from chkr_res, while chkr_edit_init reads ptALL_CD, ptALL_PRIORITY
    ''' and ptALL_SEVERITY from ptest_res, so keys sharing a prefix can sit in either set.
    ''' </summary>
    Public Function ptALL_ADD_MAN()
        ptALL_ADD_MAN = getchkr_res("ptALL_ADD_MAN")
    End Function

    Public Function ptALL_TEST_MAN()
        ptALL_TEST_MAN = getchkr_res("ptALL_TEST_MAN")
    End Function
    Public Function ptALL_ACT_MAN()
        ptALL_ACT_MAN = getchkr_res("ptALL_ACT_MAN")
    End Function
    Public Function ptALL_CONF_MAN()
        ptALL_CONF_MAN = getchkr_res("ptALL_CONF_MAN")
    End Function
    Public Function ptCHKR_BUGID()
        ptCHKR_BUGID = getchkr_res("ptCHKR_BUGID")
    End Function

    Public Function ptCHKR_DEMID()
        ptCHKR_DEMID = getchkr_res("ptCHKR_DEMID")
    End Function
    Public Function ptCHKR_SCHBUGID()
        ptCHKR_SCHBUGID = getchkr_res("ptCHKR_SCHBUGID")
    End Function
    ''' <summary>
    ''' Same lookup as the testtp control label in chkr_edit_init.
    ''' </summary>
    Public Function ptCHKR_TYPE()
        ptCHKR_TYPE = getchkr_res("ptCHKR_TYPE")
    End Function
    Public Function ptCHKR_STEP()
        ptCHKR_STEP = getchkr_res("ptCHKR_STEP")
    End Function
    ''' <summary>
    ''' Same lookup as the testenv control label.
    ''' </summary>
    Public Function ptCHKR_ENVI()
        ptCHKR_ENVI = getchkr_res("ptCHKR_ENVI")
    End Function
    ''' <summary>
    ''' Same lookup as the chkroutline label in all three init methods.
    ''' </summary>
    Public Function ptCHKR_FUN_DESC()
        ptCHKR_FUN_DESC = getchkr_res("ptCHKR_FUN_DESC")
    End Function
    ''' <summary>
    ''' This and the next accessor match the labels of chkrtestdesc and chkrexpectation.
    ''' </summary>
    Public Function ptCHKR_OPERATION()
        ptCHKR_OPERATION = getchkr_res("ptCHKR_OPERATION")
    End Function
    Public Function ptCHKR_RESULT()
        ptCHKR_RESULT = getchkr_res("ptCHKR_RESULT")
    End Function
    ''' <summary>
    ''' Same lookup as the attachment label in both the edit and the test form.
    ''' </summary>
    Public Function ptCHKR_ATTACH()
        ptCHKR_ATTACH = getchkr_res("ptCHKR_ATTACH")
    End Function
    Public Function ptSEL_ALL()
        ptSEL_ALL = getchkr_res("ptSEL_ALL")
    End Function
    Public Function ptSEL()
        ptSEL = getchkr_res("ptSEL")
    End Function
    Public Function ptCHKR_CONFTITLE()
        ptCHKR_CONFTITLE = getchkr_res("ptCHKR_CONFTITLE")
    End Function
    Public Function ptBTN_UPDSTATE()
        ptBTN_UPDSTATE = getchkr_res("ptBTN_UPDSTATE")
    End Function
    Public Function ptBTN_HISTORY()
        ptBTN_HISTORY = getchkr_res("ptBTN_HISTORY")
    End Function
    Public Function ptBTN_VIEWBUG()
        ptBTN_VIEWBUG = getchkr_res("ptBTN_VIEWBUG")
    End Function
    Public Function ptBTN_UPLOADOVER()
        ptBTN_UPLOADOVER = getchkr_res("ptBTN_UPLOADOVER")
    End Function
    Public Function ptAttachName()
        ptAttachName = getchkr_res("ptAttachName")
    End Function
    Public Function ptAttachFiles()
        ptAttachFiles = getchkr_res("ptAttachFiles")
    End Function
    Public Function ptTESTITEM()
        ptTESTITEM = getchkr_res("ptTESTITEM")
    End Function
    ''' <summary>
    ''' Same lookup as the testresult control label in chkr_test_init.
    ''' </summary>
    Public Function ptTEST_RESULT()
        ptTEST_RESULT = getchkr_res("ptTEST_RESULT")
    End Function
    Public Function ptCONF_RESULT()
        ptCONF_RESULT = getchkr_res("ptCONF_RESULT")
    End Function
    Public Function ptTESTBUG()
        ptTESTBUG = getchkr_res("ptTESTBUG")
    End Function
    Public Function ptTESTCHKR()
        ptTESTCHKR = getchkr_res("ptTESTCHKR")
    End Function

    Public Function ptTESTPASS()
        ptTESTPASS = getchkr_res("ptTESTPASS")
    End Function

    Public Function ptMEMO2()
        ptMEMO2 = getchkr_res("ptMEMO2")
    End Function
    Public Function ptNOPASSMEMO()
        ptNOPASSMEMO = getchkr_res("ptNOPASSMEMO")
    End Function
    Public Function ptDESC()
        ptDESC = getchkr_res("ptDESC")
    End Function
    Public Function ptDTSTART()
        ptDTSTART = getchkr_res("ptDTSTART")
    End Function
    Public Function ptDTEND()
        ptDTEND = getchkr_res("ptDTEND")
    End Function
    Public Function ptDTINSERT()
        ptDTINSERT = getchkr_res("ptDTINSERT")
    End Function
    ''' <summary>
    ''' Same lookup as the btime label in chkr_edit_init and chkr_workflow_init.
    ''' </summary>
    Public Function ptCHKR_ADDDATE()
        ptCHKR_ADDDATE = getchkr_res("ptCHKR_ADDDATE")
    End Function
    ''' <summary>
    ''' Same lookup as the checktime label in all three init methods.
    ''' </summary>
    Public Function ptDTCONF()
        ptDTCONF = getchkr_res("ptDTCONF")
    End Function

    ''' <summary>
    ''' Same lookup as the btime label in chkr_test_init.
    ''' </summary>
    Public Function ptDTTEST()
        ptDTTEST = getchkr_res("ptDTTEST")
    End Function

    Public Function ptDTACT()
        ptDTACT = getchkr_res("ptDTACT")
    End Function

    Public Function ptORDER()
        ptORDER = getchkr_res("ptORDER")
    End Function
    Public Function ptLANGUAGE()
        ptLANGUAGE = getchkr_res("ptLANGUAGE")
    End Function
    Public Function ptCHKR_STATE()
        ptCHKR_STATE = getchkr_res("ptCHKR_STATE")
    End Function
    ''' <summary>
    ''' Same lookup as the state label in chkr_edit_init; the test form's state label reads
    ''' ptBUGR_CURSTATE from bugr_res instead.
    ''' </summary>
    Public Function ptCHKR_CURSTATE()
        ptCHKR_CURSTATE = getchkr_res("ptCHKR_CURSTATE")
    End Function
    Public Function ptCHKR_CHAGESTATE()
        ptCHKR_CHAGESTATE = getchkr_res("ptCHKR_CHAGESTATE")
    End Function
    Public Function ptHIS_ACT()
        ptHIS_ACT = getchkr_res("ptHIS_ACT")
    End Function

    Public Function ptCHKR_ADDMORE()
        ptCHKR_ADDMORE = getchkr_res("ptCHKR_ADDMORE")
    End Function
    Public Function ptTEST_SHOW()
        ptTEST_SHOW = getchkr_res("ptTEST_SHOW")
    End Function
    Public Function ptSCHWord()
        ptSCHWord = getchkr_res("ptSCHWord")
    End Function
    ''' <summary>
    ''' Log message keys are separate literals, so adding one needs another accessor of this shape.
    ''' </summary>
    Public Function ptLOG_CADD()
        ptLOG_CADD = getchkr_res("ptLOG_CADD")
    End Function
    Public Function ptLOG_CEDIT()
        ptLOG_CEDIT = getchkr_res("ptLOG_CEDIT")
    End Function
    Public Function ptLOG_CDEL()
        ptLOG_CDEL = getchkr_res("ptLOG_CDEL")
    End Function
    Public Function ptLOG_C2()
        ptLOG_C2 = getchkr_res("ptLOG_C2")
    End Function
    Public Function ptLOG_C3()
        ptLOG_C3 = getchkr_res("ptLOG_C3")
    End Function
    Public Function ptLOG_C4()
        ptLOG_C4 = getchkr_res("ptLOG_C4")
    End Function
    Public Function ptLOG_C42()
        ptLOG_C42 = getchkr_res("ptLOG_C42")
    End Function
    Public Function ptLOG_C5()
        ptLOG_C5 = getchkr_res("ptLOG_C5")
    End Function

    Public Function ptLOG_C6()
        ptLOG_C6 = getchkr_res("ptLOG_C6")
    End Function
    Public Function ptLOG_C7()
        ptLOG_C7 = getchkr_res("ptLOG_C7")
    End Function
    Public Function ptLOG_C8()
        ptLOG_C8 = getchkr_res("ptLOG_C8")
    End Function

    Public Function ptLOG_C9()
        ptLOG_C9 = getchkr_res("ptLOG_C9")
    End Function
    Public Function ptLOG_C10()
        ptLOG_C10 = getchkr_res("ptLOG_C10")
    End Function
    Public Function ptLOG_C11()
        ptLOG_C11 = getchkr_res("ptLOG_C11")
    End Function
    Public Function ptLOG_C12()
        ptLOG_C12 = getchkr_res("ptLOG_C12")
    End Function


    Public Function ptLOG_CA()
        ptLOG_CA = getchkr_res("ptLOG_CA")
    End Function
    Public Function ptLOG_CC()
        ptLOG_CC = getchkr_res("ptLOG_CC")
    End Function

    Public Function ptLOG_CG()
        ptLOG_CG = getchkr_res("ptLOG_CG")
    End Function

    ''' <summary>
    ''' File-related log keys follow the same one-key-per-accessor rule.
    ''' </summary>
    Public Function ptLOG_CHFILELIST()
        ptLOG_CHFILELIST = getchkr_res("ptLOG_CHFILELIST")
    End Function

    Public Function ptLOG_CHFILEUPLOAD()
        ptLOG_CHFILEUPLOAD = getchkr_res("ptLOG_CHFILEUPLOAD")
    End Function

    Public Function ptLOG_CHFILEDEL()
        ptLOG_CHFILEDEL = getchkr_res("ptLOG_CHFILEDEL")
    End Function

    Public Function ptLOG_CHSEARCH()
        ptLOG_CHSEARCH = getchkr_res("ptLOG_CHSEARCH")
    End Function


    ''' <summary>
    ''' The last lookups in the class; like the rest, each returns whatever getRes gives for its
    ''' key.
    ''' </summary>
    Public Function ptSchKeyDesc()
        ptSchKeyDesc = getchkr_res("ptSchKeyDesc")
    End Function

    Public Function ptChkrlistDesc()
        ptChkrlistDesc = getchkr_res("ptChkrlistDesc")
    End Function
    Public Function ptChkrTaskDesc()
        ptChkrTaskDesc = getchkr_res("ptChkrTaskDesc")
    End Function
    Public Function ptLinkView()
        ptLinkView = getchkr_res("ptLinkView")
    End Function

    Public Function ptLinkSendMsg()
        ptLinkSendMsg = getchkr_res("ptLinkSendMsg")
    End Function

    Public Function ptBELONGTOTASK()
        ptBELONGTOTASK = getchkr_res("ptBELONGTOTASK")
    End Function
    Public Function ptALLBROW_CHKR_MSG()
        ptALLBROW_CHKR_MSG = getchkr_res("ptALLBROW_CHKR_MSG")
    End Function
    Public Function ptCHKR_SCHREQRID()
        ptCHKR_SCHREQRID = getchkr_res("ptCHKR_SCHREQRID")
    End Function

End Class
