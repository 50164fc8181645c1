<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Module_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
</script>
</head>
<body>
<% If Request.QueryString("type") & "" <> "" Then %>
<%-- up/down/delete run in the hidden frame "freload"; it reports and reloads the list. --%>
<script language="javascript">
<% If sMsg & "" <> "" Then %>alert('<%= utils.SJScriptStrEnc(sMsg & "") %>');<% End If %>
if (parent != window) parent.location.reload(); else location.replace('pmod_list.aspx?pguid=<%= Server.UrlEncode(mPguid & "") %>');
</script>
<% Else %>
<table width="100%"><tr><td nowrap><b><%= Server.HtmlEncode(utils.getProjValue(mPguid & "", "pname") & "") %></b>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='pmod_edit.aspx?acttype=SUBMIT&act=ADD&pguid=<%= Server.UrlEncode(mPguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msADDRow") %>" onclick="location.href='pmod_edit_batch.aspx?mpguid=<%= Server.UrlEncode(mPguid & "") %>&url=<%= utils.SUrlEnc(Request.ServerVariables("URL") & "?" & utils.getQueryStringPara()) %>';">
<font color="red"><%= msMsg %></font>
</td></tr></table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center"><td><%= utils.getRes("pman_res", "pmMoudlename") %></td><td><%= utils.getRes("pman_res", "pmstate") %></td>
<td><%= utils.getRes("pman_res", "pm_up") %></td><td><%= utils.getRes("pman_res", "pm_down") %></td></tr>
<%= strHtml %>
</table>
<iframe name="freload" style="display:none"></iframe>
<% End If %>
</body>
</html>
