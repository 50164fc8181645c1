<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.menu_list" %>
<%@ Import Namespace="seldenix.common" %>
<% If Request.QueryString("type") & "" <> "" Then %>
<html><body><script language="javascript">parent.location.reload();</script></body></html>
<% Else %>
<html>
<head><title><%= utils.getRes("menu_res", "MYHOME") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<font color="red"><%= sMsg %> <%= msMsg %></font>
<form name="frmSearch" id="frmSearch" method="get" action="menu_list.aspx">
<input type="hidden" name="admin" value="<%= Server.HtmlEncode(Request.QueryString("admin") & "") %>">
<select name="showcd" class="input" onchange="this.form.submit();">
<option value=""> -------- </option>
<% For Each aMenu As Object In GetMenuTree2() %><% If IsArray(aMenu) Then %>
<option value="<%= Server.HtmlEncode(aMenu(3) & "") %>"<% If aMenu(3) & "" = mshowCD Then %> selected<% End If %>><%= Server.HtmlEncode(utils.getRes("menu_res", aMenu(4)) & "") %> [<%= Server.HtmlEncode(aMenu(3) & "") %>]</option>
<% End If %><% Next %>
</select>
<input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "ptCATE_ADD") %>" onclick="location.href='menu_edit.aspx?admin=<%= Server.UrlEncode(Request.QueryString("admin") & "") %>&action=add&fl=Y&showcd=<%= Server.UrlEncode(mshowCD & "") %>&lmenucd=';">
</form>
<table width="100%" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle"><td>&nbsp;</td><td>imgsrc</td><td>menuhref</td><td>targetname</td>
<% If mshowCD <> ShortCutMcd Then %><td>ifprojshow</td><% End If %>
<td>isvisible</td><td><%= utils.getRes("pdaily_res", "ptCATE_ADD") %></td><td><%= utils.getRes("pdaily_res", "msEDIT") %></td><td><%= utils.getRes("pdaily_res", "msDELETE") %></td><td><%= utils.getRes("pman_res", "pm_up") %></td><td><%= utils.getRes("pman_res", "pm_down") %></td></tr>
<% getMenuListTreeHtml(mPguid) %>
</table>
<iframe name="freload" style="display:none"></iframe>
</body>
</html>
<% End If %>
