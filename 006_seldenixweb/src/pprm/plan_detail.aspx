<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_detail" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptDETAIL") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
</script>
</head>
<body>
<% If sMsg & "" <> "" Then %><div align="center"><font color="red"><%= sMsg %></font></div><% End If %>
<% If msMsg & "" <> "" Then %><div align="center"><%= msMsg %></div><% End If %>
<% If nFlag Or sTiid & "" = "" Then %>
<div align="center"><font color="red"><%= utils.getRes("pub_res", "gsMSG_ComNoRecord") %></font></div>
<% Else %>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="4"><%= utils.HtmlEncode(sTaskname & "") %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_PARENT") %></td><td><%= utils.HtmlEncode(utils.getProjTaskValue(pguid, sTiidp & "", "name") & "") %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("ptest_res", "ptVER_VALID") %></td><td><%= utils.HtmlEncode(utils.getProjVerValue(pguid, sVguid & "", "pvname") & "") %>&nbsp;</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td><td><% If sTasktp & "" = "" Then %><%= utils.getRes("pub_res", "ptDirTask") %><% Else %><%= utils.getCollInfo("pTASKTP", sTasktp, "") %><% End If %></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTaskPhase") %></td><td><%= utils.getCollInfo("PROJPHASE", sTaskPhase & "", "") %>&nbsp;</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_ACT_MAN") %></td><td><%= utils.HtmlEncode(utils.getUserValue(sUguid_ms & "", "uname") & "") %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></td><td><% If sUguid_wk & "" = "" Then %><%= utils.getRes("plan_res", "ptAllProjPerson") %><% Else %><%= utils.HtmlEncode(utils.getUserValue(sUguid_wk & "", "uname") & "") %><% End If %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_CONF_MAN") %></td><td><%= utils.HtmlEncode(utils.getUserValue(sUguid_cn & "", "uname") & "") %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_STATE") %></td><td><%= utils.getCollInfo("pTASKSTATE", sState & "", "") %>&nbsp;</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanStartDT") %></td><td><%= utils.FmtTime(sDtbegin) %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanEndDT") %></td><td><%= utils.FmtTime(sDtend) %>&nbsp;</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptDTSTART") %></td><td><%= utils.FmtTime(sDtbegin_act) %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptDTEND") %></td><td><%= utils.FmtTime(sDtend_act) %>&nbsp;</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptCALTYPE") %></td><td><%= utils.getCollInfo("CALTYPE", sCalType & "", "") %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanDur") %></td><td><%= utils.SFormatNumber(worktime) %> / <%= utils.SFormatNumber(sDur) %> <%= utils.getRes("plan_res", "ptHOUR") %> (<%= pspandate %>)</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPriority") %></td><td><%= utils.getCollInfo("PRIORITY", sPriority & "", "") %>&nbsp;</td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptSeverity") %></td><td><%= utils.getCollInfo("SEVERITY", sSeverity & "", "") %>&nbsp;</td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptActualProgrss") %></td>
 <td colspan="3"><table border="0" cellpadding="0" cellspacing="0" width="200"><tr><td bgcolor="<%= sProgressBarColor %>" width="<%= CInt(Val(sProgress & "")) %>%" height="10"></td><td></td></tr></table>
 <%= sProgress %>% (<%= utils.getRes("plan_res", "ptPlanprogress") %>: <%= lscheduleprocess %>) <% If sTrace = "Y" Then %>[<%= utils.getRes("plan_res", "ptIfTraceShort") %>]<% End If %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "ptMEMO") %></td><td colspan="3"><%= utils.HtmlEncode(sMemo & "") %>&nbsp;</td></tr>
</table>
<% If utils.getPerm(gPguid, "task_tadmin") Or utils.getProjTaskValue(gPguid, sTiidp & "", "checkuguid") = utils.getLoginInfo("gguid") Then %>
<div align="center">
 <input type="button" class="btn" value="<%= utils.getRes("plan_res", "ptEditTask") %>" onclick="openwin('plan_edit.aspx?act=edit&tiid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sTiid & "")) %>&pguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(pguid & "")) %>','planedit','800','600');">
 <% If sTasktp & "" = "" Then %><input type="button" class="btn" value="<%= utils.getRes("plan_res", "ptAddTask") %>" onclick="openwin('plan_add.aspx?act=add&single=ON&tiidp=<%= utils.SJScriptStrEnc(Server.UrlEncode(sTiid & "")) %>&pguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(pguid & "")) %>','planadd','800','600');"><% End If %>
 <input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msDELETE") %>" onclick="if(confirm('<%= utils.SJScriptStrEnc(utils.getRes("sysconfig_res", "msDelete_confirm")) %>'))window.location='plan_detail.aspx?act=del&tiid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sTiid & "")) %>&pguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(pguid & "")) %>&states=<%= utils.SJScriptStrEnc(Server.UrlEncode(Request.QueryString("states") & "")) %>';">
</div>
<% End If %>
<% End If %>
</body>
</html>
