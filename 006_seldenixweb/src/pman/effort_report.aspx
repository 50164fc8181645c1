<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.effort_report" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim bSelected As Object = False %>
<html xmlns:v="urn:schemas-microsoft-com:vml">
<head><title>effort_report</title><link rel="stylesheet" href="../main.css">
<style>v\:* { behavior: url(#default#VML); }</style>
</head>
<body>
<form name="frmReport" id="frmReport" method="post" action="effort_report.aspx">
<select name="selProj" class="input" onchange="this.form.selVer.value=''; this.form.submit();"><option value="all">*</option><%= oProjList.getUadminProjListHtmlOptions(msUGuid, msPGuid, "", True, bSelected) %></select>
<select name="selVer" class="input" onchange="this.form.submit();"><% If msPGuid <> "all" Then %><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid, "", False) %><% Else %><option value=""></option><% End If %></select>
</form>
<table border="1" cellspacing="0" cellpadding="1" width="100%">
<tr class="tdtitle"><td colspan="2" rowspan="2">&nbsp;</td>
<% If iDev > 0 Then %><td colspan="<%= iDev + 1 %>" align="center"><%= utils.getRes("infolist_res", "TASKTYPEGROUP_DEVELOP") %></td><% End If %>
<% If iMan > 0 Then %><td colspan="<%= iMan %>" align="center"><%= utils.getRes("infolist_res", "TASKTYPEGROUP_MANAGE") %></td><% End If %>
<% If iSqa > 0 Then %><td colspan="<%= iSqa %>" align="center"><%= utils.getRes("infolist_res", "TASKTYPEGROUP_SQA") %></td><% End If %>
<% If iOther > 0 Then %><td colspan="<%= iOther %>" align="center"><%= utils.getRes("infolist_res", "TASKTYPEGROUP_OTHER") %></td><% End If %>
<td rowspan="2" align="center"><%= utils.getRes("pman_res", "type_total") %></td></tr>
<tr class="tdtitle"><%= strTblDevSubcate %><% If iDev > 0 Then %><td align="center" nowrap><%= utils.getRes("pman_res", "phase_total") %></td><% End If %><%= strTblManSubcate %><%= strTblSqaSubcate %><%= strTblOtherSubcate %></tr>
<tr><td rowspan="<%= iTaskPhase %>" align="center">&nbsp;</td>
<%= strTblItems %>
</table>
<br>
<table border="1" cellspacing="0" cellpadding="1" width="100%">
<tr class="tdtitle"><td colspan="2">&nbsp;</td><td align="center"><%= utils.getRes("infolist_res", "TASKTYPEGROUP_DEVELOP") %></td><td align="center">%</td><td align="center">%</td><td align="center">&nbsp;</td></tr>
<tr><td rowspan="<%= iTaskPhase %>" align="center">&nbsp;</td>
<%= strTblItems2 %>
</table>
<br>
<table border="1" cellspacing="0" cellpadding="1">
<tr><%= strTblItems3 %></tr>
<tr><td align="center" bgcolor="#96BAE6"><%= utils.getRes("infolist_res", "TASKTYPEGROUP_DEVELOP") %></td><%= strTblItems3Foot1 %></tr>
<tr><td align="center" bgcolor="#96BAE6">&nbsp;</td><%= strTblItems3Foot2 %></tr>
</table>
<br>
<table><tr><td><% oPie.VMLDraw3DPie() %></td><td><% oPie2.VMLDraw3DPie() %></td></tr></table>
</body>
</html>
