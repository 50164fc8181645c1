<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_list_test_nw" %>
<html>
<head>
<title><%= ptTEST_PAGETITLE() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function showdetailchkr2(n,g){var f=document.getElementById('FrmShowDetailchkr');f.action='chkr_detail_frame.aspx?m=2';showdetailchkr(n,g);f.action='chkr_detail_frame.aspx';}
function checkall(name,all){var a=document.getElementsByName(name);for(var i=0;i<a.length;i++)if(!a[i].disabled)a[i].checked=document.getElementById(all).checked;}
function changechksel(){checkall('chkSel','chkselall');}
function changechkisok(){checkall('chkIsOk','chkisokall');}
function dosearch(){document.frmBatchReport.issubmit.value='';document.frmBatchReport.submit();}
function dobatch(){document.frmBatchReport.issubmit.value='Y';document.frmBatchReport.submit();}
</script>
<%= writeContextClientFunction("chkr_list") %>
</head>
<body>
<form name="frmBatchReport" id="frmBatchReport" method="post" action="chkr_list_test_nw.aspx?IfBatch=Y&pguid=<%= Server.UrlEncode(msPGuid & "") %>&uguid=<%= Server.UrlEncode(Request.QueryString("uguid") & "") %>">
<input type="hidden" name="issubmit" value="">
<table width="98%" align="center" border="0">
<tr>
 <td nowrap><%= utils.HtmlEncode(msPName & "") %></td>
 <td nowrap align="right">
  <%= ptSCHWord() %><input type="text" name="kwd" class="input" style="width:120px" value="<%= utils.SInputEnc(sKeyWord) %>">
  <select name="sstate" class="input"><%= utils.getCollListHtmlOptions("pWORKSTATE", sState & "", ptALL_STATUS(), True) %></select>
  <select name="vguid" class="input"><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid, ptALL_VERSION(), True) %></select>
  <select name="tiid" class="input"><%= utils.getPTaskTreeHtmlOptions(msPGuid, sTiid & "", ptALL_TASK(), "NP") %></select>
  <select name="wkuguid" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, swkuguid & "", ptALL_TEST_MAN(), True) %></select>
  <input type="button" class="btn" value="<%= ptSearch() %>" onclick="dosearch();">
 </td>
</tr>
</table>
<table width="98%" align="center" border="0"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("98%", "tb1") %>
<br>
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="2"><%= ptCHKR_TEST() %></td></tr>
<tr><td nowrap align="right"><%= ptTEST_RESULT() %></td>
 <td><textarea name="testresult" class="input" style="width:600px;height:60px"></textarea></td></tr>
<tr><td colspan="2" align="center"><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="dobatch();"></td></tr>
</table>
</form>
<input type="hidden" name="hidGuid" id="hidGuid" value="">
<input type="hidden" name="hidState" id="hidState" value="">
<input type="hidden" name="iNum" id="iNum" value="">
<%= listlib.WGWriteShowDetail("chkr", sGuidListString & "", "chkr_detail_frame.aspx") %>
<%= listlib.WGWriteShowDetail("plan", sPlanGuidListString & "", "plan_detail_frame.aspx") %>
<% WorkflowLibrary.WKSWriteActionContext("chkr", False) %>
</body>
</html>
