<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.task_chkrlist" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptWorkManagement2") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function doselectall(){var a=document.getElementsByName('check_addconf');var c=document.form_Data.checkall_addconf.checked;for(var i=0;i<a.length;i++)if(!a[i].disabled)a[i].checked=c;}
function delcheckall(g,o){if(!o.checked)document.form_Data.checkall_addconf.checked=false;}
function dosearch(){document.form_Data.act.value='';document.form_Data.submit();}
function doaction(a){var s='';var l=document.getElementsByName('check_addconf');for(var i=0;i<l.length;i++)if(l[i].checked&&l[i].value!='')s+=l[i].value+',';if(s=='')return;document.form_Data.chkrlist.value=s;document.form_Data.act.value=a;document.form_Data.submit();}
</script>
</head>
<body>
<form name="form_Data" id="form_Data" method="post" action="task_chkrlist.aspx">
<input type="hidden" name="pguid" value="<%= utils.SInputEnc(msPguid) %>">
<input type="hidden" name="tiid" value="<%= utils.SInputEnc(sTaskGuid) %>">
<input type="hidden" name="act" value="">
<input type="hidden" name="chkrlist" value="">
<table width="98%" align="center" border="0">
<tr><td nowrap><a href="task_view_work.aspx?pguid=<%= Server.UrlEncode(msPguid & "") %>&tiid=<%= Server.UrlEncode(sTaskGuid & "") %>"><%= utils.getRes("plan_res", "ptWorkManagement2") %></a></td>
<td nowrap align="right">
 <%= utils.getRes("chkr_res", "ptSCHWord") %><input type="text" name="kwd" class="input" style="width:120px" value="<%= utils.SInputEnc(sKeyWord) %>">
 <select name="sstate" class="input"><%= utils.getCollListHtmlOptions("pCHKRSTATE", sState & "", utils.getRes("ptest_res", "ptALL_STATUS"), True) %></select>
 <select name="vguid" class="input"><%= utils.getPVerListHtmlOptions(msPguid, sVGuid & "", utils.getRes("ptest_res", "ptALL_VERSION"), True) %></select>
 <select name="mguid" class="input"><%= utils.getPModTreeHtmlOptions(msPguid, sMGuid & "", utils.getRes("ptest_res", "ptALL_MODULE"), True) %></select>
 <select name="uguid" class="input"><%= utils.getPMemListHTMLOptions(msPguid, sUGuid & "", utils.getRes("pdaily_res", "msALL_PERSON"), True) %></select>
 <input type="button" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>" onclick="dosearch();">
</td></tr>
</table>
<table width="98%" align="center" border="0"><tr><%= objList.WGDisplayGridTopHeader() %></tr></table>
<% objList.WGDisplayGrid("98%", "tb1") %>
<% If bCanAdd Then %><div align="center"><input type="button" class="btn" value="<%= utils.getRes("plan_res", "ptADDWORK") %>" onclick="doaction('toWk');"></div><% End If %>
</form>
<%= objList.WGWriteShowDetail("chkr", sGuidListString & "", "chkr_detail_frame.aspx") %>
</body>
</html>
