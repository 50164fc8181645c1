<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_menu_btn" %>
<% Dim sMenuRows As String = GetSubMenu() & "" %>
<html>
<head>
<link rel="stylesheet" href="main.css">
<script language="javascript">
// A menu button: the next level opens here; a third-level item opens its page in the main frame.
function gotomenu(m1, m1name, m1desc, m1project, m2, m2name, m2desc, m2project, m3, m3name, m3desc, m3project, lastm) {
    var q = 'm1=' + encodeURIComponent(m1);
    if (lastm >= 2) q += '&m2=' + encodeURIComponent(m2);
    if (lastm == 3) {
        q += '&m3=' + encodeURIComponent(m3);
        parent.main.location = 'prm_menu_btn.aspx?' + q;
    } else {
        location = 'prm_menu_btn.aspx?' + q;
    }
    try { parent.topframe.location = 'prm_topframe_btn.aspx?' + q; } catch (e) { }
}
function gotoback(m1, m2, m5, url, lastm) {
    location = url;
    try { parent.topframe.location = 'prm_topframe_btn.aspx?m1=' + encodeURIComponent(m1); } catch (e) { }
}
</script>
</head>
<body>
<table>
<%= sMenuRows %>
</table>
</body>
</html>
