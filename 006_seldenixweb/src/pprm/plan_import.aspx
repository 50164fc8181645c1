<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_import" %>
<html>
<head>
<title><%= utils.getRes("menu_res", "plan_import") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
</head>
<body>
<form name="frmImport" id="frmImport" method="post" action="plan_import.aspx">
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="4"><%= utils.getRes("menu_res", "plan_import") %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptProjName") %></td>
 <td colspan="3"><select name="lastpcd" class="input"><%= strProjectOptions %></select> <%= ShowProjectInfo(mpguid) %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "ptVER_VALID") %></td>
 <td><select name="selversion" class="input"><%= utils.getPVerListHtmlOptions(mpguid, mselVersion & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptCALTYPE") %></td>
 <td><select name="selcalendar" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", If(mselCalendar & "" = "", "CAL_DEFAULT", mselCalendar & ""), "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td><select name="seltaskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", mselTaskPhase & "", "", True) %></select></td>
 <td nowrap align="right">Summary</td>
 <td><select name="selsummaryvalue" class="input">
  <option value="Yes"<% If mselSummaryValue & "" = "Yes" Then %> selected<% End If %>>Yes</option>
  <option value="1"<% If mselSummaryValue & "" = "1" Then %> selected<% End If %>>1</option>
  <option value="TRUE"<% If mselSummaryValue & "" = "TRUE" Then %> selected<% End If %>>TRUE</option></select></td></tr>
<tr><td colspan="4">
 <input type="checkbox" name="ignoreheader" id="ignoreheader"<% If UCase(msignoreheader & "") = "ON" Or Request.HttpMethod <> "POST" Then %> checked<% End If %>><label for="ignoreheader">ignore header</label>
 <input type="checkbox" name="automakemember" id="automakemember"<% If UCase(msautomakemember & "") = "ON" Then %> checked<% End If %>><label for="automakemember">add members</label>
 <select name="updateinsert" class="input">
  <option value="INSERT"<% If UCase(msupdateinsert & "") <> "UPDATE" Then %> selected<% End If %>>INSERT</option>
  <option value="UPDATE"<% If UCase(msupdateinsert & "") = "UPDATE" Then %> selected<% End If %>>UPDATE</option></select></td></tr>
<tr><td colspan="4"><textarea name="txttaskdata" class="input" style="width:100%;height:200px"><%= utils.HtmlEncode(mtxtTaskData & "") %></textarea></td></tr>
<tr><td colspan="4" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
<% If mstrErrMsg & "" <> "" Then %><div align="center"><font color="red"><%= mstrErrMsg %></font></div><% End If %>
<%= sTempOut %>
</body>
</html>
