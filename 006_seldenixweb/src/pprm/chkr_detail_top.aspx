<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_detail_top" %>
<html>
<head>
<title><%= ptCHKR_DETAIL() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function SetStyle(i,u,y){for(var k=0;k<5;k++){var f=document.getElementById('font'+k);if(f)f.style.fontWeight=(k==i)?'bold':'normal';}try{parent.curM=i;}catch(e){}return true;}
function init(){
 SetStyle('<%= utils.SJScriptStrEnc(defM) %>','<%= utils.SJScriptStrEnc(defUrl) %>',<%= defbYellow %>);
 if('<%= utils.SJScriptStrEnc(sChkrGuid) %>'!='')parent.frames['fdown'].location.href='<%= utils.SJScriptStrEnc(defUrl & "cguid=" & Server.UrlEncode(sChkrGuid & "") & "&acttype=" & Server.UrlEncode(sActionType & "") & "&act=" & Server.UrlEncode(sAction & "") & "&wguid=" & Server.UrlEncode(sWguid & "") & "&tguid=" & Server.UrlEncode(sTguid & "") & "&wact=" & Server.UrlEncode(sWAction & "") & "&wacttype=" & Server.UrlEncode(sWActionType & "") & "&from=" & Server.UrlEncode(sFrom & "") & "&state=" & Server.UrlEncode(Request.QueryString("state") & "")) %>';
}
</script>
</head>
<body onload="init();" style="margin:0">
<table width="98%" align="center" border="0" cellspacing="0" cellpadding="0">
<tr><td nowrap><%= utils.HtmlEncode(msPName & "") %> - <b><%= utils.HtmlEncode(sChkrcd & "") %></b>
 [<%= utils.getCollInfo("pCHKRSTATE", sState & "", "") %>] <%= utils.HtmlEncode(utils.getProjVerValue(msPGuid, sVguid & "", "pvname") & "") %></td>
 <td nowrap align="right"><a href="#" onclick="openwin('../personal/message_send.aspx?t=<%= utils.SJScriptStrEnc(Server.UrlEncode(msgTitle & "")) %>&r=<%= utils.SJScriptStrEnc(Server.UrlEncode(sOwner & "")) %>&l=<%= utils.SJScriptStrEnc(msgURL & "") %>','SendMessage','640','480');return false;"><%= ptLinkSendMsg() %></a></td></tr>
</table>
<%= DspMenu() %>
</body>
</html>
