<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.info_list" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sCodeUrl As String = Server.UrlEncode(InfoCD & "") %>
<html>
<head><title><%= MainCateDesc %></title><link rel="stylesheet" href="../main.css">
<% If Request.QueryString("type") & "" <> "" Then %><script language="javascript">location.replace('info_list.aspx?infocode=<%= sCodeUrl %>');</script><% End If %>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="info_list.aspx">
<select class="input" onchange="if (this.value != '') { this.form.infocode.value = this.value; this.form.submit(); }">
<option value=""> -------- </option>
<% For Each aCate As Object In New seldenix.business.catamanrescomm().mr_cates %>
<option value="<%= Server.HtmlEncode(aCate(0) & "") %>"<% If aCate(0) & "" = InfoCD & "" Then %> selected<% End If %>><%= Server.HtmlEncode(aCate(1) & "") %></option>
<% Next %>
</select>
<input name="infocode" class="input" value="<%= Server.HtmlEncode(InfoCD & "") %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<% If sCanadd & "" = "Y" Then %><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='info_edit.aspx?infocode=<%= sCodeUrl %>&action=add';"><% End If %>
</form>
<table width="100%" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle"><td><b><%= MainCateDesc %></b></td><%= LangCateDesc() %><td><%= utils.getRes("sysconfig_res", "strisvalid") %></td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr>
<% Do While Not ObjRst.EOF
	Dim sVL As String = ObjRst("infovalue").Value.ToString()
	Dim sVLUrl As String = Server.UrlEncode(sVL)
	If lcount Mod 2 = 0 Then tdclass = "class=td1" Else tdclass = ""
	lcount = lcount + 1 %>
<tr <%= tdclass %>><td><%= Server.HtmlEncode(sVL) %></td><%= getResource(sVL) %>
<td align="center"><%= utils.getCollInfo("VALID", ObjRst("isvalid").Value.ToString(), "") %></td>
<td align="center"><% If sCanupdate & "" = "Y" Then %><a href="info_edit.aspx?infocode=<%= sCodeUrl %>&infovalue=<%= sVLUrl %>&action=edit&sort=<%= Server.UrlEncode(ObjRst("infosort").Value.ToString()) %>"><%= utils.getRes("pub_res", "gs_EDIT") %></a><% End If %></td>
<td align="center"><% If sCandelete & "" = "Y" Then %><a href="info_edit.aspx?infocode=<%= sCodeUrl %>&infovalue=<%= sVLUrl %>&action=delete" onclick="return confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>');"><%= utils.getRes("pub_res", "gs_DELETE") %></a><% End If %></td>
<td align="center"><a href="info_list.aspx?infocode=<%= sCodeUrl %>&infovalue=<%= sVLUrl %>&type=up"><%= utils.getRes("pman_res", "pm_up") %></a></td>
<td align="center"><a href="info_list.aspx?infocode=<%= sCodeUrl %>&infovalue=<%= sVLUrl %>&type=down"><%= utils.getRes("pman_res", "pm_down") %></a></td></tr>
<% ObjRst.MoveNext()
Loop %>
</table>
</body>
</html>
