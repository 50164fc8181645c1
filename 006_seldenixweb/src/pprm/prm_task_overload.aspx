<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_task_overload" %>
<html xmlns:v="urn:schemas-microsoft-com:vml">
<head>
<title><%= utils.getRes("menu_res", "overload") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<style>v\:* { behavior: url(#default#VML); }</style>
</head>
<body>
<form name="frmOverload" id="frmOverload" method="post" action="prm_task_overload.aspx">
<input type="hidden" name="issubmit" value="Y">
<table width="98%" align="center" border="0">
<tr><td nowrap valign="top">
 <select name="uguid" class="input" multiple size="5"><%= utils.getDepartmentProjectUserListHtmlOptions(strUguid & "", True) %></select>
</td><td nowrap valign="top">
 <%= utils.getRes("pdaily_res", "msDATE") %>
 <input type="text" name="txtdtstart" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(sDtstart)) %>"> ~
 <input type="text" name="txtdtend" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(sDtend)) %>">
 <select name="overloadspan" class="input">
  <option value="DAY"<% If sOverLoadSpan = "DAY" Then %> selected<% End If %>>DAY</option>
  <option value="WEEK"<% If sOverLoadSpan = "WEEK" Then %> selected<% End If %>>WEEK</option>
  <option value="MONTH"<% If sOverLoadSpan = "MONTH" Then %> selected<% End If %>>MONTH</option>
  <option value="SELECTED"<% If sOverLoadSpan = "SELECTED" Then %> selected<% End If %>>SELECTED</option></select>
 <select name="ycoordinate" class="input">
  <option value="USER"<% If sYcoordinate = "USER" Then %> selected<% End If %>><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></option>
  <option value="DATE"<% If sYcoordinate = "DATE" Then %> selected<% End If %>><%= utils.getRes("pdaily_res", "msDATE") %></option></select>
 <select name="ShowOverload" class="input">
  <option value="CHART"<% If ShowOverload = "CHART" Then %> selected<% End If %>>CHART</option>
  <option value="TABLE"<% If ShowOverload = "TABLE" Then %> selected<% End If %>>TABLE</option></select>
 <br><%= utils.getRes("plan_res", "TooLowWork") %> &lt; <input type="text" name="toolowcontrol" class="input" style="width:30px" value="<%= toolowcontrol %>"><%= utils.getRes("plan_res", "ptHOUR") %>
 <input type="checkbox" name="chkdisplay" id="chkdisplay" value="Y"<% If chkdisplay Then %> checked<% End If %>><label for="chkdisplay"><%= utils.getRes("pdaily_res", "ptMONTHRPT_WFORCE") %></label>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
</td></tr>
</table>
</form>
<% If issubmit = "Y" Then %>
<% If ShowOverload = "TABLE" Then %>
<table align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<% OutDataTable() %>
</table>
<% Else %>
<% If IsArray(objVML.garrVMLData) AndAlso IsArray(objVML.garrVMLLabel) Then %><div align="center"><% objVML.VMLWriteOverLoadBarChart() %></div><% End If %>
<% End If %>
<% End If %>
</body>
</html>
