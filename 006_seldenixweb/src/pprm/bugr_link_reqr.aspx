<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_link_reqr" %>
<html>
<head>
<title><%= utils.getRes("chkr_res", "ptREQR_RELATEREQR") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function showdetailreqr2(n,g){var f=document.getElementById('FrmShowDetailreqr');f.action='reqr_detail_frame.aspx?m=2';showdetailreqr(n,g);f.action='reqr_detail_frame.aspx';}
function showdetailreqr3(n,g){var f=document.getElementById('FrmShowDetailreqr');f.action='reqr_detail_frame.aspx?m=3';showdetailreqr(n,g);f.action='reqr_detail_frame.aspx';}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="bugr_link_reqr.aspx">
<input type="hidden" name="bguid" value="<%= utils.SInputEnc(sBguid) %>">
<input type="hidden" name="pguid" value="<%= utils.SInputEnc(msPGuid) %>">
<table width="98%" align="center" border="0">
<tr><td nowrap align="right">
 <%= utils.getRes("chkr_res", "ptSCHWord") %><input type="text" name="kwd" class="input" style="width:120px" value="<%= utils.SInputEnc(sKeyWord) %>">
 <select name="sstate" class="input"><%= utils.getCollListHtmlOptions("pREQRSTATE", sState & "", ptALL_STATUS(), True) %></select>
 <select name="vguid" class="input"><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid & "", ptALL_VERSION(), True) %></select>
 <select name="mguid" class="input"><%= utils.getPModTreeHtmlOptions(msPGuid, sMGuid & "", ptALL_MODULE(), True) %></select>
 <select name="uguid" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUGuid & "", utils.getRes("pdaily_res", "msALL_PERSON"), True) %></select>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
</td></tr>
</table>
<table width="98%" align="center" border="0"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("98%", "tb1") %>
</form>
<%= listlib.WGWriteShowDetail("reqr", sGuidListString & "", "reqr_detail_frame.aspx") %>
</body>
</html>
