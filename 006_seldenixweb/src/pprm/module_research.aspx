<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.module_research" %>
<html>
<head><title><%= title %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<% If sMsg & "" <> "" Then %><script language="javascript">alert('<%= sMsg %>');</script><% End If %>
<div align="center"><b><%= title %></b></div>
<p><%= Description %></p>
<form name="frmresearch" id="frmresearch" method="post" action="module_research.aspx">
<input type="hidden" name="issubmit" value="Y">
<table width="100%" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle"><td>&nbsp;</td><td><%= Frequently %></td><td><%= Commonly %></td><td><%= Never %></td><td><%= Noperm %></td><td><%= Score %></td></tr>
<% getMenuListTreeHtml("") %>
</table>
<p><%= memo %><br><textarea name="memo" class="input" style="width:100%;height:80px"><%= Server.HtmlEncode(thememo & "") %></textarea></p>
<div align="center"><input type="submit" class="btn" value="OK"></div>
</form>
</body>
</html>
