<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.reqr_detail_frame" %>
<html>
<head>
<title>reqr</title>
<script language="javascript">
var aGuidArray = new Array();
<%= sGuidArray %>
var iRec = <%= Val(sRecNum & "") %> - 1;
var sFirst = '<%= HttpUtility.JavaScriptStringEncode(sRguid & "") %>';
var defM = '<%= HttpUtility.JavaScriptStringEncode(defM & "") %>';
var sMore = '&act=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sAction & "")) %>&acttype=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sActionType & "")) %>&wguid=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWguid & "")) %>&tguid=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sTguid & "")) %>&wact=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWAction & "")) %>&wacttype=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sWActionType & "")) %>';
function curGuid() { return (iRec >= 0 && iRec < aGuidArray.length) ? aGuidArray[iRec] : sFirst; }
function showTop() { ftitle.location = 'reqr_detail_top.aspx?rguid=' + encodeURIComponent(curGuid()) + '&m=' + defM + sMore; }
function recGotoPrev() { if (iRec > 0) { iRec--; sMore = ''; showTop(); } }
function recGotoNext() { if (iRec < aGuidArray.length - 1) { iRec++; sMore = ''; showTop(); } }
function closeMe() { if (window.opener) window.close(); else history.back(); }
</script>
</head>
<frameset rows="40,*" border="0" onload="showTop();">
  <frame name="ftitle" src="about:blank" scrolling="no">
  <frame name="fdown" src="about:blank">
</frameset>
</html>
