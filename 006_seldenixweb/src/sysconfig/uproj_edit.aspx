<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.uproj_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Member_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
<%= strScript %>
function doSubmit(t) { document.frmModify.type.value = t; document.frmModify.submit(); }
</script>
</head>
<body>
<font color="red"><%= sNoRecordMsg %> <%= strMsg %></font>
<form name="frmModify" id="frmModify" method="post" action="uproj_edit.aspx?submit=Y&caller=<%= Server.UrlEncode(sCaller & "") %>&type=<%= Server.UrlEncode(sType & "") %>&uguid=<%= Server.UrlEncode(muguid & "") %>&pguid=<%= Server.UrlEncode(mpguid & "") %>&url=<%= Server.UrlEncode(sUrl & "") %>">
<input type="hidden" name="type" value="<%= Server.HtmlEncode(sType & "") %>">
<table width="100%" class="tb1">
<tr><td align="right"><%= utils.getRes("pman_res", "pmProjmember") %></td><td>
<% If sType = "ENTER" And sCaller <> "UPROJ" Then %><select name="uguid" class="input"><%= utils.getUserListHtmlOptions(muguid & "", "", True) %></select>
<% Else %><input type="hidden" name="uguid" value="<%= Server.HtmlEncode(muguid & "") %>"><%= Server.HtmlEncode(utils.getUserValue(muguid & "", "uname") & "") %><% End If %></td>
<td align="right"><%= utils.getRes("ptest_res", "ptPROJ_NAME") %></td><td>
<% If sType = "ENTER" And sCaller = "UPROJ" Then %><select name="pguid" class="input"><%= utils.getProjListHtmlOptions(mpguid & "", "", True) %></select>
<% Else %><input type="hidden" name="pguid" value="<%= Server.HtmlEncode(mpguid & "") %>"><%= Server.HtmlEncode(utils.getProjValue(mpguid & "", "pname") & "") %><% End If %></td></tr>
<tr><td align="right"><%= utils.getRes("sysconfig_res", "cPMem_EnterDate") %></td><td><input name="enterdate" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(If(sEnterDate & "" = "", Now.Date, sEnterDate)) & "") %>"></td>
<td align="right"><%= utils.getRes("sysconfig_res", "cPMem_Position") %></td><td><select name="memberposition" class="input" onchange="SetDefaultPerm();"><%= utils.getCollListHtmlOptions("user_pposition", sMemberPosition & "", "", True) %></select></td></tr>
<tr><td align="right"><%= utils.getRes("sysconfig_res", "strproj_valid") %></td><td colspan="3"><select name="isvalid" class="input"><%= utils.getCollListHtmlOptions("VALID", sValid & "", "", True) %></select>
<% If sExitDate & "" <> "" Then %> <%= utils.FmtTime100(sExitDate) %><% End If %></td></tr>
</table>
<table width="100%"><tr><td width="1%" height="8"></td><%= WriteMenuArray() %></tr></table>
<div align="center">
<% If sType = "ENTER" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="doSubmit('ENTER');">
<% Else %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="doSubmit('EDIT');">
<input type="button" class="btn" value="<%= utils.getRes("sysconfig_res", "cPMem_Log_Exit") %>" onclick="doSubmit('EXIT');">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= HttpUtility.JavaScriptStringEncode(utils.getRes("sysconfig_res", "msDelete_confirm") & "") %>')) doSubmit('DELETE');">
<% End If %>
<% If Left(sUrl & "", 1) = "/" And Left(sUrl & "", 2) <> "//" Then %><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_Close") %>" onclick="location.href='<%= Server.HtmlEncode(HttpUtility.JavaScriptStringEncode(sUrl & "")) %>';"><% End If %>
</div>
</form>
</body>
</html>
