<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_monthrpt" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("menu_res", "drpt_monthrpt") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="drpt_monthrpt.aspx">
<input type="hidden" name="show" value="data">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("pdaily_res", "ptMONTHRPT_TIME") %>
<input name="datstartdate" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(strStartDate) & "") %>">-<input name="datfinishdate" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(strFinishDate) & "") %>">
<select name="seluguid" class="input"><option value="all"<%= If(strUguid & "" = "all", " selected", "") %>>*</option><%= utils.getUserListHtmlOptions(strUguid & "", "", True) %></select>
<select name="selpguid" class="input"><%= utils.getProjListHtmlOptions(strPguid & "", " ", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
</form>
<% If Not bUserExist Then %><font color="red"><%= utils.getRes("pub_res", "ptMsgNoResult") %></font><% End If %>
<%= arrWorkCateStrDisplay %>
<% If msshowpreview = "data" Then %>
<script language="javascript">location.replace('drpt_monthrpt.aspx?<%= HttpUtility.JavaScriptStringEncode(Request.QueryString.ToString()) %>&show=data');</script>
<% End If %>
</body>
</html>
