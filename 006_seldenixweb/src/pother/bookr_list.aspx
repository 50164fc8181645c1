<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bookr_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("resource_res", "book_query_list") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<% If listlib.goWGRecordSet IsNot Nothing Then %>
<form name="frmSearch" id="frmSearch" method="get" action="bookr_list.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="sKeyWord" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("pub_res", "strMainCate") %><select name="sCatalog" class="input"><%= utils.getCateTreeInfoHtmlOptions("media", sCatalog, "", True) %></select>
<%= utils.getRes("resource_res", "book_bklangtype") %><select name="sLanguage" class="input"><%= utils.getCollListHtmlOptions("res_langtype", sLanguage, "", True) %></select>
<%= utils.getRes("resource_res", "book_state") %><select name="sStatus" class="input"><%= utils.getCollListHtmlOptions("res_statustype", sStatus, "", True) %></select>
<%= utils.getRes("resource_res", "book_borrower") %><select name="sBorrower" class="input"><%= utils.getUserListHtmlOptions(sBorrower, "", True) %></select>
<%= utils.getRes("resource_res", "book_borrowstatus") %><select name="sBorrowstatus" class="input"><%= utils.getCollListHtmlOptions("res_borrowtype", sBorrowstatus, "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='bookr_edit.aspx?acttype=SUBMIT&act=ADD';">
</td></tr></table>
<table width="100%"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("100%", "") %>
</form>
<%= listlib.WGWriteShowDetail("bookr", sGuidListString & "", "bookr_detail_frame.aspx") %>
<% End If %>
</body>
</html>
