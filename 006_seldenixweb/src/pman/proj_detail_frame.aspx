<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_detail_frame" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strproj_list") %></title>
<script language="javascript">
var aGuidArray = new Array();
<%= sGuidArray %>
var iCur = parseInt('<%= HttpUtility.JavaScriptStringEncode(sRecNum & "") %>', 10) - 1;
if (isNaN(iCur) || iCur < 0 || iCur >= aGuidArray.length) iCur = 0;
var sM = '<%= HttpUtility.JavaScriptStringEncode(defM & "") %>';
function curGuid() { return aGuidArray.length > 0 ? aGuidArray[iCur] : '<%= HttpUtility.JavaScriptStringEncode(sPguid & "") %>'; }
function showRec() { window.frames['ftitle'].location.href = 'proj_detail_top.aspx?m=' + encodeURIComponent(sM) + '&pguid=' + encodeURIComponent(curGuid()); }
function recGotoPrev() { if (iCur > 0) { iCur--; showRec(); } }
function recGotoNext() { if (iCur < aGuidArray.length - 1) { iCur++; showRec(); } }
function closeMe() { var u = '<%= HttpUtility.JavaScriptStringEncode(utils.getReturnUrl() & "") %>'; if (u != '') location.href = u; else window.close(); }
</script>
</head>
<frameset rows="50,*" onload="showRec();">
<frame name="ftitle" src="about:blank" scrolling="no">
<frame name="fdown" src="about:blank">
</frameset>
</html>
