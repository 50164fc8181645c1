' Defines the forms and workflow tables for requirement records and their review reports, then
' provides a long run of localized text lookups. Each of the three init methods fills the shared
' editlib object with action entries (a group, a code and a comma-separated field list) and
' control definitions, then fills WorkspaceLibrary with transition entries keyed by from-state,
' code and to-state. Every init follows the same order: initialize the library, reset its array to
' the exact number of entries that follow, then add them. The remaining functions each return one
' string from the reqr_res resource set through getreqr_res.
Imports System.Math
Imports seldenix.common
Imports System.Web

''' <summary>
''' Inherits ProjectParamsPage. The names utils, ptObjRhTp, ptObjRhAnyTp and ptObjBgTp are used
''' throughout but are not declared in this class.
''' </summary>
Public class RequirementForm
    Inherits ProjectParamsPage
    ''' <summary>
    ''' All three init methods write into this same instance. Each one starts by calling WEInit and
    ''' resetting the arrays before adding entries, so the instance holds the layout of whichever
    ''' init ran last.
    ''' </summary>
    public editlib as new seldenix.common.EditPage()
    ''' <summary>
    ''' Shared the same way as editlib: every init method calls WKSInit and WKSResetActionsArray
    ''' before adding transition entries.
    ''' </summary>
    public WorkspaceLibrary as new seldenix.common.WorkflowPage()
    ''' <summary>
    ''' Builds the report form: REPORT_* action entries, sixteen controls and twenty-one
    ''' transitions. sUguid becomes the initial value of the developer and confirmer selects. Unlike
    ''' the other two init methods, WEInit is called here without a host argument.
    ''' </summary>
    public function reqr_analyse_init(sPguid,sUguid,sForm,sPathRoot)
        editlib.WEInit(sPguid,sForm,sPathRoot)
        ' The reset size of 12 matches the twelve WEAddAction calls that follow, blank first entry
        ' included. Adding or removing an entry means changing this number to match.
        call editlib.WEResetActionsArray(12)
        call editlib.WEAddAction("","","")
        ' W_P_N and W_P_Y belong to the same REPORT_SUBMIT group. The Y variant inserts
        ' <checkuguid>, <checktime> and [checkresult] before [worktime]. Angle-bracketed and
        ' square-bracketed names must be kept exactly as written, because the wrapping is part of
        ' the string editlib receives.
        call editlib.WEAddAction("REPORT_SUBMIT","W_P_N","fileguid,<mtime>,[vguidchange],<uguid>,<btime>,[changesource],designresult,[worktime]")
        call editlib.WEAddAction("REPORT_SUBMIT","W_P_Y","fileguid,<mtime>,[vguidchange],<uguid>,<btime>,[changesource],designresult,<checkuguid>,<checktime>,[checkresult],[worktime]")
        ' W_N_Z, W_Z_N and W_N_W carry an identical field list. W_N_Y uses the same list plus
        ' [vguidchange], so an edit to one of these lists usually needs to be repeated in the
        ' others.
        call editlib.WEAddAction("REPORT_MODIFY","W_N_Z","fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>")
        call editlib.WEAddAction("REPORT_MODIFY","W_Z_N","fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>")
        call editlib.WEAddAction("REPORT_MODIFY","W_N_N","fileguid,<mtime>,vguidchange,[changesource],designresult,[worktime]")
        call editlib.WEAddAction("REPORT_MODIFY","W_N_W","fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>")
        call editlib.WEAddAction("REPORT_MODIFY","W_N_Y","fileguid,<mtime>,<checkuguid>,[checkresult],<checktime>,[vguidchange]")
        call editlib.WEAddAction("REPORT_MODIFY","W_W_N","fileguid,<mtime>,vguidchange,[changesource],designresult,[worktime]")
        ' Delete and unlock register an empty field list, so these actions carry no form fields.
        call editlib.WEAddAction("REPORT_DELETE","W_DELETE_D","")
        ' W_EDITP names almost every report field bare, without brackets; only <mtime> keeps its
        ' angle brackets.
        call editlib.WEAddAction("REPORT_EDITP","W_EDITP","fileguid,<mtime>,btime,vguidchange,[changesource],designresult,checktime,checkuguid,checkresult,uguid,worktime")
        call editlib.WEAddAction("REPORT_UNLOCK","W_UNLOCK","")
        call editlib.WEResetControlsArray(16)
        ' WEAddControl arguments run as follows: field name (the name the action field lists refer
        ' to), element id, control kind, subtype, SQL type, label text from utils.getRes, a size
        ' string such as 50 or 65535, a boolean, inline CSS, and table-cell attributes such as
        ' colspan=7.
        call editlib.WEAddControl("reqrcd","reqrcd","INPUT","TEXT","NVARCHAR",utils.getRes("ptest_res","ptALL_CD"),"50",false,"width:120px","")
        call editlib.WEAddControl("mguid","mguid","SELECT","PMOD","VARCHAR",utils.getRes("ptest_res","ptMD_NAME"),"",false,"width:120px","")
        call editlib.WEAddControl("vguid","vguid","SELECT","PVER","VARCHAR",utils.getRes("ptest_res","ptVER_VALID"),"",true,"width:120px","")
        ' WEAddControlExt takes the same first ten arguments as WEAddControl, followed by seven
        ' more. Those extra slots hold things such as a list name or a pre-filled value.
        call editlib.WEAddControlExt("adduguid","adduguid","SELECT","PMEM","VARCHAR", utils.getRes("reqr_res","ptREQR_ADD_MAN"),"",false,"width:120px","",false,true,"","","","","")
        call editlib.WEAddControl("reqroutline","reqroutline","INPUT","TEXT","NVARCHAR", utils.getRes("reqr_res","ptREQR_FUN_DESC"),"",true,"width:730px","colspan=7")
        ' sUguid sits in the sixteenth argument, the same slot that receives Now for btime and the
        ' literal #time# for mtime, checktime and the other time fields.
        call editlib.WEAddControlExt("uguid","uguid","SELECT","PMEM","VARCHAR",utils.getRes("reqr_res","ptREQR_DEVELOPER"),"",false,"width:120px","",false,true,"","","",sUguid,"")
        call editlib.WEAddControlExt("btime","btime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptREQR_DEVELOPTIME"),"",false,"","",false,true,"","","",Now,"")
        call editlib.WEAddControlExt("mtime","mtime","UCONTROL","TIME","DATE","","",false,"","",false,true,"","","","#time#","")
        call editlib.WEAddControl("designresult","designresult","UCONTROL","MEDIT","NVARCHAR",utils.getRes("reqr_res","ptDevelop_Memo"),"65535",false,"width:730px;height:40px","colspan=7")
        call editlib.WEAddControl("vguidchange","vguidchange","SELECT","PVER","VARCHAR",utils.getRes("ptest_res","ptCHANGEVER"),"",true,"width:120px","")
        call editlib.WEAddControlExt("fileguid","attachfiles0","UCONTROL","FILES","VARCHAR", utils.getRes("bugr_res","ptBUGR_ATTACH"),"",false,"","colspan=7",false,true,"",ptObjRhAnyTp,"","","")
        call editlib.WEAddControlExt("checktime","checktime","UCONTROL","TIME","DATE",utils.getRes("bugr_res","ptQUE_TIME"),"",false,"","",false,true,"","","","#time#","")
        call editlib.WEAddControlExt("checkuguid","checkuguid","SELECT","PMEM","VARCHAR",utils.getRes("bugr_res","ptBUGR_CONF_MAN"),"",false,"","",false,true,"","","",sUguid,"")
        call editlib.WEAddControl("checkresult","checkresult","UCONTROL","MEDIT","NVARCHAR",utils.getRes("ptest_res","pt_MEMO_VALIDATION"),"65535",false,"width:730px;height:40px","colspan=7")
        call editlib.WEAddControl("changesource","changesource","UCONTROL","MEDIT","NVARCHAR",utils.getRes("reqr_res","ptDevelopResult"),"65535",false,"width:730px;height:50px","colspan=7")
        ' The label is built from two resources, giving the shape label(hour-text) with the
        ' parentheses added here. The extra slots hold Y, 0 and 0.
        call editlib.WEAddControlExt("worktime","worktime","INPUT","DOUBLE","INT",utils.getRes("selfcheck_res","scTIME_USED") & "(" & utils.getRes("plan_res","ptHOUR") & ")","",false,"width:120px","",false,true,"","Y","0","0","")
        ' WKSInit gets no host argument in any of the three methods, even where WEInit does.
        call WorkspaceLibrary.WKSInit(sPguid,sForm,sPathRoot)
        call WorkspaceLibrary.WKSResetActionsArray(21)
        call WorkspaceLibrary.WKSAddAction("","","","","","[project]","bugr_bbrow","","","")
        call WorkspaceLibrary.WKSAddAction("REPORT_SUBMIT","P","W_P_N","N",utils.getRes("infolist_res","REPORT_ACTION_W_P_N"),"prm_task","testuguid", "prm_task","checkuguid","")
        call WorkspaceLibrary.WKSAddAction("REPORT_SUBMIT","P","W_P_Y","Y",utils.getRes("infolist_res","REPORT_ACTION_W_P_Y"),"prm_task","checkuguid", "","","")
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","N","W_N_N","N",utils.getRes("infolist_res","REPORT_ACTION_W_N_N"),"prm_task","testuguid", "prm_task","checkuguid","")
        ' W_N_Y is registered here from state N and on the next line from state W. The second
        ' argument, not the middle letter of the code, names the state the transition starts from.
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","N","W_N_Y","Y",utils.getRes("infolist_res","REPORT_ACTION_W_N_Y"),"prm_task","checkuguid", "","","")
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","W","W_N_Y","Y",utils.getRes("infolist_res","REPORT_ACTION_W_N_Y"),"prm_task","checkuguid", "","","")
        ' W_N_W appears from both N and Y with the same targets. The same W_W_N/W_N_W pair lets a
        ' report move from N to W and back.
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","N","W_N_W","W",utils.getRes("infolist_res","REPORT_ACTION_W_N_W"),"prm_task","checkuguid", "prm_task","testuguid","")
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","Y","W_N_W","W",utils.getRes("infolist_res","REPORT_ACTION_W_N_W"),"prm_task","checkuguid", "prm_task","testuguid","")
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","W","W_W_N","N",utils.getRes("infolist_res","REPORT_ACTION_W_W_N"),"prm_task","testuguid", "prm_task","checkuguid","")
        ' N to Z and Z to N form a loop. Both sides list only checkuguid in the first pair and
        ' leave the second pair empty.
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","N","W_N_Z","Z",utils.getRes("infolist_res","REPORT_ACTION_W_N_Z"),"prm_task","checkuguid", "","","")
        call WorkspaceLibrary.WKSAddAction("REPORT_MODIFY","Z","W_Z_N","N",utils.getRes("infolist_res","REPORT_ACTION_W_Z_N"),"prm_task","checkuguid", "","","")
        ' Edit, unlock and delete use an empty from-state and to-state, unlike the state-changing
        ' entries above.
        call WorkspaceLibrary.WKSAddAction("REPORT_EDITP","","W_EDITP","",utils.getRes("infolist_res","REPORT_ACTION_W_EDITP"),"[project]","padmin", "","","")
        ' Both pairs here hold two entries each: ([project],padmin) with ([project],tadmin), and
        ' (bugr_resultb,lockuguid) with (bugr_resultb,pauseuguid).
        call WorkspaceLibrary.WKSAddAction("REPORT_UNLOCK","","W_UNLOCK","",utils.getRes("infolist_res","REPORT_ACTION_W_UNLOCK"),"[project],[project]","padmin,tadmin","bugr_resultb,bugr_resultb","lockuguid,pauseuguid","")
        call WorkspaceLibrary.WKSAddAction("REPORT_DELETE","","W_DELETE_D","",utils.getRes("infolist_res","REPORT_ACTION_W_DELETE_D"),"[project]","padmin", "","","")
        ' W__P has an empty from-state and an empty label, and this method registers no editlib
        ' entry with that code.
        call WorkspaceLibrary.WKSAddAction("REPORT_SUBMIT","","W__P","P","","[project]","reqr_rconfirm", "prm_task","testuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_A","A",utils.getCollInfo("REQRACTION","R_Y_A",""),"","", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_V","V",utils.getCollInfo("REQRACTION","R_Y_V",""),"","","reqr,reqr","uguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","A","R_A_Y","Y",utils.getCollInfo("REQRACTION","R_A_Y",""),"","", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","A","R_A_V","V",utils.getCollInfo("REQRACTION","R_A_V",""),"","","reqr,reqr","uguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","V","R_V_Y","Y",utils.getCollInfo("REQRACTION","R_V_Y",""),"","", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","V","R_Y_A","A",utils.getCollInfo("REQRACTION","R_Y_A",""),"","", "","","")
    end function
    ''' <summary>
    ''' Builds the full requirement edit form: thirty action entries, the explicit controls plus
    ''' user-defined ones, and forty transitions. oHost is passed by reference into WEInit only.
    ''' </summary>
    public function reqr_edit_init(sPguid,sUguid,sForm,sPathRoot, byref oHost)
        editlib.WEInit(sPguid,sForm,sPathRoot,oHost)
        call editlib.WEResetActionsArray(30)
        call editlib.WEAddAction("","","")
        ' R__N and R__Y carry identical lists. They are the only edit lists that include pguid,
        ' <uguid> and <btime>, so those fields are sent only on the initial submit.
        call editlib.WEAddAction("SUBMIT","R__N","reqrcd,pguid,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<uguid>,<btime>,<mtime>,vguidchange,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("SUBMIT","R__Y","reqrcd,pguid,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<uguid>,<btime>,<mtime>,vguidchange,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_N_N","reqrcd,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<mtime>,vguidchange,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_N_Y","projphase,[priority],[severity],reqrtp,[weight],requestuser,requestdate,<mtime>,vguidchange,resolvetype,resolvedesc,<checkuguid>,<checktime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_N_W","projphase,[priority],[severity],reqrtp,,requestuser,requestdate,<mtime>,vguidchange,resolvetype,resolvedesc,<checkuguid>,<checktime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' R_N_L, R_N_F and R_N_S leave out the descriptive requirement fields and name the
        ' analysis, resolution and design fields instead.
        call editlib.WEAddAction("MODIFY","R_N_L","<mtime>,[analyuguid],analydesc,[designuguid],<checkuguid>,<checktime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_N_F","<mtime>,resolvetype,resolvedesc,analyuguid,analydesc,<checkuguid>,<checktime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_N_S","<mtime>,resolvetype,resolvedesc,analyuguid,analydesc,[designuguid],<checkuguid>,<checktime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_Y_O","<mtime>,resolvetype,resolvedesc,<closeuguid>,<closetime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_W_N","reqrcd,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<mtime>,vguidchange,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' Several lists come in identical pairs or triples: R_L_G/R_L_N, R_G_F/R_G_L,
        ' R_F_S/R_F_L/R_F_G, R_S_Y/R_S_L and R_Y_F/R_Y_V. A change to one member usually has to be
        ' copied to the others.
        call editlib.WEAddAction("MODIFY","R_L_G","<mtime>,resolvetype,resolvedesc,<analyuguid>,<analytime>,[analydesc],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_L_N","<mtime>,resolvetype,resolvedesc,<analyuguid>,<analytime>,[analydesc],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_G_F","<mtime>,resolvetype,resolvedesc,[analydesc],<approvaluguid>,<approvaltime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_G_L","<mtime>,resolvetype,resolvedesc,[analydesc],<approvaluguid>,<approvaltime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' The F-state lists are the only transition lists after submit that reopen reqrenv,
        ' [reqroutline], [reqrdesigndesc] and reqrexpectation.
        call editlib.WEAddAction("MODIFY","R_F_S","reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<mtime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_F_L","reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<mtime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_F_G","reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<mtime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_S_Y","<mtime>,resolvetype,resolvedesc,[analydesc],<designuguid>,<designtime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_S_L","<mtime>,resolvetype,resolvedesc,[analydesc],<designuguid>,<designtime>,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_Y_F","<mtime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_Y_V","<mtime>,resolvetype,resolvedesc,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' R_V_Y carries only <mtime>, [checkresult], the udf fields and fileguid.
        call editlib.WEAddAction("MODIFY","R_V_Y","<mtime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_N_Z","projphase,[priority],[severity],reqrtp,requestuser,requestdate,<mtime>,vguidchange,resolvetype,resolvedesc,<checkuguid>,<checktime>,[checkresult],udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        call editlib.WEAddAction("MODIFY","R_Z_N","reqrcd,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<mtime>,vguidchange,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' The conversion list equals the R_N_N list plus <uguid>, inserted just before <mtime>.
        call editlib.WEAddAction("CONVERT","R_CONVERT_Z","reqrcd,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,<uguid>,<mtime>,vguidchange,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' R_EDITP lists every field the other actions name, mostly without brackets, including all
        ' the person and time pairs.
        call editlib.WEAddAction("EDITP","R_EDITP","reqrcd,projphase,[priority],[severity],[vguid],[mguid],reqrtp,[weight],requestuser,requestdate,reqrenv,[reqroutline],[reqrdesigndesc],reqrexpectation,uguid,btime,<mtime>,vguidchange,resolvetype,resolvedesc,analyuguid,analytime,analydesc,approvaluguid,approvaltime,designuguid,designtime,checkuguid,checktime,checkresult,closeuguid,closetime,txt_custid,txt_reqrid,txt_bugrid,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,fileguid")
        ' State change, delete and unlock register empty field lists.
        call editlib.WEAddAction("CHANGESTATE","R_CHANGE","")
        call editlib.WEAddAction("DELETE","R_DELETE_D","")
        call editlib.WEAddAction("UNLOCK","R_UNLOCK","")
        call editlib.WEResetControlsArray(46)
        ' reqrcd uses the CODEINPUT kind with ptObjRhTp as its subtype and a size string of 13,
        ' whereas the report form uses a plain text input of 50.
        call editlib.WEAddControl("reqrcd","reqrcd","CODEINPUT", ptObjRhTp,"NVARCHAR",utils.getRes("ptest_res","ptALL_CD"),"13",true,"width:120px","colspan=3")
        ' state is defined as a control but is named in none of this method's field lists.
        call editlib.WEAddControl("state","state","STATE", ptObjRhTp,"VARCHAR",utils.getRes("reqr_res","ptREQR_CURSTATE"),"",false,"width:80px","")
        ' This is a hidden control initialized with sPguid. It reaches storage only through the
        ' R__N and R__Y lists.
        call editlib.WEAddControlExt("pguid","pguid","HIDDEN","PROJ","VARCHAR", utils.getRes("ptest_res","ptPROJ_NAME"),"",false,"width:120px","",false,true,"","","",sPguid,"")
        ' For INFO selects, the fourteenth argument holds a list name: PROJPHASE here, PRIORITY,
        ' SEVERITY, pRESOLVETYPE and prm_reqtype below. Priority and severity also get NORMAL and
        ' AVERAGE in the initial-value slot.
        call editlib.WEAddControlExt("projphase","projphase","SELECT","INFO","NVARCHAR",utils.getRes("ptest_res","ptC_ProjPhase"),"",true,"width:120px","",false,true,"","PROJPHASE","","","")
        call editlib.WEAddControlExt("priority","priority","SELECT","INFO","NVARCHAR",utils.getRes("ptest_res","ptALL_PRIORITY"),"",true,"width:120px","",false,true,"","PRIORITY","","NORMAL","")
        call editlib.WEAddControlExt("severity","severity","SELECT","INFO","NVARCHAR",utils.getRes("ptest_res","ptALL_SEVERITY"),"",true,"width:120px","",false,true,"","SEVERITY","","AVERAGE","")
        call editlib.WEAddControl("vguid","vguid","SELECT","PVER","VARCHAR",utils.getRes("ptest_res","ptVER_VALID"),"",true,"width:120px","")
        call editlib.WEAddControl("mguid","mguid","SELECT","PMOD","VARCHAR",utils.getRes("ptest_res","ptMD_NAME"),"",true,"width:120px","")
        call editlib.WEAddControlExt("requestuser","requestuser","INPUT","TEXT","NVARCHAR",utils.getRes("ptest_res","ptR_RequestUser"),"",false,"width:120px","",true,true,"","","","","")
        call editlib.WEAddControl("requestdate","requestdate","UCONTROL","TIME","DATE",utils.getRes("ptest_res","ptR_RequestDate"),"",false,"width:120px","")
        call editlib.WEAddControl("reqrenv","reqrenv","INPUT","TEXT","NVARCHAR",utils.getRes("reqr_res","ptREQR_ENVI"),"50",true,"width:323px","colspan=3")
        call editlib.WEAddControl("reqroutline","reqroutline","INPUT","TEXT","NVARCHAR",utils.getRes("reqr_res","ptREQR_FUN_DESC"),"200",false,"width:730px","colspan=7")
        call editlib.WEAddControl("reqrdesigndesc","reqrdesigndesc","UCONTROL","MEDIT2","NVARCHAR",utils.getRes("reqr_res","ptREQR_OPERATION"),"65535",false,"width:730px;height:40px","colspan=7")
        call editlib.WEAddControl("reqrexpectation","reqrexpectation","UCONTROL","MEDIT","NVARCHAR",utils.getRes("reqr_res","ptREQR_RESULT"),"65535",false,"width:730px;height:40px","colspan=7")
     ' This form uses the MSGPMEM subtype for person selects, where the report form uses PMEM.
     call editlib.WEAddControlExt("uguid","uguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("reqr_res","ptREQR_ADD_MAN"),"",false,"width:120px","",false,true,"","","",sUguid,"")
        ' Now and System.DateTime.Now give the same value. The other time controls here receive
        ' the literal #time# in that slot instead.
        call editlib.WEAddControlExt("btime","btime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptREQR_ADDDATE"),"",false,"width:120px","",false,true,"","","",System.DateTime.Now,"")
        call editlib.WEAddControlExt("mtime","mtime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptREQR_ADDDATE"),"",false,"width:120px","",false,true,"","","","#time#","")
        call editlib.WEAddControl("vguidchange","vguidchange","SELECT","PVER","VARCHAR",utils.getRes("ptest_res","ptCHANGEVER"),"",true,"width:120px","")
     call editlib.WEAddControlExt("resolvetype","resolvetype","SELECT","INFO","NVARCHAR",utils.getRes("ptest_res","ptSolveType"),"",true,"width:120px","",false,true,"","pRESOLVETYPE","","","")
        call editlib.WEAddControl("resolvedesc","resolvedesc","UCONTROL","MEDIT","NVARCHAR",utils.getRes("ptest_res","ptSolveSchedule"),"65535",false,"width:730px;height:60px","colspan=7")
        call editlib.WEAddControlExt("analyuguid","analyuguid","SELECT","MSGPMEM","VARCHAR", utils.getRes("reqr_res","ptREQR_ANA_MAN"),"",false,"width:120px","",false,true,"","","","","")
        call editlib.WEAddControlExt("analytime","analytime","UCONTROL","TIME","DATE", utils.getRes("reqr_res","ptDTTEST"),"",false,"width:120px","",false,true,"","","","#time#","")
        call editlib.WEAddControl("analydesc","analydesc","UCONTROL","MEDIT","NVARCHAR", utils.getRes("reqr_res","ptREQR_ANA_DESC"),"65535",false,"width:730px;height:60px","colspan=7")
     call editlib.WEAddControlExt("approvaluguid","approvaluguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("reqr_res","ptREQR_Approval"),"",false,"width:120px","",false,true,"","","",sUguid,"")
        call editlib.WEAddControlExt("approvaltime","approvaltime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptREQR_ApprovalTIME"),"",false,"width:120px","",false,true,"","","","#time#","")
        call editlib.WEAddControlExt("designuguid","designuguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("pub_res","gsPROJ_Designer"),"",false,"width:120px","",false,true,"","","","","")
        call editlib.WEAddControlExt("designtime","designtime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptREQR_DesignTime"),"",false,"width:120px","",false,true,"","","","#time#","")
     call editlib.WEAddControlExt("checkuguid","checkuguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("reqr_res","ptREQR_CONF_MAN"),"",false,"width:120px","",false,true,"","","",sUguid,"")
        call editlib.WEAddControlExt("checktime","checktime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptDTCONF"),"",true,"width:120px","",false,true,"","","","#time#","")
        ' checkresult's size string is 200 here, against 65535 in the report form.
        call editlib.WEAddControl("checkresult","checkresult","UCONTROL","MEDIT","NVARCHAR", utils.getRes("ptest_res","pt_MEMO_CONF"),"200",false,"width:730px;height:40px","colspan=7")
     ' The first argument (txt_custid, txt_reqrid, txt_bugrid) is the name the action lists use,
     ' while the second argument names the element. The fourteenth slot holds a second width for
     ' these USELECT controls.
     call editlib.WEAddControlExt("txt_custid","custguid","USELECT","CUST","VARCHAR",utils.getRes("bugr_res","ptBUGR_CUSTOMER"),"",true,"width:70px","",false,true,"","width:120px","","","")
        call editlib.WEAddControlExt("txt_reqrid","reqrguid","USELECT",ptObjRhTp,"VARCHAR",utils.getRes("chkr_res","ptREQR_PARENTREQR"),"",true,"width:70px","",false,true,"","width:120px","","","")
        call editlib.WEAddControlExt("txt_bugrid","bugrguid","USELECT",ptObjBgTp,"VARCHAR",utils.getRes("chkr_res","ptCHKR_PARENTBUGR"),"",true,"width:70px","",false,true,"","width:120px","","","")
	     ' closeuguid is the only person select with N in the fourteenth argument.
	     call editlib.WEAddControlExt("closeuguid","closeuguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("ptest_res","ptCloser"),"",false,"width:120px","",false,true,"","N","",sUguid,"")
        call editlib.WEAddControlExt("closetime","closetime","UCONTROL","TIME","DATE",utils.getRes("ptest_res","ptCloseTime"),"",true,"width:120px","",false,true,"","","","#time#","")
        call editlib.WEAddControlExt("fileguid","attachfiles0","UCONTROL","FILES","VARCHAR", utils.getRes("reqr_res","ptREQR_ATTACH"),"",false,"","colspan=7",false,true,"",ptObjRhTp,"","","")
        call editlib.WEAddControlExt("reqrtp","reqrtp","SELECT","INFO","NVARCHAR",utils.getRes("reqr_res","ptreqr_TYPE"),"",false,"width:120px","",false,true,"","prm_reqtype","","","")
        ' weight is a NUMBER input stored as INT, with a size string of 100000 and 1 in both of
        ' the last two value slots.
        call editlib.WEAddControlExt("weight","weight","INPUT","NUMBER","INT",utils.getRes("reqr_res","ptREQR_WEIGHT"),"100000",false,"width:120px","",true,false,"","","1","1","")
		' Adds the project's user-defined controls for ptObjRhTp after all the fixed ones, so they
		' fill the remaining slots of the 46 reserved.
		call editlib.WEAddUDFControls(sPguid,ptObjRhTp,false)
        call WorkspaceLibrary.WKSInit(sPguid,sForm,sPathRoot)
        call WorkspaceLibrary.WKSResetActionsArray(40)
        call WorkspaceLibrary.WKSAddAction("","","","","","[project]","reqr_rbrow","","","")
        ' Submit transitions have an empty from-state and lead to N or Y. R__N lists the
        ' reqr_rconfirm pair in the second list group; R__Y lists it in the first.
        call WorkspaceLibrary.WKSAddAction("SUBMIT","","R__N","N",utils.getCollInfo("REQRACTION","R__N",""),"[project]","reqr_radmin", "[project]","reqr_rconfirm","")
        call WorkspaceLibrary.WKSAddAction("SUBMIT","","R__Y","Y",utils.getCollInfo("REQRACTION","R__Y",""),"[project]","reqr_rconfirm", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_N","N",utils.getCollInfo("REQRACTION","R_N_N",""),"reqr","uguid", "[project]","reqr_rconfirm","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_Y","Y",utils.getCollInfo("REQRACTION","R_N_Y",""),"[project]","reqr_rconfirm", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_W","W",utils.getCollInfo("REQRACTION","R_N_W",""),"[project]","reqr_rconfirm", "reqr","uguid","")
        ' The Y flag in the last argument appears on only some transitions, for example N to L
        ' here, W to N, L to G and G to F.
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_L","L",utils.getCollInfo("REQRACTION","R_N_L",""),"[project]","reqr_rconfirm", "reqr","analyuguid","Y")
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_F","F",utils.getCollInfo("REQRACTION","R_N_F",""),"[project]","reqr_rconfirm", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_S","S",utils.getCollInfo("REQRACTION","R_N_S",""),"[project]","reqr_rconfirm", "reqr","designuguid","")
        ' Y to O puts two pairs in the first group, ([project],padmin) and ([project],tadmin), and
        ' one pair in the second, (reqr,uguid).
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_O","O",utils.getCollInfo("REQRACTION","R_Y_O",""),"[project],[project]","padmin,tadmin", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","W","R_W_N","N",utils.getCollInfo("REQRACTION","R_W_N",""),"reqr","uguid", "reqr","checkuguid","Y")
        ' Several codes are reused from more than one state: R_N_Y from N, L and F; R_N_W from N,
        ' Y and Z; R_N_L from N and Z; R_N_F from N and L; R_Y_O from Y and V; R_V_Y from V and O.
        ' Each code has a single field list in editlib, so every reuse shares it.
        call WorkspaceLibrary.WKSAddAction("MODIFY","L","R_N_Y","Y",utils.getCollInfo("REQRACTION","R_N_Y",""),"reqr","uguid", "reqr","checkuguid","")
        ' The lists mix tables: [project],reqr paired with reqr_rapproval,checkuguid gives
        ' ([project],reqr_rapproval) and (reqr,checkuguid).
        call WorkspaceLibrary.WKSAddAction("MODIFY","L","R_L_G","G",utils.getCollInfo("REQRACTION","R_L_G",""),"reqr","analyuguid", "[project],reqr","reqr_rapproval,checkuguid","Y")
        call WorkspaceLibrary.WKSAddAction("MODIFY","L","R_L_N","N",utils.getCollInfo("REQRACTION","R_L_N",""),"reqr","analyuguid", "reqr","checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","L","R_N_F","F",utils.getCollInfo("REQRACTION","R_N_F",""),"reqr","checkuguid", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","G","R_G_F","F",utils.getCollInfo("REQRACTION","R_G_F",""),"[project]","reqr_rapproval", "reqr","uguid","Y")
        call WorkspaceLibrary.WKSAddAction("MODIFY","G","R_G_L","L",utils.getCollInfo("REQRACTION","R_G_L",""),"[project]","reqr_rapproval", "reqr,reqr","analyuguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","F","R_N_Y","Y",utils.getCollInfo("REQRACTION","R_N_Y",""),"reqr,reqr","uguid,checkuguid", "reqr","checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","F","R_F_S","S",utils.getCollInfo("REQRACTION","R_F_S",""),"reqr,reqr","uguid,checkuguid", "reqr,reqr","designuguid,checkuguid","Y")
        call WorkspaceLibrary.WKSAddAction("MODIFY","F","R_F_L","L",utils.getCollInfo("REQRACTION","R_F_L",""),"reqr,reqr","uguid,checkuguid", "reqr,reqr","analyuguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","F","R_F_G","G",utils.getCollInfo("REQRACTION","R_F_G",""),"reqr","uguid", "reqr","approvaluguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","S","R_S_Y","Y",utils.getCollInfo("REQRACTION","R_S_Y",""),"reqr,reqr","designuguid,checkuguid", "reqr","checkuguid","Y")
        call WorkspaceLibrary.WKSAddAction("MODIFY","S","R_S_L","L",utils.getCollInfo("REQRACTION","R_S_L",""),"reqr,reqr","designuguid,checkuguid", "reqr,reqr","analyuguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_F","F",utils.getCollInfo("REQRACTION","R_Y_F",""),"reqr","checkuguid", "reqr","uguid","")
        ' Y to V has three pairs in the first group, ending with (reqr,checkuguid), and sends the
        ' second group to both uguid and checkuguid.
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_V","V",utils.getCollInfo("REQRACTION","R_Y_V",""),"[project],[project],reqr","padmin,tadmin,checkuguid", "reqr,reqr","uguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_N_W","W",utils.getCollInfo("REQRACTION","R_N_W",""),"reqr","checkuguid", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","V","R_V_Y","Y",utils.getCollInfo("REQRACTION","R_V_Y",""),"[project],[project],reqr","padmin,tadmin,checkuguid", "reqr","checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","V","R_Y_O","O",utils.getCollInfo("REQRACTION","R_Y_O",""),"[project],[project],reqr,[project]","padmin,tadmin,uguid,reqr_rclose", "reqr,reqr","uguid,checkuguid","Y")
        call WorkspaceLibrary.WKSAddAction("CONVERT","N","R_CONVERT_Z","Z",utils.getCollInfo("REQRACTION","R_CONVERT_Z",""),"[project]","reqr_rconfirm", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","O","R_V_Y","Y",utils.getCollInfo("REQRACTION","R_V_Y",""),"[project],[project]","padmin,tadmin","reqr,reqr","checkuguid,closeuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","N","R_N_Z","Z",utils.getCollInfo("REQRACTION","R_N_Z",""),"[project]","reqr_rconfirm", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Z","R_Z_N","N",utils.getCollInfo("REQRACTION","R_Z_N",""),"reqr","checkuguid", "","","Y")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Z","R_N_W","W",utils.getCollInfo("REQRACTION","R_N_W",""),"reqr","checkuguid", "reqr","uguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Z","R_N_L","L",utils.getCollInfo("REQRACTION","R_N_L",""),"reqr","checkuguid", "reqr","analyuguid","")
        ' These four entries have empty from-states and to-states and lists built only on
        ' [project] pairs. Unlock also names lockuguid and pauseuguid in its second group.
        call WorkspaceLibrary.WKSAddAction("CHANGESTATE","","R_CHANGE","",utils.getCollInfo("REQRACTION","R_CHANGE",""),"[project]","padmin", "","","")
        call WorkspaceLibrary.WKSAddAction("EDITP","","R_EDITP","",utils.getCollInfo("REQRACTION","R_EDITP",""),"[project],[project]","padmin,reqr_reditp", "","","")
        call WorkspaceLibrary.WKSAddAction("DELETE","","R_DELETE_D","",utils.getCollInfo("REQRACTION","R_DELETE_D",""),"[project]","padmin", "","","")
        call WorkspaceLibrary.WKSAddAction("UNLOCK","","R_UNLOCK","",utils.getCollInfo("REQRACTION","R_UNLOCK",""),"[project],[project],[project]","reqr_rconfirm,padmin,tadmin","reqr,reqr","lockuguid,pauseuguid","")
        call WorkspaceLibrary.WKSAddAction("REPORT_SUBMIT","","W__P","P",utils.getCollInfo("REPORT_ACTION","W__P",""),"","", "prm_task","testuguid","")
        ' Only the Y-to-A transition is registered here; the R_A_* and R_V_* entries used
        ' elsewhere are not added in this method.
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_A","A",utils.getCollInfo("REQRACTION","R_Y_A",""),"","", "","","")
    end function
    ''' <summary>
    ''' Prepares a smaller workflow form with nine controls. It never resets or adds editlib
    ''' actions, so editlib receives only controls here, and WorkspaceLibrary receives seven
    ''' transitions.
    ''' </summary>
    public function reqr_workflow_init(sPguid,sUguid,sForm,sPathRoot, byref oHost)
        editlib.WEInit(sPguid,sForm,sPathRoot, oHost)
        call editlib.WEResetControlsArray(9)
        ' reqroutline has true in its boolean here, unlike the edit form's false. The memo heights
        ' in this method are 30px.
        call editlib.WEAddControl("reqroutline","reqroutline","INPUT","TEXT","NVARCHAR", utils.getRes("reqr_res","ptREQR_FUN_DESC"),"200",true,"width:730px","colspan=7")
        call editlib.WEAddControl("reqrdesigndesc","reqrdesigndesc","UCONTROL","MEDIT2","NVARCHAR",utils.getRes("reqr_res","ptREQR_OPERATION"),"65535",false,"width:730px;height:30px","colspan=7")
        call editlib.WEAddControlExt("uguid","uguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("reqr_res","ptREQR_ADD_MAN"),"",false,"width:120px","",false,true,"","","",sUguid,"")
        call editlib.WEAddControlExt("btime","btime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptREQR_ADDDATE"),"",false,"width:120px","",false,true,"","","",now,"")
        call editlib.WEAddControl("resolvedesc","resolvedesc","UCONTROL","MEDIT","NVARCHAR",utils.getRes("ptest_res","ptSolveSchedule"),"65535",false,"width:730px;height:30px","colspan=7")
        call editlib.WEAddControl("analydesc","analydesc","UCONTROL","MEDIT","NVARCHAR",utils.getRes("reqr_res","ptREQR_ANA_DESC"),"65535",false,"width:730px;height:30px","colspan=7")
        call editlib.WEAddControlExt("checkuguid","checkuguid","SELECT","MSGPMEM","VARCHAR",utils.getRes("reqr_res","ptREQR_CONF_MAN"),"",false,"width:120px","",false,true,"","","",sUguid,"")
        call editlib.WEAddControlExt("checktime","checktime","UCONTROL","TIME","DATE",utils.getRes("reqr_res","ptDTCONF"),"",true,"width:120px","",false,true,"","","","#time#","")
        call editlib.WEAddControl("checkresult","checkresult","UCONTROL","MEDIT","NVARCHAR", utils.getRes("ptest_res","pt_MEMO_CONF"),"200",false,"width:730px;height:30px","colspan=7")
        call WorkspaceLibrary.WKSInit(sPguid,sForm,sPathRoot)
        call WorkspaceLibrary.WKSResetActionsArray(7)
        call WorkspaceLibrary.WKSAddAction("REPORT_SUBMIT","","W__P","P","","[project]","reqr_rconfirm", "prm_task","testuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_A","A",utils.getCollInfo("REQRACTION","R_Y_A",""),"","", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","Y","R_Y_V","V",utils.getCollInfo("REQRACTION","R_Y_V",""),"","","reqr,reqr","uguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","A","R_A_Y","Y",utils.getCollInfo("REQRACTION","R_A_Y",""),"","", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","A","R_A_V","V",utils.getCollInfo("REQRACTION","R_A_V",""),"","","reqr,reqr","uguid,checkuguid","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","V","R_V_Y","Y",utils.getCollInfo("REQRACTION","R_V_Y",""),"","", "","","")
        call WorkspaceLibrary.WKSAddAction("MODIFY","V","R_Y_A","A",utils.getCollInfo("REQRACTION","R_Y_A",""),"","", "","","")
    end function
    ' define the text,please user function "getRes" on res class.
    public function getreqr_res(sCode)
        ' Looks up sCode in the fixed reqr_res resource set. Every accessor from here to the end
        ' of the class passes a key equal to its own function name.
        getreqr_res = utils.getRes("reqr_res",sCode)
    end function
    ''' <summary>
    ''' Renaming one of these accessors does not rename its key, because the key is the string
    ''' literal inside the function.
    ''' </summary>
    public function ptREQR_ADD()
        ptREQR_ADD = getreqr_res("ptREQR_ADD")
    end function
    public function ptREQR_CONF()
        ptREQR_CONF = getreqr_res("ptREQR_CONF")
    end function
    public function ptREQR_TEST()
        ptREQR_TEST = getreqr_res("ptREQR_TEST")
    end function
    public function ptREQR_TEST_CONF()
        ptREQR_TEST_CONF = getreqr_res("ptREQR_TEST_CONF")
    end function
    public function ptSearch()
	    ptSearch = getreqr_res("ptSearch")
	end function
    public function ptReport()
	    ptReport = getreqr_res("ptReport")
	end function
    public function ptClickEnt()
	    ptClickEnt = getreqr_res("ptClickEnt")
	end function
    public function ptREQR_AddToWork()
	    ptREQR_AddToWork = getreqr_res("ptREQR_AddToWork")
	end function
    public function ptMsgProjTips_1()
	    ptMsgProjTips_1 = getreqr_res("ptMsgProjTips_1")
	end function
    public function ptMsgProjTips_2()
	    ptMsgProjTips_2 = getreqr_res("ptMsgProjTips_2")
	end function
    public function ptMsgViewDetail()
	    ptMsgViewDetail = getreqr_res("ptMsgViewDetail")
	end function
    public function ptMsgFillSTEST()
	    ptMsgFillSTEST = getreqr_res("ptMsgFillSTEST")
	end function
    public function ptMsgFillBUG()
	    ptMsgFillBUG = getreqr_res("ptMsgFillBUG")
	end function
    public function ptMsgFillTEST()
	    ptMsgFillTEST = getreqr_res("ptMsgFillTEST")
	end function
    public function ptREQR_GUIDEDESC() 
	    ptREQR_GUIDEDESC = getreqr_res("ptREQR_GUIDEDESC")
	end function
	public function ptREQR_ADDDESC()
	    ptREQR_ADDDESC = getreqr_res("ptREQR_ADDDESC")
	end function
    public function ptREQR_GUIDETIP()
	    ptREQR_GUIDETIP = getreqr_res("ptREQR_GUIDETIP")
	end function
    ''' <summary>
    ''' The title texts below come from reqr_res even where the init methods read similar labels
    ''' from ptest_res or bugr_res.
    ''' </summary>
    public function ptManage_TITLE()
	    ptManage_TITLE = getreqr_res("ptManage_TITLE")
	end function
    public function ptADD_TITLE()
	    ptADD_TITLE = getreqr_res("ptADD_TITLE")
	end function
    public function ptEDIT_TITLE()
	    ptEDIT_TITLE = getreqr_res("ptEDIT_TITLE")
	end function
    public function ptADDCONF_TITLE()
	    ptADDCONF_TITLE = getreqr_res("ptADDCONF_TITLE")
	end function
    public function ptREQR_TESTFLOW()
	    ptREQR_TESTFLOW = getreqr_res("ptREQR_TESTFLOW")
	end function
    public function ptTEST_PAGETITLE()
	    ptTEST_PAGETITLE = getreqr_res("ptTEST_PAGETITLE")
	end function
    public function ptTEST_CONFTITLE()
	    ptTEST_CONFTITLE = getreqr_res("ptTEST_CONFTITLE")
	end function
    public function ptTEST_SEARCHTITLE()
	    ptTEST_SEARCHTITLE = getreqr_res("ptTEST_SEARCHTITLE")
	end function
    public function ptREQR_SEARCHTITLE()
	    ptREQR_SEARCHTITLE = getreqr_res("ptREQR_SEARCHTITLE")
	end function
    public function ptREQR_REPORT()
	    ptREQR_REPORT = getreqr_res("ptREQR_REPORT")
	end function
    public function ptREQR_PRINTTITLE()
	    ptREQR_PRINTTITLE = getreqr_res("ptREQR_PRINTTITLE")
	end function
    public function ptREQR_DETAIL()
	    ptREQR_DETAIL = getreqr_res("ptREQR_DETAIL")
	end  function
    public function ptREQRPASS_TITLE()
	    ptREQRPASS_TITLE = getreqr_res("ptREQRPASS_TITLE")
	end  function
    public function ptREQRNOPASS_TITLE()
	    ptREQRNOPASS_TITLE = getreqr_res("ptREQRNOPASS_TITLE")
	end  function
    public function ptTestPASS_TITLE()
	    ptTestPASS_TITLE = getreqr_res("ptTestPASS_TITLE")
	end function
    public function ptTestNOPASS_TITLE()
	    ptTestNOPASS_TITLE = getreqr_res("ptTestNOPASS_TITLE")
	end function
    ''' <summary>
    ''' ptIID, ptREQR_CODE and ptIID_DESC read separate keys, so they can differ per language even
    ''' if their meanings overlap.
    ''' </summary>
    public function ptIID()
	    ptIID = getreqr_res("ptIID")
	end  function
    public function ptREQR_CODE()
	    ptREQR_CODE = getreqr_res("ptREQR_CODE")
	end  function
    public function ptIID_DESC()
	    ptIID_DESC = getreqr_res("ptIID_DESC")
	end function
    public function ptREQR_PRE_MAN()
	    ptREQR_PRE_MAN = getreqr_res("ptREQR_PRE_MAN")
	end function
    public function ptREQR_ADD_MAN()
	    ptREQR_ADD_MAN = getreqr_res("ptREQR_ADD_MAN")
	end  function
    public function ptREQR_TEST_MAN()
	    ptREQR_TEST_MAN = getreqr_res("ptREQR_TEST_MAN")
	end  function
    public function ptREQR_ACT_MAN()
	    ptREQR_ACT_MAN = getreqr_res("ptREQR_ACT_MAN")
	end  function
    public function ptREQR_CONF_MAN()
	    ptREQR_CONF_MAN = getreqr_res("ptREQR_CONF_MAN")
	end  function
    public function ptALL_ADD_MAN()
	    ptALL_ADD_MAN = getreqr_res("ptALL_ADD_MAN")
	end  function
    public function ptALL_TEST_MAN()
	    ptALL_TEST_MAN = getreqr_res("ptALL_TEST_MAN")
	end  function
    public function ptALL_ACT_MAN()
	    ptALL_ACT_MAN = getreqr_res("ptALL_ACT_MAN")
	end  function
    public function ptALL_CONF_MAN()
 	    ptALL_CONF_MAN = getreqr_res("ptALL_CONF_MAN")
	end  function
    ''' <summary>
    ''' The query and report texts follow one pattern: a function with no arguments that returns a
    ''' single reqr_res entry.
    ''' </summary>
    public function ptREQR_QUERY()
	    ptREQR_QUERY = getreqr_res("ptREQR_QUERY")
	end  function
    public function ptREQR_TEST_QUERY()
	    ptREQR_TEST_QUERY = getreqr_res("ptREQR_TEST_QUERY")
	end function
    public function ptREQR_QUERY_TITLE()
	    ptREQR_QUERY_TITLE = getreqr_res("ptREQR_QUERY_TITLE")
	end  function
    public function ptREQR_TEST_REPORT()
  	    ptREQR_TEST_REPORT = getreqr_res("ptREQR_TEST_REPORT")
	end  function
    public function ptREQR_NOPASS()
  	    ptREQR_NOPASS = getreqr_res("ptREQR_NOPASS")
	end  function
    public function ptREQR_NOCHECK()
 	    ptREQR_NOCHECK = getreqr_res("ptREQR_NOCHECK")
	end  function
    public function ptREQR_NODEAL()
	    ptREQR_NODEAL = getreqr_res("ptREQR_NODEAL")
	end  function
    public function ptREQR_DEALED()
	    ptREQR_DEALED = getreqr_res("ptREQR_DEALED")
	end  function
    public function ptREQR_CUSTID()
	    ptREQR_CUSTID = getreqr_res("ptREQR_CUSTID")
	end  function
    public function ptREQR_SCHCUSTID()
	    ptREQR_SCHCUSTID = getreqr_res("ptREQR_SCHCUSTID")
	end  function
    public function ptREQR_TYPE()
	    ptREQR_TYPE = getreqr_res("ptREQR_TYPE")
	end  function
    public function ptREQR_ENVI()
	    ptREQR_ENVI = getreqr_res("ptREQR_ENVI")
	end  function
    public function ptREQR_FUN_DESC()
	    ptREQR_FUN_DESC = getreqr_res("ptREQR_FUN_DESC")
	end  function
    public function ptREQR_OPERATION()
	    ptREQR_OPERATION = getreqr_res("ptREQR_OPERATION")
	end  function
    public function ptREQR_RESULT()
	    ptREQR_RESULT = getreqr_res("ptREQR_RESULT")
	end  function
    public function ptREQR_ATTACH()
	    ptREQR_ATTACH = getreqr_res("ptREQR_ATTACH")
	end  function
    public function ptSEL_ALL()
	    ptSEL_ALL = getreqr_res("ptSEL_ALL")
	end  function
    public function ptSEL()
	    ptSEL = getreqr_res("ptSEL")
	end  function
    public function ptREQR_CONFTITLE()
	    ptREQR_CONFTITLE = getreqr_res("ptREQR_CONFTITLE")
	end  function
    ''' <summary>
    ''' The button texts resolve at call time, so they follow the current resource language when
    ''' utils.getRes applies one.
    ''' </summary>
    public function ptBTN_UPDSTATE()
	    ptBTN_UPDSTATE = getreqr_res("ptBTN_UPDSTATE")
	end  function
    public function ptBTN_HISTORY()
	    ptBTN_HISTORY = getreqr_res("ptBTN_HISTORY")
	end  function
    public function ptBTN_VIEWBUG()
	    ptBTN_VIEWBUG = getreqr_res("ptBTN_VIEWBUG")
	end  function
    public function ptAttachFiles()
	    ptAttachFiles = getreqr_res("ptAttachFiles")
	end  function
    public function ptTESTITEM()
        ptTESTITEM = getreqr_res("ptTESTITEM")
    end function
	public function ptTEST_RESULT()
	    ptTEST_RESULT = getreqr_res("ptTEST_RESULT")
	end function
	public function ptCONF_RESULT()
	    ptCONF_RESULT = getreqr_res("ptCONF_RESULT")
	end function
	public function ptTESTCHKR()
	    ptTESTCHKR = getreqr_res("ptTESTCHKR")
	end function
	public function ptMEMO2()
	    ptMEMO2 = getreqr_res("ptMEMO2")
	end function
	public function ptNOPASSMEMO()
	    ptNOPASSMEMO = getreqr_res("ptNOPASSMEMO")
	end function
 ' define the text,please user function "getRes" on res class.
 public function ptDESC()
       ' The date and state labels below are looked up the same way. ptREQR_CHAGESTATE keeps its
       ' spelling in both the function name and the key.
       ptDESC = getreqr_res("ptDESC")
    end function
  public function ptDTSTART()
       ptDTSTART = getreqr_res("ptDTSTART")
    end function
  public function ptDTEND()
       ptDTEND = getreqr_res("ptDTEND")
    end function
  public function ptDTINSERT()
       ptDTINSERT = getreqr_res("ptDTINSERT")
    end function
  public function ptREQR_ADDDATE()
       ptREQR_ADDDATE = getreqr_res("ptREQR_ADDDATE")
    end function
  public function ptDTCONF()
       ptDTCONF = getreqr_res("ptDTCONF")
    end function
  public function ptDTTEST()
      ptDTTEST = getreqr_res("ptDTTEST")
    end function
  public function ptDTACT()
      ptDTACT = getreqr_res("ptDTACT")
    end function
  public function ptORDER()
       ptORDER = getreqr_res("ptORDER")
    end function
  public function ptLANGUAGE()
       ptLANGUAGE = getreqr_res("ptLANGUAGE")
    end function
  public function ptREQR_STATE()
       ptREQR_STATE = getreqr_res("ptREQR_STATE")
    end function
  public function ptREQR_CURSTATE()
       ptREQR_CURSTATE = getreqr_res("ptREQR_CURSTATE")
    end function
  public function ptREQR_CHAGESTATE()
       ptREQR_CHAGESTATE = getreqr_res("ptREQR_CHAGESTATE")
    end function
  public function ptHIS_ACT()
       ptHIS_ACT = getreqr_res("ptHIS_ACT")
    end function
  public function ptREQR_ADDMORE()
       ptREQR_ADDMORE = getreqr_res("ptREQR_ADDMORE")
    end function
  public function ptTEST_SHOW()
       ptTEST_SHOW = getreqr_res("ptTEST_SHOW")
    end function
  public function ptSCHWord()
       ptSCHWord = getreqr_res("ptSCHWord")
    end function
  ''' <summary>
  ''' The ptLOG_* accessors include ptLOG_C42 between C4 and C5. A new log text needs both a
  ''' reqr_res key and a matching accessor.
  ''' </summary>
  public function ptLOG_CADD()
       ptLOG_CADD = getreqr_res("ptLOG_CADD")
    end function
  public function ptLOG_CEDIT()
       ptLOG_CEDIT = getreqr_res("ptLOG_CEDIT")
    end function
  public function ptLOG_CDEL()
       ptLOG_CDEL = getreqr_res("ptLOG_CDEL")
    end function
  public function ptLOG_C2()
       ptLOG_C2 = getreqr_res("ptLOG_C2")
    end function
  public function ptLOG_C3()
       ptLOG_C3 = getreqr_res("ptLOG_C3")
    end function
  public function ptLOG_C4()
       ptLOG_C4 = getreqr_res("ptLOG_C4")
    end function
  public function ptLOG_C42()
       ptLOG_C42 = getreqr_res("ptLOG_C42")
    end function
  public function ptLOG_C5()
       ptLOG_C5 = getreqr_res("ptLOG_C5")
    end function
  public function ptLOG_C6()
       ptLOG_C6 = getreqr_res("ptLOG_C6")
    end function
  public function ptLOG_C7()
       ptLOG_C7 = getreqr_res("ptLOG_C7")
    end function
  public function ptLOG_C8()
       ptLOG_C8 = getreqr_res("ptLOG_C8")
    end function
  public function ptLOG_C9()
       ptLOG_C9 = getreqr_res("ptLOG_C9")
    end function
  public function ptLOG_C10()
       ptLOG_C10 = getreqr_res("ptLOG_C10")
    end function
  public function ptLOG_C11()
       ptLOG_C11 = getreqr_res("ptLOG_C11")
    end function
  public function ptLOG_C12()
       ptLOG_C12 = getreqr_res("ptLOG_C12")
    end function
  public function ptLOG_CA()
       ptLOG_CA = getreqr_res("ptLOG_CA")
    end function
  public function ptLOG_CC()
       ptLOG_CC = getreqr_res("ptLOG_CC")
    end function
  public function ptLOG_CG()
       ptLOG_CG = getreqr_res("ptLOG_CG")
    end function
  ''' <summary>
  ''' The file and search log texts follow the same naming, so the key string must match the
  ''' resource file exactly, including case as the resource lookup treats it.
  ''' </summary>
  public function ptLOG_CHFILELIST()
      ptLOG_CHFILELIST = getreqr_res("ptLOG_CHFILELIST")
   end function
  public function ptLOG_CHFILEUPLOAD()
      ptLOG_CHFILEUPLOAD = getreqr_res("ptLOG_CHFILEUPLOAD")
   end function
  public function ptLOG_CHFILEDEL()
       ptLOG_CHFILEDEL = getreqr_res("ptLOG_CHFILEDEL")
    end function
  public function ptLOG_CHSEARCH()
      ptLOG_CHSEARCH = getreqr_res("ptLOG_CHSEARCH")
   end function
  public function ptSchKeyDesc()
       ptSchKeyDesc = getreqr_res("ptSchKeyDesc")
    end function
  public function ptREQRlistDesc()
       ptREQRlistDesc = getreqr_res("ptREQRlistDesc")
    end function
  public function ptREQRTaskDesc()
       ptREQRTaskDesc = getreqr_res("ptREQRTaskDesc")
    end function
  public function ptTaskName()
       ptTaskName = getreqr_res("ptTaskName")
    end function
  public function ptCONVERT_MSG()
	ptCONVERT_MSG = getreqr_res("ptCONVERT_MSG")
  end function
  public function ptREQR_BUGR_CONVERT()
     ptREQR_BUGR_CONVERT = getreqr_res("ptREQR_BUGR_CONVERT")
  end function
  ''' <summary>
  ''' This is the last accessor; like the rest, it returns whatever utils.getRes yields for its key.
  ''' </summary>
  public function ptALLBROW_REQR_MSG()
     ptALLBROW_REQR_MSG = getreqr_res("ptALLBROW_REQR_MSG")
  end function

end class
