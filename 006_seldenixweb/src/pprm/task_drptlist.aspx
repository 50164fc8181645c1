<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.task_drptlist" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptTaskDailyReport") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin800(u){return window.open(u,'','width=800,height=600,resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function gotopage(i){document.frmSearch.cpg.value=i;document.frmSearch.submit();}
function sortby(o){document.frmSearch.odr.value=(document.frmSearch.odr.value==o)?-o:o;document.frmSearch.submit();}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="task_drptlist.aspx">
<input type="hidden" name="pguid" value="<%= utils.SInputEnc(strPguid) %>">
<input type="hidden" name="tiid" value="<%= utils.SInputEnc(Request.QueryString("tiid")) %>">
<input type="hidden" name="odr" value="<%= sOrderBy %>">
<table width="98%" align="center" border="0">
<tr><td nowrap align="right">
 <select name="selworktype" class="input"><%= utils.getWorkCateListHtmlOptions(strWT & "", "", True) %></select>
 <input type="checkbox" name="chkDate" id="chkDate" value="on"<% If chkDate & "" <> "" Then %> checked<% End If %>><label for="chkDate"><%= utils.getRes("pdaily_res", "msDATE") %></label>
 <input type="text" name="txtdate1" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(sDate1)) %>"> ~
 <input type="text" name="txtdate2" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(sDate2)) %>">
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>" onclick="document.frmSearch.cpg.value=1;">
</td></tr>
<tr><td nowrap align="right"><%= mlngTotalRds %> &nbsp;
 <a href="javascript:gotopage(1);">|&lt;</a> <a href="javascript:gotopage(<%= iCurPage - 1 %>);">&lt;</a>
 <input type="text" name="cpg" class="input" style="width:30px" value="<%= iCurPage %>">/<%= mlngTotalPgs %>
 <a href="javascript:gotopage(<%= iCurPage + 1 %>);">&gt;</a> <a href="javascript:gotopage(<%= mlngTotalPgs %>);">&gt;|</a></td></tr>
</table>
</form>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><a href="javascript:sortby(1);"><%= utils.getRes("pdaily_res", "ptDRPT_USER") %></a></td>
 <td nowrap><a href="javascript:sortby(2);"><%= utils.getRes("pdaily_res", "msDATE") %></a></td>
 <td nowrap colspan="3"><%= utils.getRes("plan_res", "ptTaskDailyReport") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptActualProgrss") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_STATE") %></td>
 <td nowrap><%= utils.getRes("pdaily_res", "msOPERATE") %></td></tr>
<%= GetList %>
</table>
</body>
</html>
