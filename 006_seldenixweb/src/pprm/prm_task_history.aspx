<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_task_history" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "task_changehistory") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function p2(v){v=''+v;return v.length<2?'0'+v:v;}
function createDatePicker(n,y,m,d){document.write('<input type="text" class="input" style="width:80px" name="'+n+'" id="'+n+'" value="'+y+'-'+p2(m)+'-'+p2(d)+'">');return document.getElementById(n);}
<%= objEdit.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="post" action="prm_task_history.aspx?pguid=<%= Server.UrlEncode(msPGuid & "") %>&tiid=<%= Server.UrlEncode(sTiid & "") %>&changetype=<%= Server.UrlEncode(changetype & "") %>">
<table width="98%" align="center" border="0">
<tr><%= objEdit.WEShowControl("changesource") %><%= objEdit.WEShowControl("uguid") %><%= objEdit.WEShowControl("mtime") %>
 <td><input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>"></td></tr>
</table>
<table width="98%" align="center" border="0"><tr><%= objList.WGDisplayGridTopHeader() %></tr></table>
<% objList.WGDisplayGrid("98%", "tb1") %>
</form>
</body>
</html>
