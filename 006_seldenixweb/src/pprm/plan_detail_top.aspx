<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_detail_top" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptDETAIL") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function SetStyle(i,u){for(var k=0;k<6;k++){var f=document.getElementById('font'+k);if(f)f.style.fontWeight=(k==i)?'bold':'normal';}try{parent.curM=i;}catch(e){}return true;}
function init(){
 SetStyle('<%= utils.SJScriptStrEnc(defM) %>','<%= utils.SJScriptStrEnc(defUrl) %>');
 if('<%= utils.SJScriptStrEnc(sTiid) %>'!='')parent.frames['fdown'].location.href='<%= utils.SJScriptStrEnc(defUrl & "tiid=" & Server.UrlEncode(sTiid & "") & "&.t=" & Server.UrlEncode(Request.QueryString(".t") & "")) %>';
}
</script>
</head>
<body onload="init();" style="margin:0">
<table width="98%" align="center" border="0" cellspacing="0" cellpadding="0">
<tr><td nowrap><%= utils.HtmlEncode(gPname & "") %> - <b><% If IsArray(aValue) Then %><%= utils.HtmlEncode(aValue(4) & "") %><% End If %></b> [<%= strtasktp %>] <%= utils.HtmlEncode(utils.getUserValue(sMaster & "", "uname") & "") %></td>
 <td nowrap align="right">
 <% If tDetaillink & "" <> "" Then %><a href="<%= tDetaillink %>pguid=<%= Server.UrlEncode(pguid & "") %>&tiid=<%= Server.UrlEncode(sTiid & "") %>" target="fdown"><%= utils.getRes("plan_res", "ptVIEWWORK") %></a><% End If %>
 <% If tFilelink & "" <> "" Then %><a href="<%= tFilelink %>pguid=<%= Server.UrlEncode(pguid & "") %>&tiid=<%= Server.UrlEncode(sTiid & "") %>" target="fdown"><%= utils.getRes("plan_res", "ptADDWORK") %></a><% End If %>
 </td></tr>
</table>
<%= strHTML %>
</body>
</html>
