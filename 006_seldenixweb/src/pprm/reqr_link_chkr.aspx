<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.reqr_link_chkr" %>
<html>
<head>
<title><%= utils.getRes("chkr_res", "ptREQR_RELATECHKR") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function showdetailchkr2(n,g){var f=document.getElementById('FrmShowDetailchkr');f.action='chkr_detail_frame.aspx?m=2';showdetailchkr(n,g);f.action='chkr_detail_frame.aspx';}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="reqr_link_chkr.aspx">
<input type="hidden" name="rguid" value="<%= utils.SInputEnc(sRguid) %>">
<input type="hidden" name="pguid" value="<%= utils.SInputEnc(msPGuid) %>">
<table width="98%" align="center" border="0">
<tr><td nowrap align="right">
 <%= utils.getRes("chkr_res", "ptSCHWord") %><input type="text" name="kwd" class="input" style="width:120px" value="<%= utils.SInputEnc(sKeyWord) %>">
 <select name="sstate" class="input"><%= utils.getCollListHtmlOptions("pCHKRSTATE", sState & "", ptALL_STATUS(), True) %></select>
 <select name="vguid" class="input"><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid & "", ptALL_VERSION(), True) %></select>
 <select name="mguid" class="input"><%= utils.getPModTreeHtmlOptions(msPGuid, sMGuid & "", ptALL_MODULE(), True) %></select>
 <select name="uguid" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUGuid & "", utils.getRes("pdaily_res", "msALL_PERSON"), True) %></select>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
</td></tr>
</table>
<table width="98%" align="center" border="0"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("98%", "tb1") %>
</form>
<%= listlib.WGWriteShowDetail("chkr", sGuidListString & "", "chkr_detail_frame.aspx") %>
</body>
</html>
