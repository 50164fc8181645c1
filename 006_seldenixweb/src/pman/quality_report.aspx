<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.quality_report" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim bSelected As Object = False %>
<html xmlns:v="urn:schemas-microsoft-com:vml">
<head><title>quality_report</title><link rel="stylesheet" href="../main.css">
<style>v\:* { behavior: url(#default#VML); }</style>
</head>
<body>
<form name="frmReport" id="frmReport" method="post" action="quality_report.aspx">
<select name="selProj" class="input" onchange="this.form.selVer.value=''; this.form.submit();"><option value="all">*</option><%= oProjList.getUadminProjListHtmlOptions(msUGuid, msPGuid, "", True, bSelected) %></select>
<select name="selVer" class="input" onchange="this.form.submit();"><% If msPGuid <> "all" Then %><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid, "", False) %><% Else %><option value=""></option><% End If %></select>
</form>
<table border="1" cellspacing="0" cellpadding="1" width="100%">
<tr class="tdtitle"><td colspan="2">&nbsp;</td><%= strTblHeaderTds %><td align="center"><%= utils.getRes("pman_res", "type_total") %></td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr>
<tr><td rowspan="<%= iTaskPhase %>" align="center">&nbsp;</td>
<%= strTblItems %>
<tr><td colspan="2" align="center"><%= utils.getRes("pman_res", "type_total") %></td><%= strTblFoot %></tr>
</table>
<br>
<table border="1" cellspacing="0" cellpadding="1">
<tr><td rowspan="<%= iTaskPhase %>" align="center">&nbsp;</td>
<%= strTblItems2 %>
</table>
<% objVML.VMLWriteBarChart() %>
<br>
<table border="1" cellspacing="0" cellpadding="1" width="100%">
<tr class="tdtitle"><td>&nbsp;</td><%= strTblHeaderTds3 %><td align="center"><%= utils.getRes("pman_res", "type_total") %></td></tr>
<tr><%= strTblItems3 %>
<tr><td align="center"><%= utils.getRes("pman_res", "type_total") %></td><%= strTblFoot3 %></tr>
</table>
<% objVML2.VMLWriteBarChart() %>
<% oPie3.VMLDraw3DPie() %>
<br>
<table border="1" cellspacing="0" cellpadding="1" width="100%">
<tr class="tdtitle"><td>&nbsp;</td><%= strTblHeaderTds3 %><td align="center"><%= utils.getRes("pman_res", "type_total") %></td></tr>
<tr><%= strTblItems4 %>
<tr><td align="center"><%= utils.getRes("pman_res", "type_total") %></td><%= strTblFoot4 %></tr>
</table>
<br>
<table border="1" cellspacing="0" cellpadding="1" width="100%">
<tr class="tdtitle"><td>&nbsp;</td><%= strTblHeaderTds3 %><td align="center"><%= utils.getRes("pman_res", "type_total") %></td></tr>
<tr><%= strTblItems5 %>
<tr><td align="center"><%= utils.getRes("pman_res", "type_total") %></td><%= strTblFoot5 %></tr>
</table>
</body>
</html>
