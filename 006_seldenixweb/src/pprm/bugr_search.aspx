<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_search" %>
<html>
<head>
<title><%= Server.HtmlEncode(msPName & "") %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdover'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function showdetailbugr2(n, g) { location = 'bugr_detail_frame.aspx?bguid=' + g + '&m=2'; }
function showdetailbugr3(n, g) { location = 'bugr_detail_frame.aspx?bguid=' + g + '&m=3'; }
// Picker mode (opened with tform/ttitle/tvalue): the chosen record goes back to the opener's form.
function SetRtnVal(g, c) {
    try {
        var f = window.opener.document.forms['<%= HttpUtility.JavaScriptStringEncode(tform & "") %>'];
        f.elements['<%= HttpUtility.JavaScriptStringEncode(tvalue & "") %>'].value = g;
        f.elements['<%= HttpUtility.JavaScriptStringEncode(ttitle & "") %>'].value = c;
    } catch (e) { }
    window.close();
}
<%= editlib.WEExtendFieldSetScript() %>
</script>
<%= writeContextClientFunction("bugr_search") %>
</head>
<body>
<p class="title"><%= Server.HtmlEncode(msPName & "") %></p>
<form name="frmbgadd" method="post" action="bugr_search.aspx?submit=Y&amp;pguid=<%= Server.UrlEncode(msPGuid & "") %>" onsubmit="return checkform();">
<table>
<% Dim oCtl As Object
For Each oCtl In editlib.garrWEControls
    If IsArray(oCtl) Then %><tr><%= editlib.WEShowControl(oCtl(0)) %></tr>
<%  End If
Next %>
<tr><td></td><td><input type="submit" class="btn" value="Search"></td></tr>
</table>
<table width="100%"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("100%", "list") %>
</form>
<input type="hidden" id="hidGuid" name="hidGuid"><input type="hidden" id="hidState" name="hidState"><input type="hidden" id="iNum" name="iNum">
<% wkslib.WKSWriteActionContext("bugr", False) %>
<%= listlib.WGWriteShowDetail("bugr", sGuidListString & "", "bugr_detail_frame.aspx") %>
<script language="javascript">
function checkform() {
<%= editlib.gsWECheckScript %>
return true;
}
</script>
</body>
</html>
