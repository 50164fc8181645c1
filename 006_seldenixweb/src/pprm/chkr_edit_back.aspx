<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_edit_back" %>
<html>
<head>
<title><%= ptCHKR_DETAIL() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function goTo(u){if(parent!=window&&parent.frames['ftitle'])parent.location.href=u;else window.location.href=u;}
</script>
</head>
<body>
<% If sStateChanged & "" <> "" Then %>
<div align="center"><font color="red"><%= sStateChanged %></font><br><br>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="window.location='chkr_edit.aspx?cguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sChkrGuid & "")) %>';"></div>
<% Else %>
<div align="center"><%= utils.getRes("pub_res", "gsBTN_CONF") %> <%= utils.HtmlEncode(utils.getCollInfo("pCHKRSTATE", WorkflowLibrary.WKSGetState("chkr", sChkrGuid) & "", "") & "") %></div>
<script language="javascript">
<% If sContinueAdd = "Y" Then %>
window.location.href='chkr_edit.aspx?acttype=SUBMIT&act=C__N';
<% ElseIf sFromLink & "" <> "" Then %>
window.location.href='<%= utils.SJScriptStrEnc(System.Text.RegularExpressions.Regex.Replace(sFromLink & "", "[^A-Za-z0-9_]", "")) %>.aspx';
<% ElseIf sActionType = "DELETE" Then %>
goTo('chkr_list.aspx');
<% Else %>
goTo('chkr_detail_frame.aspx?cguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sChkrGuid & "")) %>');
<% End If %>
</script>
<% End If %>
</body>
</html>
