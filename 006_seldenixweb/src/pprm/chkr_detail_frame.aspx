<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_detail_frame" %>
<html>
<head>
<title><%= ptCHKR_DETAIL() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script language="javascript">
var aGuidArray = new Array();
<%= sGuidArray %>
var iRecNum = <%= CLng(Val(sRecNum & "")) %>;
var iRecCount = <%= lRecGuid %>;
var curM = '<%= utils.SJScriptStrEnc(defM) %>';
var sReturnUrl = '<%= utils.SJScriptStrEnc(utils.getReturnUrl()) %>';
function topUrl(g){return 'chkr_detail_top.aspx?cguid=' + encodeURIComponent(g) + '&m=' + curM;}
function recGoto(i){if(i<1||i>aGuidArray.length)return;iRecNum=i;frames['ftitle'].location.href=topUrl(aGuidArray[i-1]);}
function recGotoPrev(){recGoto(iRecNum-1);}
function recGotoNext(){recGoto(iRecNum+1);}
function closeMe(){if(sReturnUrl!='')window.location.href=sReturnUrl;else if(window.opener)window.close();else history.back();}
function init(){if('<%= utils.SJScriptStrEnc(sCguid) %>'=='')recGoto(iRecNum);}
</script>
</head>
<frameset rows="48,*" frameborder="0" border="0" framespacing="0" onload="init();">
<frame name="ftitle" scrolling="no" noresize src="chkr_detail_top.aspx?cguid=<%= Server.UrlEncode(sCguid & "") %>&m=<%= Server.UrlEncode(defM & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&acttype=<%= Server.UrlEncode(sActionType & "") %>&wguid=<%= Server.UrlEncode(sWguid & "") %>&tguid=<%= Server.UrlEncode(sTguid & "") %>&wact=<%= Server.UrlEncode(sWAction & "") %>&wacttype=<%= Server.UrlEncode(sWActionType & "") %>&from=<%= Server.UrlEncode(Request.QueryString("from") & "") %>&state=<%= Server.UrlEncode(Request.QueryString("state") & "") %>">
<frame name="fdown" src="about:blank">
</frameset>
</html>
