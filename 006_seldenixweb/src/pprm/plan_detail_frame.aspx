<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_detail_frame" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptDETAIL") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script language="javascript">
var aGuidArray = new Array();
var aPGuidArray = new Array();
<%= sGuidArray %>
<%= sPGuidArray %>
var iRecNum = <%= CLng(Val(sRecNum & "")) %>;
var iRecCount = <%= lRecGuid %>;
var curM = '<%= utils.SJScriptStrEnc(defM) %>';
var sReturnUrl = '<%= utils.SJScriptStrEnc(utils.getReturnUrl()) %>';
function topUrl(g,p){return 'plan_detail_top.aspx?tiid=' + encodeURIComponent(g) + '&pguid=' + encodeURIComponent(p) + '&m=' + curM + '&states=<%= utils.SJScriptStrEnc(Server.UrlEncode(states & "")) %>';}
function recGoto(i){if(i<1||i>aGuidArray.length)return;iRecNum=i;frames['ftitle'].location.href=topUrl(aGuidArray[i-1],aPGuidArray[i-1]);}
function recGotoPrev(){recGoto(iRecNum-1);}
function recGotoNext(){recGoto(iRecNum+1);}
function closeMe(){if(sReturnUrl!='')window.location.href=sReturnUrl;else if(window.opener)window.close();else history.back();}
function init(){if('<%= utils.SJScriptStrEnc(sTiid) %>'=='')recGoto(iRecNum);}
</script>
</head>
<frameset rows="48,*" frameborder="0" border="0" framespacing="0" onload="init();">
<frame name="ftitle" scrolling="no" noresize src="plan_detail_top.aspx?tiid=<%= Server.UrlEncode(sTiid & "") %>&pguid=<%= Server.UrlEncode(gPguid & "") %>&m=<%= Server.UrlEncode(defM & "") %>&states=<%= Server.UrlEncode(states & "") %>">
<frame name="fdown" src="about:blank">
</frameset>
</html>
