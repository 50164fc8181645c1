<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_edit_batch" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptEditTask") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function goContext(g,n,h,d){return false;}
function showdetailplan(n,g){openwin('plan_detail_frame.aspx?tiid='+encodeURIComponent(g),'planDetail','880','600');}
function p2(v){v=''+v;return v.length<2?'0'+v:v;}
function createDatePicker(n,y,m,d){document.write('<input type="text" class="input" style="width:80px" name="'+n+'" id="'+n+'" value="'+y+'-'+p2(m)+'-'+p2(d)+'">');}
function copynames(a,b){var s=document.getElementsByName(a),t=document.getElementsByName(b);for(var i=0;i<s.length;i++)t[i+1].value=s[i].value.replace(/,/g,'anihcfocilbuperselpoep');}
function dosubmit(){copynames('show_task_name','task_name');copynames('show_DIR_task_name','DIR_task_name');document.frmBatch.issubmit.value='Y';document.frmBatch.submit();}
function dosearch(){document.frmBatch.issubmit.value='';document.frmBatch.submit();}
</script>
</head>
<body>
<form name="frmBatch" id="frmBatch" method="post" action="plan_edit_batch.aspx">
<input type="hidden" name="issubmit" value="">
<input type="hidden" name="projectchanged" value="">
<input type="hidden" name="DIR_gguid" value=""><input type="hidden" name="DIR_task_name" value=""><input type="hidden" name="DIR_version" value=""><input type="hidden" name="DIR_taskphase" value=""><input type="hidden" name="DIR_state" value=""><input type="hidden" name="DIR_testuguid" value="">
<input type="hidden" name="gguid" value=""><input type="hidden" name="task_name" value=""><input type="hidden" name="version" value=""><input type="hidden" name="taskphase" value=""><input type="hidden" name="tasktype" value=""><input type="hidden" name="txtdtbegin" value=""><input type="hidden" name="txtdtend" value=""><input type="hidden" name="progress" value=""><input type="hidden" name="pduration" value=""><input type="hidden" name="old_worktime" value=""><input type="hidden" name="new_worktime" value=""><input type="hidden" name="state" value=""><input type="hidden" name="testuguid" value="">
<table width="98%" align="center" border="0">
<tr><td nowrap><b><%= utils.HtmlEncode(utils.getProjValue(mPguid, "pname") & "") %></b>
 <font color="red"><%= sMsg %></font><%= msMsg %></td>
<td nowrap align="right">
 <select name="sltVguid" class="input"><%= utils.getPVerListHtmlOptions(mPguid, sSelectedVGuid, utils.getRes("ptest_res", "ptALL_VERSION"), True) %></select>
 <select name="sltTGuid" class="input"><option value="all"><%= utils.HtmlEncode(utils.getRes("ptest_res", "ptALL_TASK")) %></option><%= utils.getPTaskTreeHtmlOptions(mPguid, sParentTaskGuid, "", "", True) %></select>
 <select name="taskstate" class="input"><%= utils.getCollListHtmlOptions("pTASKSTATE", mstaskstates & "", utils.getRes("ptest_res", "ptALL_STATUS"), True) %></select>
 <input type="button" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>" onclick="dosearch();">
 <a href="plan_list.aspx?sltVguid=<%= Server.UrlEncode(sSelectedVGuid & "") %>&taskstate=<%= Server.UrlEncode(mstaskstates & "") %>"><%= utils.getRes("menu_res", "plan_list") %></a>
</td></tr>
</table>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <td nowrap><%= utils.getRes("ptest_res", "ptVER_VALID") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptPlanStartDT") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptPlanEndDT") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptActualProgrss") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_STATE") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></td></tr>
<% getPTaskListTreeHtml(mPguid) %>
</table>
<% If bHasTask Or bHasDirTask Then %><div align="center"><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="dosubmit();"></div><% End If %>
</form>
</body>
</html>
