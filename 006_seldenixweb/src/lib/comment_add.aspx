<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.comment_add" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("comment_res", "ptCOMM_TITLE") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function AddReceiver(o) {
	var f = document.frmcomment.uname;
	if (o.value != '') f.value = (f.value == '' ? '' : f.value + ',') + o.value;
	o.selectedIndex = 0;
}
</script>
</head>
<body>
<form name="frmcomment" id="frmcomment" method="post" enctype="multipart/form-data" action="comment_add.aspx?act=<%= Server.UrlEncode(sAction & "") %>&upd=1&gguid=<%= Server.UrlEncode(sGguid & "") %>&objguid=<%= Server.UrlEncode(objGuid & "") %>&objtp=<%= Server.UrlEncode(objTp & "") %>">
<table width="100%" class="tb1">
<tr><td class="tdtitle" colspan="2"><%= Server.HtmlEncode(gPname & "") %> <%= utils.FmtTime100(addtime & "") %></td></tr>
<tr><td nowrap><%= utils.getRes("comment_res", "ptCOMM_TITLE") %></td><td><input name="txt_title" class="input" style="width:600px" maxlength="200" value="<%= Server.HtmlEncode(sTitle & "") %>"></td></tr>
<tr><td nowrap><%= utils.getRes("comment_res", "ptCOMM_CONTENT") %></td><td><%= utils.getMDataInputHtml("frmcomment", "ta_Desc", sComments & "", "600px", "150px", "") %></td></tr>
<% If sAction = "add" Then %>
<tr><td nowrap><%= utils.getRes("personal_res", "msP_MSG_RECVER") %></td><td>
<input type="checkbox" name="chkDefaultReceiver" id="chkDefaultReceiver" checked><label for="chkDefaultReceiver"><%= utils.getRes("comment_res", "ptCOMM_ADDMAN") %></label>
<input name="uname" class="input" style="width:300px">
<select class="input" onchange="AddReceiver(this);"><%= utils.getUserListHtmlOptions("", " -------- ", True) %></select>
<select class="input" onchange="AddReceiver(this);"><%= getProjListHtmlOptions2(" -------- ", True) %></select>
<select class="input" onchange="AddReceiver(this);"><%= getDepartmentListHtmlOptions(" -------- ", True) %></select>
</td></tr>
<% End If %>
<tr><td nowrap valign="top"><%= utils.getRes("comment_res", "ptCOMM_FILE") %></td><td>
<% If sGguid & "" <> "" Then %><%= objUpload.getFileEditHtml("frmcomment", "COMMENT", sGguid & "", True, "../lib/") %><% Else %><%= objUpload.getFileInputHtml("frmcomment") %><% End If %>
</td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="location.href='comment_detail.aspx?objguid=<%= Server.UrlEncode(objGuid & "") %>&objtp=<%= Server.UrlEncode(objTp & "") %>';"></td></tr>
</table>
</form>
</body>
</html>
