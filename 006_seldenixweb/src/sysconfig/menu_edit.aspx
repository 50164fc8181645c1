<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.menu_edit" %>
<%@ Import Namespace="seldenix.common" %>
<%
Dim sParent As Object = Request.QueryString("lmenucd") & ""
Dim bEdit As Boolean = (Sact & "" = "edit")
If bEdit Then sParent = utils.getMenuValue("", sMenucd, "menuparent") & ""
%>
<html>
<head><title><%= Server.HtmlEncode(GetCurName(sMenucd) & "") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= ssMsg %> <%= insMsg %> <%= sMsg %></font>
<% If Sact & "" = "add" Or bEdit Then %>
<form name="frmmenu" id="frmmenu" method="post" action="menu_edit.aspx?action=<%= Server.UrlEncode(Sact & "") %>&upd=1&menucd=<%= Server.UrlEncode(sMenucd & "") %>&showcd=<%= Server.UrlEncode(Request.QueryString("showcd") & "") %>&admin=<%= Server.UrlEncode(sAdmin & "") %>">
<table class="tb1">
<% If bEdit Then %><tr><td colspan="2" class="tdtitle"><%= Server.HtmlEncode(GetCurName(sMenucd) & "") %> [<%= Server.HtmlEncode(sMenucd & "") %>]</td></tr><% End If %>
<tr><td align="right">menuparent</td><td>
<% If bEdit AndAlso bHasChildren(sMenucd) Then %>
<input type="hidden" name="mparent" value="<%= Server.HtmlEncode(sParent & "") %>"><%= Server.HtmlEncode(GetCurName(sParent) & "") %>
<% Else %>
<select name="mparent" class="input"><%= utils.getMenuTreeHtmlOptions("", sParent, "", False) %></select>
<% End If %>
</td></tr>
<% If sAdmin = "Y" Then %>
<tr><td align="right">menucd</td><td><input name="mcd" class="input" value="<%= Server.HtmlEncode(sMenucd & "") %>"></td></tr>
<tr><td align="right">rescd</td><td><input name="rcd" class="input" value="<%= Server.HtmlEncode(utils.getMenuValue("", sMenucd, "rescd") & "") %>"></td></tr>
<tr><td align="right">descrescd</td><td><input name="dcd" class="input" value="<%= Server.HtmlEncode(utils.getMenuValue("", sMenucd, "descrescd") & "") %>"></td></tr>
<% End If %>
<%= sHtml %>
<%= sHtml2 %>
<tr><td align="right">sortid</td><td><input name="sort_id" class="input" size="5" value="<%= Server.HtmlEncode(sSort & "") %>"></td></tr>
<tr><td align="right">menuhref</td><td><input name="menuhref" class="input" style="width:300px" value="<%= Server.HtmlEncode(utils.getMenuValue("", sMenucd, "menuhref") & "") %>"></td></tr>
<tr><td align="right">imgsrc</td><td><input name="imgsrc" class="input" style="width:300px" value="<%= Server.HtmlEncode(utils.getMenuValue("", sMenucd, "imgsrc") & "") %>"></td></tr>
<tr><td align="right"></td><td>
<input type="checkbox" name="isvisible" id="isvisible"<% If Not bEdit OrElse utils.getMenuValue("", sMenucd, "isvisible") & "" = "Y" Then %> checked<% End If %>><label for="isvisible">isvisible</label>
<input type="checkbox" name="ifprojshow" id="ifprojshow"<% If bEdit AndAlso utils.getMenuValue("", sMenucd, "ifprojshow") & "" = "Y" Then %> checked<% End If %>><label for="ifprojshow">ifprojshow</label>
<input type="checkbox" name="targetname" id="targetname"<% If bEdit AndAlso utils.getMenuValue("", sMenucd, "targetname") & "" = "Y" Then %> checked<% End If %>><label for="targetname">targetname</label>
</td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="location.href='menu_list.aspx?admin=<%= Server.UrlEncode(sAdmin & "") %>&showcd=<%= Server.UrlEncode(Request.QueryString("showcd") & "") %>';"></td></tr>
</table>
</form>
<% Else %>
<a href="menu_list.aspx?admin=<%= Server.UrlEncode(sAdmin & "") %>&showcd=<%= Server.UrlEncode(Request.QueryString("showcd") & "") %>"><%= utils.getRes("pub_res", "gsBTN_BACK") %></a>
<% End If %>
</body>
</html>
