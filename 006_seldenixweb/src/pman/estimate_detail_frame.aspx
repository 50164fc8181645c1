<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_state_detail_frame" %>
<%@ Import Namespace="seldenix.common" %>
<%-- The estimate's frame: same work as proj_state_detail_frame (an estimate is a proj_state row),
     so it reuses that class; the tabs are estimate_detail_top's. --%>
<html>
<head><title><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></title>
<script language="javascript">
var aGuidArray = new Array();
<%= sGuidArray %>
var iCur = parseInt('<%= HttpUtility.JavaScriptStringEncode(sRecNum & "") %>', 10) - 1;
if (isNaN(iCur) || iCur < 0 || iCur >= aGuidArray.length) iCur = 0;
var sM = '<%= HttpUtility.JavaScriptStringEncode(defM & "") %>';
function curGuid() { return aGuidArray.length > 0 ? aGuidArray[iCur] : '<%= HttpUtility.JavaScriptStringEncode(sProjsGuid & "") %>'; }
function showRec() { window.frames['ftitle'].location.href = 'estimate_detail_top.aspx?m=' + encodeURIComponent(sM) + '&pguid=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sPguid & "")) %>&eguid=' + encodeURIComponent(curGuid()); }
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
