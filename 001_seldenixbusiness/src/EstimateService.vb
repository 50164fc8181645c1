' Builds the edit-form and workflow configuration for two record forms that share one state cycle,
' and lists the projects a user may handle. Each init function points the shared editlib and
' Workflow objects at a project and form, then registers three things in order: named actions with
' the fields each carries, the form controls with resource-table captions, and the workflow
' transitions. The action codes used by the transitions (E_… in one form, P_… in the other) are
' the same strings registered as edit actions. The two list functions read getProjList rows and
' keep those that pass one inclusion test. One returns the kept ids as a comma-joined string; the
' other returns them as HTML option tags.
Imports seldenix.common.utils

Public Class EstimateService
inherits ProjectParamsPage 

	''' <summary>
	''' Shared by both init functions. Each init function reconfigures this instance through WEInit
	''' and the reset calls before adding its own actions and controls.
	''' </summary>
	Public editlib As New seldenix.common.EditPage
	''' <summary>
	''' Holds the state-transition table. Both init functions rebuild it through WKSInit and
	''' WKSResetActionsArray before adding rows.
	''' </summary>
	Public Workflow As New seldenix.common.WorkflowPage

	
	''' <summary>
	''' Configures the form whose action codes start with E_. Actions are registered first, then
	''' controls, then workflow rows. sUguid is only used as the value passed to the two user-select
	''' controls. oHost is handed to WEInit and is not given to the workflow object.
	''' </summary>
	Function esti_edit_init(sPguid,sUguid,sForm,sPathRoot, byRef oHost)
		call editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
		' Nine actions are added after this call, against the 20 passed here.
		call editlib.WEResetActionsArray(20)
		' Both the action table here and the workflow table below begin with an all-empty entry.
		call editlib.WEAddAction("","","")
		' The code pattern is E_<from state>_<to state>, so E__N has an empty from-state and ends
		' in N, matching the SUBMIT workflow row. Plain names, names in square brackets and names
		' in angle brackets are mixed in one comma list. Each name corresponds to a control
		' registered below by its first argument.
		call editlib.WEAddAction("SUBMIT","E__N","fileguid,[estimate_chance],[estimate_size],[estimate_evidence],[apply_memo],<estimate_uguid>,[estimate_worktime],[new_worktime_warp],<estimate_time>,[estimate_finishdate],[new_span_warp],[new_max_worktime],<pguid>,<vguid>,<state>,<assigned_worktime_warp>,<old_estimate_worktime_warp>,<forcast_worktime_warp>,<assigned_span_warp>,<old_estimate_span_warp>,<forcast_span_warp>,<finished_worktime_progress>,<assigned_worktime>,<used_worktime>,<uncheck_worktime>,<startdate>,<old_confirm_uguid>,<old_confirm_time>,<old_estimate_size>,<old_estimate_worktime>,<old_estimate_finishdate>,<finished_worktime>,<plan_use_worktime>,<plan_use_worktime_progress>,<used_worktime_progress>,<assigned_span>,<old_estimate_span>,<used_span>,<forcast_worktime>,<forcast_span>,<used_worktime_warp>,<finished_worktime_progress_warp>,<used_span_warp>,<total_reqr>,<todo_reqr>,<doing_reqr>,<done_reqr>,<cancel_reqr>,<total_bugr>,<todo_bugr>,<doing_bugr>,<done_bugr>,<cancel_bugr>")
		' This is one of the actions whose workflow row names sadmin in the sixth and seventh
		' arguments (N_O, N_W, O_W). Each of them carries only the three new thresholds, iscontrol
		' and the confirm fields. The actions whose row names padmin (SUBMIT, N_N, W_N) carry the
		' full list instead.
		call editlib.WEAddAction("MODIFY","E_N_O","[new_worktime_warp],[new_span_warp],[new_max_worktime],[iscontrol],[confirm_memo],<confirm_uguid>,<confirm_time>")
		
		' Staying in state N repeats the SUBMIT field list exactly, so a new field added to the
		' submit list has to be added here and to E_W_N as well.
		call editlib.WEAddAction("MODIFY","E_N_N","fileguid,[estimate_chance],[estimate_size],[estimate_evidence],[apply_memo],<estimate_uguid>,[estimate_worktime],[new_worktime_warp],<estimate_time>,[estimate_finishdate],[new_span_warp],[new_max_worktime],<pguid>,<vguid>,<state>,<assigned_worktime_warp>,<old_estimate_worktime_warp>,<forcast_worktime_warp>,<assigned_span_warp>,<old_estimate_span_warp>,<forcast_span_warp>,<finished_worktime_progress>,<assigned_worktime>,<used_worktime>,<uncheck_worktime>,<startdate>,<old_confirm_uguid>,<old_confirm_time>,<old_estimate_size>,<old_estimate_worktime>,<old_estimate_finishdate>,<finished_worktime>,<plan_use_worktime>,<plan_use_worktime_progress>,<used_worktime_progress>,<assigned_span>,<old_estimate_span>,<used_span>,<forcast_worktime>,<forcast_span>,<used_worktime_warp>,<finished_worktime_progress_warp>,<used_span_warp>,<total_reqr>,<todo_reqr>,<doing_reqr>,<done_reqr>,<cancel_reqr>,<total_bugr>,<todo_bugr>,<doing_bugr>,<done_bugr>,<cancel_bugr>")
		call editlib.WEAddAction("MODIFY","E_N_W","[new_worktime_warp],[new_span_warp],[new_max_worktime],[iscontrol],[confirm_memo],<confirm_uguid>,<confirm_time>")
		
		' This moves a record from W back to N and resends the whole submitted field set,
		' identical to E__N and E_N_N.
		call editlib.WEAddAction("MODIFY","E_W_N","fileguid,[estimate_chance],[estimate_size],[estimate_evidence],[apply_memo],<estimate_uguid>,[estimate_worktime],[new_worktime_warp],<estimate_time>,[estimate_finishdate],[new_span_warp],[new_max_worktime],<pguid>,<vguid>,<state>,<assigned_worktime_warp>,<old_estimate_worktime_warp>,<forcast_worktime_warp>,<assigned_span_warp>,<old_estimate_span_warp>,<forcast_span_warp>,<finished_worktime_progress>,<assigned_worktime>,<used_worktime>,<uncheck_worktime>,<startdate>,<old_confirm_uguid>,<old_confirm_time>,<old_estimate_size>,<old_estimate_worktime>,<old_estimate_finishdate>,<finished_worktime>,<plan_use_worktime>,<plan_use_worktime_progress>,<used_worktime_progress>,<assigned_span>,<old_estimate_span>,<used_span>,<forcast_worktime>,<forcast_span>,<used_worktime_warp>,<finished_worktime_progress_warp>,<used_span_warp>,<total_reqr>,<todo_reqr>,<doing_reqr>,<done_reqr>,<cancel_reqr>,<total_bugr>,<todo_bugr>,<doing_bugr>,<done_bugr>,<cancel_bugr>")
		' From O the only registered move is to W, and it uses the same short confirm-field list
		' as E_N_O and E_N_W.
		call editlib.WEAddAction("MODIFY","E_O_W","[new_worktime_warp],[new_span_warp],[new_max_worktime],[iscontrol],[confirm_memo],<confirm_uguid>,<confirm_time>")
		
		' UNLOCK and DELETE carry empty field lists. Their workflow rows below also leave the
		' from-state and to-state blank.
		call editlib.WEAddAction("UNLOCK","E_UNLOCK","")
		call editlib.WEAddAction("DELETE","E_DELETE_D","")

		' Fifty-nine controls are added after this call, one below the 60 passed here.
		call editlib.WEResetControlsArray(60)
		' The first argument of each control is the name used in the action field lists above. The
		' second is passed separately and differs from it only for fileguid and the two …1
		' controls.
		call editlib.WEAddControl("pguid","pguid","select","PROJ","VARCHAR",getRes("ptest_res","ptPROJ_NAME"),"" ,false,"width:120px","")
		call editlib.WEAddControl("vguid","vguid","select","PVER","VARCHAR",getRes("ptest_res","ptVER_VALID"),"" ,false,"width:120px","")
		call editlib.WEAddControl("state","state","STATE","ESTIMATE","VARCHAR",getRes("bugr_res","ptBUGR_CURSTATE"),"" ,false,"width:80px","")
		' The *_warp and *_progress DOUBLE controls pass "Y" as the last argument with the
		' fourteenth left empty. The worktime DOUBLE controls do the reverse, passing "Y"
		' fourteenth and leaving the last empty.
		call editlib.WEAddControlExt("assigned_worktime_warp","assigned_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmEffort_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("old_estimate_worktime_warp","old_estimate_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort_warp") ,"",false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("forcast_worktime_warp","forcast_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmForcast_effort_warp"),"",false,"width:120px","",true,true,"","","","","Y")
		' A second control bound to old_estimate_worktime_warp under another first argument. That
		' first argument does not occur in any action field list of this form.
		call editlib.WEAddControlExt("old_confirm_effort_warp1","old_estimate_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort_warp"),"",false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("assigned_span_warp","assigned_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmProgress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("old_estimate_span_warp","old_estimate_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_progress_warp"),"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("forcast_span_warp","forcast_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmForcast_progress_warp"),"" ,false,"width:120px","",true,true,"","","","","Y")
		' Same arrangement as the …1 control above, here for old_estimate_span_warp.
		call editlib.WEAddControlExt("old_confirm_progress_warp1","old_estimate_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_progress_warp"),"",false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("finished_worktime_progress","finished_worktime_progress","INPUT","DOUBLE","INT",getRes("pman_res","pmProgress") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		' The fourteenth argument is "Y" for assigned_worktime, used_worktime, uncheck_worktime
		' and the other worktime totals registered with WEAddControlExt.
		call editlib.WEAddControlExt("assigned_worktime","assigned_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmWorktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControlExt("used_worktime","used_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmWorktime2") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControlExt("uncheck_worktime","uncheck_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmUncheck_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		' The date and time controls use UCONTROL with a DATE or TIME subtype and a DATE column
		' type.
		call editlib.WEAddControl("startdate","startdate","UCONTROL","DATE","DATE",getRes("pman_res","proj_start_date") ,"" ,false,"width:120px","")
		' MSGPMEM selects are used for every user-id field on this form: old_confirm_uguid,
		' estimate_uguid and confirm_uguid.
		call editlib.WEAddControl("old_confirm_uguid","old_confirm_uguid","SELECT","MSGPMEM","VARCHAR",getRes("pman_res","pmOld_confirm_uguid") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("old_confirm_time","old_confirm_time","UCONTROL","TIME","DATE",getRes("pman_res","pmOld_confirm_time") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("old_estimate_size","old_estimate_size","INPUT","NUMBER","INT",getRes("pman_res","pmOld_confirm_size") ,"" ,false,"width:120px","")
		call editlib.WEAddControlExt("old_estimate_worktime","old_estimate_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControl("old_estimate_finishdate","old_estimate_finishdate","UCONTROL","DATE","DATE",getRes("pman_res","pmProj_endtime") ,"" ,false,"width:120px","")
		' The ten requirement and bug counters that follow are plain NUMBER/INT inputs. They
		' appear only inside angle brackets in the action field lists.
		call editlib.WEAddControl("total_reqr","total_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmTotal_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("todo_reqr","todo_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmTodo_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("doing_reqr","doing_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmDoing_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("done_reqr","done_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmDone_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("cancel_reqr","cancel_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmCancel_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("total_bugr","total_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmTotal_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("todo_bugr","todo_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmTodo_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("doing_bugr","doing_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmDoing_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("done_bugr","done_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmDone_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("cancel_bugr","cancel_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmCancel_bugr") ,"" ,false,"width:120px","")
		' estimate_chance is the only TEXT/NVARCHAR single-line input on this form. Its eleventh
		' argument is false, where the numeric inputs pass true.
		call editlib.WEAddControlExt("estimate_chance","estimate_chance","INPUT","TEXT","NVARCHAR",getRes("pman_res","pmEstimate_chance"),"" ,false,"width:120px","",false,true,"","","","","")
		
		' The caller's sUguid goes into the sixteenth argument, the same slot where the time
		' controls below pass Now().
		call editlib.WEAddControlExt("estimate_uguid","estimate_uguid","SELECT","MSGPMEM","VARCHAR",getRes("pman_res","pmEstimate_uguid") ,"" ,false,"width:120px","",false,true,"","","",sUguid,"")

		' Now() is evaluated when this function runs, so the value handed over is the moment the
		' form configuration was built.
		call editlib.WEAddControlExt("estimate_time","estimate_time","UCONTROL","TIME","DATE",getRes("pman_res","pm_apply_time") ,"" ,false,"width:120px","",false,false,"","","",Now(),"")
		' The seventh argument is "1000000" here. Together with the "0","0" in the fifteenth and
		' sixteenth slots, estimate_size is the only one of the four entry controls in this group
		' that is configured with those values.
		call editlib.WEAddControlExt("estimate_size","estimate_size","INPUT","NUMBER","INT",getRes("pman_res","pmEstimate_size") ,"1000000" ,false,"width:120px","",false,false,"","","0","0","")
		' Registered with the same caption resource as old_estimate_worktime
		' (pmOld_confirm_effort). The only differences are the "100000000" seventh argument and
		' the "0","0" pair.
		call editlib.WEAddControlExt("estimate_worktime","estimate_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort") ,"100000000",false,"width:120px","",true,true,"","Y","0","0","")
		call editlib.WEAddControl("estimate_finishdate","estimate_finishdate","UCONTROL","DATE","DATE",getRes("pman_res","pmEstimate_finishdate") ,"" ,false,"width:120px","")
		
		' The two new threshold inputs pass "10000" where the worktime inputs pass larger values.
		' They also end with "Y" like the other warp controls.
		call editlib.WEAddControlExt("new_worktime_warp","new_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmNew_effort_warp") ,"10000",false,"width:120px","",true,true,"","","0","0","Y")
		call editlib.WEAddControlExt("new_span_warp","new_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmNew_progress_warp") ,"10000",false,"width:120px","",true,true,"","","0","0","Y")
		' new_max_worktime takes "0" in the fifteenth slot but leaves the sixteenth empty, unlike
		' the two thresholds above, which fill both.
		call editlib.WEAddControlExt("new_max_worktime","new_max_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmNew_max_worktime"),"1000000" ,false,"width:120px","",true,true,"","Y","0","","")

		' Multi-line text fields use MEDIT with a 730px width, a 40px height and a colspan=7 cell
		' attribute, and pass "65535" in the seventh slot.
		call editlib.WEAddControl("estimate_evidence","estimate_evidence","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmEstimate_evidence") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("apply_memo","apply_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmApply_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		' Bound to the fileguid name used in the action lists but given the second argument
		' attachfiles0. The fourteenth argument "ESTI" differs from the "PROJ" used by the other
		' form.
		call editlib.WEAddControlExt("fileguid","attachfiles0","UCONTROL","FILES","VARCHAR",getRes("bugr_res","ptBUGR_ATTACH") ,"" ,false,"","colspan=7",false,true,"","ESTI","","","")

		' In this form iscontrol appears only in the short confirm-field lists, not in the submit
		' list.
		call editlib.WEAddControl("iscontrol","iscontrol","CHECKBOX","CHECK","VARCHAR",getRes("pman_res","pmIscontrol") ,"" ,false,"width:120px","")
      
		call editlib.WEAddControl("confirm_memo","confirm_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmConfirm_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		' Both confirm-side controls receive values computed from the caller (sUguid and Now()),
		' mirroring estimate_uguid and estimate_time.
		call editlib.WEAddControlExt("confirm_uguid","confirm_uguid","SELECT","MSGPMEM","VARCHAR",getRes("pman_res","pmConfirm_uguid") ,"" ,false,"width:120px","",false,false,"","","",sUguid,"")
		call editlib.WEAddControlExt("confirm_time","confirm_time","UCONTROL","TIME","DATE",getRes("pman_res","pmConfirm_time") ,"" ,false,"width:120px","",false,false,"","","",Now(),"")

		' Everything from here to the end of the control list appears only inside angle brackets
		' in the full action field lists.
		call editlib.WEAddControlExt("plan_use_worktime","plan_use_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmPan_use_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControlExt("plan_use_worktime_progress","plan_use_worktime_progress","INPUT","DOUBLE","INT",getRes("pman_res","pmPlan_use_worktime_progress") ,"",false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("used_worktime_progress","used_worktime_progress","INPUT","DOUBLE","INT",getRes("pman_res","pmUsed_worktime_progress") ,"",false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControl("assigned_span","assigned_span","INPUT","NUMBER","INT",getRes("pman_res","pmAssigned_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("old_estimate_span","old_estimate_span","INPUT","NUMBER","INT",getRes("pman_res","pmOld_estimate_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("used_span","used_span","INPUT","NUMBER","INT",getRes("pman_res","pmUsed_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControlExt("forcast_worktime","forcast_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmForcast_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControl("forcast_span","forcast_span","INPUT","NUMBER","INT",getRes("pman_res","pmForcast_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControlExt("used_worktime_warp","used_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmUsed_worktime_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("finished_worktime_progress_warp","finished_worktime_progress_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmFinished_worktime_progress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("used_span_warp","used_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmUsed_span_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("finished_worktime","finished_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmFnished_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")

		' Receives the same project, form and root as WEInit, but no host object.
		call Workflow.WKSInit(sPguid, sForm, sPathRoot)
		' Exactly nine workflow rows follow.
		call Workflow.WKSResetActionsArray(9)
		' The two comma lists pair up by position: [system] with g_pcheck, and [project] with
		' proj_pstate, padmin and sadmin. Both lists must keep the same number of entries. The
		' same two permission names are the ones the project-list functions below test with
		' getUPerm.
		call Workflow.WKSAddAction("","","","","","[system],[project],[project],[project]","g_pcheck,proj_pstate,padmin,sadmin","","","")
		' The arguments are action kind, from-state, code, to-state, caption resource, then two
		' group/permission pairs. The from-state is empty for SUBMIT, consistent with the E__N
		' code.
		call Workflow.WKSAddAction("SUBMIT","","E__N","N",getRes("infolist_res","ESTIMATEACTION_E__N"),"[project]","padmin","[project]","sadmin","")
		' Staying in N names padmin first and sadmin second. The three transitions out of N to W
		' or O reverse that order.
		call Workflow.WKSAddAction("MODIFY","N","E_N_N","N",getRes("infolist_res","ESTIMATEACTION_E_N_N"),"[project]","padmin","[project]","sadmin","")
		' From N to W the first pair names sadmin and the second names padmin, the reverse of
		' E_N_N.
		call Workflow.WKSAddAction("MODIFY","N","E_N_W","W",getRes("infolist_res","ESTIMATEACTION_E_N_W"),"[project]","sadmin","[project]","padmin","")
		' The last argument is "Y" only on E_N_O, E_O_W and E_W_N, the three rows that move
		' between the N, O and W states.
		call Workflow.WKSAddAction("MODIFY","N","E_N_O","O",getRes("infolist_res","ESTIMATEACTION_E_N_O"),"[project]","sadmin","[project]","padmin","Y")

		' O has one outgoing row, and it leads to W.
		call Workflow.WKSAddAction("MODIFY","O","E_O_W","W",getRes("infolist_res","ESTIMATEACTION_E_O_W"),"[project]","sadmin","[project]","padmin","Y")
		
		' The only row leaving W, and it returns to N. This lets a record cycle N → W → N or N → O
		' → W → N.
		call Workflow.WKSAddAction("MODIFY","W","E_W_N","N",getRes("infolist_res","ESTIMATEACTION_E_W_N"),"[project]","padmin","[project]","sadmin","Y")

		' Two positional pairs again: padmin with lockuguid and sadmin with pauseuguid, each under
		' proj_state. All four lists here must keep two entries.
		call Workflow.WKSAddAction("UNLOCK","","E_UNLOCK","",getRes("infolist_res","ESTIMATEACTION_E_UNLOCK"),"[project],[project]","padmin,sadmin","proj_state,proj_state","lockuguid,pauseuguid","")
		' DELETE lists only padmin and leaves the second group/permission pair empty.
		call Workflow.WKSAddAction("DELETE","","E_DELETE_D","",getRes("infolist_res","ESTIMATEACTION_E_DELETE_D"),"[project]","padmin","","","")
	End Function

	''' <summary>
	''' Same three-stage setup as esti_edit_init, but with P_ codes, PROJSTATEACTION captions and
	''' extra narrative text fields. The state letters and the padmin/sadmin split are the same.
	''' </summary>
	Function proj_state_edit_init(sPguid,sUguid,sForm,sPathRoot, byRef oHost)
		call editlib.WEInit(sPguid, sForm, sPathRoot, oHost)
		call editlib.WEResetActionsArray(20)
		call editlib.WEAddAction("","","")
		' Besides the metric fields shared with the E form, this list carries report_date and the
		' narrative MEDIT fields, and ends with correct_step. Several of them are plain names
		' without brackets. new_max_worktime and iscontrol sit in angle brackets here.
		call editlib.WEAddAction("SUBMIT","P__N","fileguid,[estimate_chance],[report_date],<estimate_uguid>,<estimate_time>,<new_max_worktime>,<iscontrol>,[production],[problem],impact_promise,key_action,resource_state,review_proj_num,review_effort,rework_effort,verify_effort,need_review_proj_num,need_rework_proj,review_memo,backup_memo,config_manage_memo,risk_memo,comm_memo, cooperate_memo,team_memo,need_support,<pguid>,<vguid>,<state>,<assigned_worktime_warp>,<old_estimate_worktime_warp>,<forcast_worktime_warp>,<assigned_span_warp>,<old_estimate_span_warp>,<forcast_span_warp>,<finished_worktime_progress>,<assigned_worktime>,<used_worktime>,<uncheck_worktime>,<startdate>,<old_confirm_uguid>,<old_confirm_time>,<old_estimate_size>,<old_estimate_worktime>,<old_estimate_finishdate>,<finished_worktime>,<plan_use_worktime>,<plan_use_worktime_progress>,<used_worktime_progress>,<assigned_span>,<old_estimate_span>,<used_span>,<forcast_worktime>,<forcast_span>,<used_worktime_warp>,<finished_worktime_progress_warp>,<used_span_warp>,<total_reqr>,<todo_reqr>,<doing_reqr>,<done_reqr>,<cancel_reqr>,<total_bugr>,<todo_bugr>,<doing_bugr>,<done_bugr>,<cancel_bugr>,correct_step")
		
		' The P confirm actions carry only the confirm memo, user and time. They have none of the
		' threshold or iscontrol fields that the E confirm actions include.
		call editlib.WEAddAction("MODIFY","P_N_O","[confirm_memo],<confirm_uguid>,<confirm_time>")
		call editlib.WEAddAction("MODIFY","P_N_N","fileguid,[estimate_chance],[report_date],<estimate_uguid>,<estimate_time>,<new_max_worktime>,<iscontrol>,[production],[problem],impact_promise,key_action,resource_state,review_proj_num,review_effort,rework_effort,verify_effort,need_review_proj_num,need_rework_proj,review_memo,backup_memo,config_manage_memo,risk_memo,comm_memo, cooperate_memo,team_memo,need_support,<pguid>,<vguid>,<state>,<assigned_worktime_warp>,<old_estimate_worktime_warp>,<forcast_worktime_warp>,<assigned_span_warp>,<old_estimate_span_warp>,<forcast_span_warp>,<finished_worktime_progress>,<assigned_worktime>,<used_worktime>,<uncheck_worktime>,<startdate>,<old_confirm_uguid>,<old_confirm_time>,<old_estimate_size>,<old_estimate_worktime>,<old_estimate_finishdate>,<finished_worktime>,<plan_use_worktime>,<plan_use_worktime_progress>,<used_worktime_progress>,<assigned_span>,<old_estimate_span>,<used_span>,<forcast_worktime>,<forcast_span>,<used_worktime_warp>,<finished_worktime_progress_warp>,<used_span_warp>,<total_reqr>,<todo_reqr>,<doing_reqr>,<done_reqr>,<cancel_reqr>,<total_bugr>,<todo_bugr>,<doing_bugr>,<done_bugr>,<cancel_bugr>,correct_step")
		
		call editlib.WEAddAction("MODIFY","P_N_W","[confirm_memo],<confirm_uguid>,<confirm_time>")
		
		' W back to N resends the same full list as P__N and P_N_N, so all three lists must change
		' together.
		call editlib.WEAddAction("MODIFY","P_W_N","fileguid,[estimate_chance],[report_date],<estimate_uguid>,<estimate_time>,<new_max_worktime>,<iscontrol>,[production],[problem],impact_promise,key_action,resource_state,review_proj_num,review_effort,rework_effort,verify_effort,need_review_proj_num,need_rework_proj,review_memo,backup_memo,config_manage_memo,risk_memo,comm_memo, cooperate_memo,team_memo,need_support,<pguid>,<vguid>,<state>,<assigned_worktime_warp>,<old_estimate_worktime_warp>,<forcast_worktime_warp>,<assigned_span_warp>,<old_estimate_span_warp>,<forcast_span_warp>,<finished_worktime_progress>,<assigned_worktime>,<used_worktime>,<uncheck_worktime>,<startdate>,<old_confirm_uguid>,<old_confirm_time>,<old_estimate_size>,<old_estimate_worktime>,<old_estimate_finishdate>,<finished_worktime>,<plan_use_worktime>,<plan_use_worktime_progress>,<used_worktime_progress>,<assigned_span>,<old_estimate_span>,<used_span>,<forcast_worktime>,<forcast_span>,<used_worktime_warp>,<finished_worktime_progress_warp>,<used_span_warp>,<total_reqr>,<todo_reqr>,<doing_reqr>,<done_reqr>,<cancel_reqr>,<total_bugr>,<todo_bugr>,<doing_bugr>,<done_bugr>,<cancel_bugr>,correct_step")
		
		call editlib.WEAddAction("MODIFY","P_O_W","[confirm_memo],<confirm_uguid>,<confirm_time>")
		call editlib.WEAddAction("UNLOCK","P_UNLOCK","")
		call editlib.WEAddAction("DELETE","P_DELETE_D","")

		' Seventy-three controls are added after this call, against the 80 passed here.
		call editlib.WEResetControlsArray(80)
		call editlib.WEAddControl("pguid","pguid","select","PROJ","VARCHAR",getRes("ptest_res","ptPROJ_NAME"),"" ,false,"width:120px","")
		call editlib.WEAddControl("vguid","vguid","select","PVER","VARCHAR",getRes("ptest_res","ptVER_VALID"),"" ,false,"width:120px","")
		call editlib.WEAddControl("state","state","STATE","ESTIMATE","VARCHAR",getRes("bugr_res","ptBUGR_CURSTATE"),"" ,false,"width:80px","")
		call editlib.WEAddControlExt("assigned_worktime_warp","assigned_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmEffort_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("old_estimate_worktime_warp","old_estimate_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("forcast_worktime_warp","forcast_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmForcast_effort_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		' Like the …1 control in the E form it binds old_estimate_worktime_warp, but under the
		' first argument old_estimate_worktime_warp1 instead of old_confirm_effort_warp1.
		call editlib.WEAddControlExt("old_estimate_worktime_warp1","old_estimate_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("assigned_span_warp","assigned_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmProgress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("old_estimate_span_warp","old_estimate_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_progress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("forcast_span_warp","forcast_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmForcast_progress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("old_confirm_progress_warp1","old_estimate_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_progress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("finished_worktime_progress","finished_worktime_progress","INPUT","DOUBLE","INT",getRes("pman_res","pmProgress") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("assigned_worktime","assigned_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmWorktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControlExt("used_worktime","used_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmWorktime2") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControlExt("uncheck_worktime","uncheck_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmUncheck_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControl("startdate","startdate","UCONTROL","DATE","DATE",getRes("pman_res","proj_start_date") ,"" ,false,"width:120px","")
		' The same field as in the E form, but captioned from Proj_File_Checkuser. Captions can
		' differ between the forms while the field names stay the same.
		call editlib.WEAddControl("old_confirm_uguid","old_confirm_uguid","SELECT","MSGPMEM","VARCHAR",getRes("pman_res","Proj_File_Checkuser") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("old_confirm_time","old_confirm_time","UCONTROL","TIME","DATE",getRes("pman_res","Proj_File_ConfirmTime") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("old_estimate_size","old_estimate_size","INPUT","NUMBER","INT",getRes("pman_res","pmOld_confirm_size") ,"" ,false,"width:120px","")
		call editlib.WEAddControlExt("old_estimate_worktime","old_estimate_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmOld_confirm_effort") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControl("old_estimate_finishdate","old_estimate_finishdate","UCONTROL","DATE","DATE",getRes("pman_res","pmProj_endtime") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("total_reqr","total_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmTotal_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("todo_reqr","todo_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmTodo_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("doing_reqr","doing_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmDoing_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("done_reqr","done_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmDone_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("cancel_reqr","cancel_reqr","INPUT","NUMBER","INT",getRes("pman_res","pmCancel_reqr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("total_bugr","total_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmTotal_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("todo_bugr","todo_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmTodo_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("doing_bugr","doing_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmDoing_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("done_bugr","done_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmDone_bugr") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("cancel_bugr","cancel_bugr","INPUT","NUMBER","INT",getRes("pman_res","pmCancel_bugr") ,"" ,false,"width:120px","")
		' estimate_chance keeps its field name but takes its caption from the cateman_res table
		' instead of pman_res.
		call editlib.WEAddControlExt("estimate_chance","estimate_chance","INPUT","TEXT","NVARCHAR",getRes("cateman_res","REPORTTIME_name") ,"" ,false,"width:120px","",false,true,"","","","","")
		' DateAdd with -1 days gives the moment 24 hours before the call. For example, a call at
		' 09:30 hands over 09:30 of the previous day. estimate_time below uses the same
		' expression.
		call editlib.WEAddControlExt("report_date","report_date","UCONTROL","DATE","DATE",getRes("pman_res","msVC_BugrDate") ,"" ,false,"width:120px","",false,false,"","","",DateAdd("d",-1,Now()),"")
		call editlib.WEAddControlExt("estimate_uguid","estimate_uguid","SELECT","MSGPMEM","VARCHAR",getRes("pman_res","msVC_BugrUser") ,"" ,false,"width:120px","",false,true,"","","",sUguid,"")
		call editlib.WEAddControlExt("estimate_time","estimate_time","UCONTROL","TIME","DATE",getRes("pman_res","rpt_reportdatetime") ,"" ,false,"width:120px","",false,false,"","","",DateAdd("d",-1,Now()),"")
		call editlib.WEAddControl("iscontrol","iscontrol","CHECKBOX","CHECK","VARCHAR",getRes("pman_res","pmIscontrol") ,"" ,false,"width:120px","")
		' The same control settings as in the E form, although here the name appears only inside
		' angle brackets in the action lists.
		call editlib.WEAddControlExt("new_max_worktime","new_max_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmNew_max_worktime"),"1000000" ,false,"width:120px","",true,true,"","Y","0","","")
		call editlib.WEAddControl("production","production","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmProduction") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("problem","problem","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmProblem") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("impact_promise","impact_promise","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmImpact_promise") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("key_action","key_action","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmKey_action") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("resource_state","resource_state","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmResource_state") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		' The counts and effort inputs pass "0","0" in the fifteenth and sixteenth slots, like
		' estimate_size in the E form.
		call editlib.WEAddControlExt("review_proj_num","review_proj_num","INPUT","NUMBER","INT",getRes("pman_res","pmReview_proj_num") ,"10000" ,false,"width:120px","",true,true,"","","0","0","")
		call editlib.WEAddControlExt("review_effort","review_effort","INPUT","DOUBLE","INT",getRes("pman_res","pmReview_effort") ,"1000000" ,false,"width:120px","",true,true,"","Y","0","0","")
		call editlib.WEAddControlExt("rework_effort","rework_effort","INPUT","DOUBLE","INT",getRes("pman_res","pmRework_effort") ,"1000000" ,false,"width:120px","",true,true,"","Y","0","0","")
		call editlib.WEAddControlExt("verify_effort","verify_effort","INPUT","DOUBLE","INT",getRes("pman_res","pmVerify_effort") ,"1000000" ,false,"width:120px","",true,true,"","Y","0","0","")
		' These two text fields are narrower (350px, colspan=3) and pass "200" in the seventh
		' slot, where the other memo fields pass "65535".
		call editlib.WEAddControl("need_review_proj_num","need_review_proj_num","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmNeed_review_proj_num") ,"200" ,false,"width:350px;height:40px","colspan=3")
		call editlib.WEAddControl("need_rework_proj","need_rework_proj","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmNeed_rework_proj") ,"200" ,false,"width:350px;height:40px","colspan=3")
		call editlib.WEAddControl("review_memo","review_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmReview_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("backup_memo","backup_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmbackup_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("config_manage_memo","config_manage_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmConfig_manage_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("risk_memo","risk_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmRisk_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("comm_memo","comm_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmComm_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("cooperate_memo","cooperate_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmCooperate_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("team_memo","team_memo","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmTeam_memo") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControl("need_support","need_support","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmNeed_support") ,"65535" ,false,"width:730px;height:40px","colspan=7")

		' Same control as the E form's attachment field except for the fourteenth argument, "PROJ"
		' here versus "ESTI" there.
		call editlib.WEAddControlExt("fileguid","attachfiles0","UCONTROL","FILES","VARCHAR",getRes("bugr_res","ptBUGR_ATTACH") ,"" ,false,"","colspan=7",false,true,"","PROJ","","","")
		call editlib.WEAddControl("confirm_memo","confirm_memo","UCONTROL","MEDIT","NVARCHAR",getRes("ptest_res","pt_MEMO_CONF") ,"65535" ,false,"width:730px;height:40px","colspan=7")
		call editlib.WEAddControlExt("confirm_uguid","confirm_uguid","SELECT","MSGPMEM","VARCHAR",getRes("pman_res","Proj_File_Checkuser") ,"" ,false,"width:120px","",false,false,"","","",sUguid,"")
		call editlib.WEAddControlExt("confirm_time","confirm_time","UCONTROL","TIME","DATE",getRes("pman_res","Proj_File_ConfirmTime") ,"" ,false,"width:120px","",false,false,"","","",Now(),"")
		call editlib.WEAddControlExt("plan_use_worktime","plan_use_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmPan_use_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControlExt("plan_use_worktime_progress","plan_use_worktime_progress","INPUT","DOUBLE","INT",getRes("pman_res","pmPlan_use_worktime_progress") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("used_worktime_progress","used_worktime_progress","INPUT","DOUBLE","INT",getRes("pman_res","pmUsed_worktime_progress") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControl("assigned_span","assigned_span","INPUT","NUMBER","INT",getRes("pman_res","pmAssigned_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("old_estimate_span","old_estimate_span","INPUT","NUMBER","INT",getRes("pman_res","pmOld_estimate_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControl("used_span","used_span","INPUT","NUMBER","INT",getRes("pman_res","pmUsed_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControlExt("forcast_worktime","forcast_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmForcast_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		call editlib.WEAddControl("forcast_span","forcast_span","INPUT","NUMBER","INT",getRes("pman_res","pmForcast_span") ,"" ,false,"width:120px","")
		call editlib.WEAddControlExt("used_worktime_warp","used_worktime_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmUsed_worktime_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("finished_worktime_progress_warp","finished_worktime_progress_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmFinished_worktime_progress_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("used_span_warp","used_span_warp","INPUT","DOUBLE","INT",getRes("pman_res","pmUsed_span_warp") ,"" ,false,"width:120px","",true,true,"","","","","Y")
		call editlib.WEAddControlExt("finished_worktime","finished_worktime","INPUT","DOUBLE","INT",getRes("pman_res","pmFnished_worktime") ,"" ,false,"width:120px","",true,true,"","Y","","","")
		
		' Registered last, matching its position as the final name in the P__N, P_N_N and P_W_N
		' field lists.
		call editlib.WEAddControl("correct_step","correct_step","UCONTROL","MEDIT","NVARCHAR",getRes("pman_res","pmCorrect_step") ,"65535" ,false,"width:730px;height:40px","colspan=7")

		' This table mirrors the E form row for row, with P_ codes and PROJSTATEACTION captions.
		' Only the code strings and caption keys differ.
		call Workflow.WKSInit(sPguid, sForm, sPathRoot)
		call Workflow.WKSResetActionsArray(9)
		call Workflow.WKSAddAction("","","","","","[system],[project],[project],[project]","g_pcheck,proj_pstate,padmin,sadmin","","","")
		call Workflow.WKSAddAction("SUBMIT","","P__N","N",getRes("infolist_res","PROJSTATEACTION_P__N"),"[project]","padmin","[project]","sadmin","")
		call Workflow.WKSAddAction("MODIFY","N","P_N_N","N",getRes("infolist_res","PROJSTATEACTION_P_N_N"),"[project]","padmin","[project]","sadmin","")
		call Workflow.WKSAddAction("MODIFY","N","P_N_W","W",getRes("infolist_res","PROJSTATEACTION_P_N_W"),"[project]","sadmin","[project]","padmin","")
		call Workflow.WKSAddAction("MODIFY","N","P_N_O","O",getRes("infolist_res","PROJSTATEACTION_P_N_O"),"[project]","sadmin","[project]","padmin","Y")

		call Workflow.WKSAddAction("MODIFY","O","P_O_W","W",getRes("infolist_res","PROJSTATEACTION_P_O_W"),"[project]","sadmin","[project]","padmin","Y")
		
		call Workflow.WKSAddAction("MODIFY","W","P_W_N","N",getRes("infolist_res","PROJSTATEACTION_P_W_N"),"[project]","padmin","[project]","sadmin","Y")

		' As in the E form, padmin pairs with lockuguid and sadmin with pauseuguid, both under
		' proj_state.
		call Workflow.WKSAddAction("UNLOCK","","P_UNLOCK","",getRes("infolist_res","PROJSTATEACTION_P_UNLOCK"),"[project],[project]","padmin,sadmin","proj_state,proj_state","lockuguid,pauseuguid","")
		call Workflow.WKSAddAction("DELETE","","P_DELETE_D","",getRes("infolist_res","PROJSTATEACTION_P_DELETE_D"),"[project]","padmin","","","")
 
	End Function

	''' <summary>
	''' Returns the ids of qualifying projects from getProjList as one comma-joined string, with no
	''' leading comma. A project qualifies only if col(6) is "Y" and the user either matches col(4)
	''' or col(7) or holds a permission. getUadminProjListHtmlOptions repeats the same test, so the
	''' two must be changed together.
	''' </summary>
	function getUadminProjList(uguid,ovalue,bonlyvalid)
		dim result, col, pguid, b

		' The function name doubles as the accumulator. With no qualifying project it stays empty,
		' and the final trim leaves it that way.
		getUadminProjList=""

		' Each row is indexed by position: col(0) is the project id, col(2) the caption used by
		' the options variant, col(4) and col(7) are compared with the user id, and col(6) must be
		' "Y".
		result=getProjList()
		for each col in result
			pguid=col(0)
			b=false
			' Concatenating col(7) with "" forces a string comparison for that column, while
			' col(4) is compared as it comes. A row whose col(6) is not "Y" fails both branches
			' and is never included.
			if (col(4) = uguid or col(7) & "" = uguid) and col(6)="Y" then
				b=true
			elseif col(6)="Y" then
				' The empty project argument makes this a check not tied to one project. Because
				' of the ElseIf, the per-project check below runs only when this one fails.
				if getUPerm(uguid,"","g_pcheck") then
					b=true
				elseif getUPerm(uguid,pguid,"proj_pstate") then
					b=true
				end if
			end if
	
			if b then 
				' Each id is appended with a leading comma. For example, qualifying ids a and c
				' build ",a,c".
				getUadminProjList=getUadminProjList & "," & pguid
			end if
		next
		' Drops the first character when it is a comma, so ",a,c" becomes "a,c". An empty result
		' is left unchanged.
		if left(getUadminProjList,1)="," then getUadminProjList=right(getUadminProjList,len(getUadminProjList)-1)

	end function

	''' <summary>
	''' Produces one OPTION tag per qualifying project, using the same inclusion test as
	''' getUadminProjList. ovalue is a comma list of ids to mark SELECTED. oselected reports to the
	''' caller whether any of them matched.
	''' </summary>
	function getUadminProjListHtmlOptions(uguid,ovalue,ocaption,bonlyvalid, byref oselected)
		dim gethtmlList, result, col, pguid, b

		gethtmlList=""
		' Cleared before the loop, so the caller sees True only when this call wrote at least one
		' SELECTED option.
		oselected=false

		' A non-empty ocaption adds a leading option with an empty value. An empty ocaption leaves
		' the list with project entries only.
		if ocaption<>"" then
			gethtmlList=gethtmlList & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbcrlf
		end if
		
		result=getProjList()
		for each col in result
			pguid=col(0)
			
			b=false
			
			' Identical to the test in getUadminProjList, and it calls getUPerm in the same order.
			if (col(4) = uguid or col(7) & "" = uguid) and col(6)="Y" then
				b=true
			elseif col(6)="Y" then
				if getUPerm(uguid,"","g_pcheck") then
					b=true
				elseif getUPerm(uguid,pguid,"proj_pstate") then
					b=true
				end if
			end if
			
			if b then 
				' Wrapping both strings in commas prevents partial matches. With ovalue "p12,p3",
				' pguid "p1" looks for ",p1," in ",p12,p3," and fails, while "p3" finds ",p3," and
				' succeeds. An empty ovalue becomes ",," and matches no non-empty id.
				if inStr("," & ovalue & ",","," & pguid & ",") >0 then
					' Selected entries show their col(2) caption between asterisks. Both the id
					' and the caption pass through HtmlEncode before being written into the tag.
					gethtmlList=gethtmlList & "<OPTION value='" & HtmlEncode(pguid) & "' SELECTED>*" & HtmlEncode(col(2)) & "*</OPTION>" & vbcrlf
					oselected=true
				else
					gethtmlList=gethtmlList & "<OPTION value='" & HtmlEncode(pguid) & "'>" & HtmlEncode(col(2)) & "</OPTION>" & vbcrlf
				end if
			end if
		next
		
		' Each tag ends with vbCrLf, so the result is a multi-line string ready to place inside a
		' select element. It is empty when there is no caption and no project qualifies.
		getUadminProjListHtmlOptions=gethtmlList

	end function


End Class
