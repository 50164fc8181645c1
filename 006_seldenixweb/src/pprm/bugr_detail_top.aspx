<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_detail_top" %>
<html>
<head>
<title><%= Server.HtmlEncode(sBugrcd & "") %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript">
var bYellow = <%= defbYellow %>;
// A tab click loads its page into fdown; the frame remembers the tab for the record arrows.
function SetStyle(j, url, yellow) { try { parent.defM = j; } catch (e) { } return true; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function loadDown() { parent.fdown.location = '<%= HttpUtility.JavaScriptStringEncode(defUrl & "") %>bguid=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sBugrGuid & "")) %>&act=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sAction & "")) %>&acttype=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sActionType & "")) %>&wguid=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWguid & "")) %>&tguid=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sTguid & "")) %>&wact=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWAction & "")) %>&wacttype=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWActionType & "")) %>&wtype=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWtype & "")) %>&from=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sFrom & "")) %>'; }
function sendMsg() { openwin('../personal/message_send.aspx?r=<%= Server.UrlEncode(sOwner & "") %>&t=<%= Server.UrlEncode(msgTitle & "") %>&l=<%= msgURL %>', 'msg', 640, 480); }
</script>
</head>
<body style="margin:0" onload="loadDown();">
<%= DspMenu() %>
<div class="list">&nbsp;<%= Server.HtmlEncode(msPName & "") %> / <b><%= Server.HtmlEncode(sBugrcd & "") %></b>
<%= utils.getCollInfo("pBUGRSTATE", sState & "", "") %>
<% If sOwner & "" <> "" Then %><a href="#" onclick="sendMsg(); return false;"><%= Server.HtmlEncode(utils.getUserValue(sOwner, "uname") & "") %></a><% End If %>
</div>
</body>
</html>
