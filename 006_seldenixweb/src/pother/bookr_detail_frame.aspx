<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bookr_detail_frame" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("resource_res", "book_detail") %></title>
<script language="javascript">
var aGuidArray = new Array();
<%= sGuidArray %>
var iCur = parseInt('<%= HttpUtility.JavaScriptStringEncode(sRecNum & "") %>', 10) - 1;
if (isNaN(iCur) || iCur < 0 || iCur >= aGuidArray.length) iCur = 0;
var sM = '<%= HttpUtility.JavaScriptStringEncode(defM & "") %>';
function curGuid() { return aGuidArray.length > 0 ? aGuidArray[iCur] : '<%= HttpUtility.JavaScriptStringEncode(sBguid & "") %>'; }
function showRec() { window.frames['ftitle'].location.href = 'bookr_detail_top.aspx?m=' + sM + '&bguid=' + encodeURIComponent(curGuid()); }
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
