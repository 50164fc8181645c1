<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_test" %>
<html>
<head>
<title><%= ptCHKR_TEST_REPORT() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<% If Request.HttpMethod = "POST" Then %>
<% If sStateChanged & "" <> "" Then %>
<div align="center"><font color="red"><%= sStateChanged %></font></div>
<% End If %>
<div align="center"><a href="chkr_workflow.aspx?cguid=<%= Server.UrlEncode(sChkrGuid & "") %>"><%= ptWorkFlow_TITLE() %></a></div>
<% If bSaved Then %><script language="javascript">window.location.href='chkr_workflow.aspx?cguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sChkrGuid & "")) %>';</script><% End If %>
<% ElseIf sNoRecordMsg & "" <> "" Then %>
<div align="center"><font color="red"><%= sNoRecordMsg %></font></div>
<% Else %>
<% If sStateChanged & "" <> "" Then %><div align="center"><font color="red"><%= sStateChanged %></font></div><% End If %>
<form name="frmbgadd" id="frmbgadd" method="post" enctype="multipart/form-data" action="chkr_test.aspx" onsubmit="return WECheckForm();">
<input type="hidden" name="acttype" value="<%= utils.SInputEnc(sActionType) %>">
<input type="hidden" name="act" value="<%= utils.SInputEnc(sAction) %>">
<input type="hidden" name="cguid" value="<%= utils.SInputEnc(sChkrGuid) %>">
<input type="hidden" name="resultguid" value="<%= utils.SInputEnc(sResultGuid) %>">
<input type="hidden" name="wguid" value="<%= utils.SInputEnc(sWorkGuid) %>">
<input type="hidden" name="tguid" value="<%= utils.SInputEnc(sTaskGuid) %>">
<input type="hidden" name="chkrguid" value="<%= utils.SInputEnc(sChkrGuid) %>">
<input type="hidden" name="ifcontinue" value="Y">
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="8"><%= ptCHKR_TEST_REPORT() %><%= sLockFlag %></td></tr>
<tr><%= editlib.WEShowControl("chkrcd") %><%= editlib.WEShowControl("state") %><%= editlib.WEShowControl("vguid") %><%= editlib.WEShowControl("mguid") %></tr>
<tr><%= editlib.WEShowControl("adduguid") %><%= editlib.WEShowControl("uguid") %><%= editlib.WEShowControl("btime") %><%= editlib.WEShowControl("isok") %></tr>
<tr><%= editlib.WEShowControl("chkroutline") %></tr>
<tr><%= editlib.WEShowControl("testresult") %></tr>
<tr><%= editlib.WEShowControl("checkuguid") %><%= editlib.WEShowControl("checktime") %><td colspan="4">&nbsp;</td></tr>
<tr><%= editlib.WEShowControl("checkresult") %></tr>
<tr><%= editlib.WEShowControl("fileguid") %></tr>
<tr style="display:none"><%= editlib.WEShowControl("mtime") %></tr>
</table>
<script language="javascript">
function WECheckForm(){
<%= editlib.gsWECheckScript %>
return true;}
</script>
<div align="center">
<% If sActionType <> "" Then %>
 <input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
 <input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CANCEL") %>" onclick="window.location='chkr_workflow.aspx?cguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sChkrGuid & "")) %>';">
<% Else %>
 <% WorkflowLibrary.WKSWriteActionButton("chkr_test.aspx?" & utils.getLastPCdUrl() & "&cguid=" & Server.UrlEncode(sChkrGuid & "") & "&wguid=" & Server.UrlEncode(sWorkGuid & "") & "&tguid=" & Server.UrlEncode(sTaskGuid & "") & "&state=" & Server.UrlEncode(sState & ""), gPguid, sTaskGuid, sChkrGuid, sState, sPauseState, sPauseUguid, True) %>
 <% WorkflowLibrary.WKSWritePowerEditButton("chkr_test.aspx?" & utils.getLastPCdUrl() & "&cguid=" & Server.UrlEncode(sChkrGuid & "") & "&wguid=" & Server.UrlEncode(sWorkGuid & "") & "&tguid=" & Server.UrlEncode(sTaskGuid & "") & "&state=" & Server.UrlEncode(sState & ""), gPguid, sChkrGuid, sState, True) %>
 <% WorkflowLibrary.WKSWriteUnlockButton("", gPguid, sChkrGuid, sState, True) %>
 <% WorkflowLibrary.WKSWriteDeleteButton("", gPguid, sChkrGuid, sState, True) %>
 <input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="window.location='chkr_workflow.aspx?cguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sChkrGuid & "")) %>';">
<% End If %>
</div>
</form>
<% End If %>
</body>
</html>
