<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.log_search" %>
<%@ Import Namespace="seldenix.common" %>
<%
Dim aLogTp As String() = New String() {"CRMMANAGE", "DRPT", "TASK", "LOGIN", "LOGOUT", "NTLOGIN", "FINDPWD", "REQR", "CHKR", "UPLOAD", "BUGR", "PERSONAL", "USERMANAGE", "LOGMANAGE", "SYSETTING", "PROJMANAGE", "VERMANAGE", "MODMANAGE"}
Dim sBegin As String = Request.Form("txtdtbegin") & "", sEnd As String = Request.Form("txtdtend") & ""
If sBegin = "" Then sBegin = utils.getDateServerString(utils.GetNowDate())
If sEnd = "" Then sEnd = utils.getDateServerString(utils.GetNowDate())
%>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strlogtype") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="frmlog" id="frmlog" method="post" action="log_search.aspx?submit=Y">
<table width="100%" class="tb1"><tr><td nowrap>
<%= utils.getRes("sysconfig_res", "strhandlers") %><select name="lstopu" class="input"><%= utils.getUserListHtmlOptions(stropu & "", "", False) %></select>
<%= utils.getRes("sysconfig_res", "strlogtype") %><select name="lstoptype" class="input"><option value=""> -------- </option>
<% For Each sTp As String In aLogTp %><option value="<%= sTp %>"<% If sTp = stroptype & "" Then %> selected<% End If %>><%= sTp %></option><% Next %>
</select>
<input type="checkbox" name="chkBdate" id="chkBdate" value="1"<% If strflagB & "" = "1" Then %> checked<% End If %>><input name="txtdtbegin" class="input" size="10" value="<%= Server.HtmlEncode(sBegin) %>"> ~
<input type="checkbox" name="chkEdate" id="chkEdate" value="1"<% If strflagE & "" = "1" Then %> checked<% End If %>><input name="txtdtend" class="input" size="10" value="<%= Server.HtmlEncode(sEnd) %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>')) { this.form.action = 'log_clean.aspx?type=ok'; this.form.submit(); }">
</td></tr></table>
<% If Request.QueryString("submit") & "" = "Y" Then %>
<table width="100%"><tr><%= objList.WGDisplayGridTopHeader() %></tr></table>
<% objList.WGDisplayGrid("100%", "") %>
<% End If %>
</form>
</body>
</html>
