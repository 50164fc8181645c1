<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.resbuild" %>
<html>
<head><title>Resource</title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function refresh_res() { location.href = 'resbuild.aspx?frame=fleft'; }
function cache_update() { location.href = 'resbuild.aspx?frame=fleft&cacheupdate=Y'; }
function debug(b) { location.href = 'resbuild.aspx?frame=fleft&debug=' + (b ? 'Y' : 'N'); }
function setResgroup(s) { parent.frames['listframe'].location.href = 'resbuild.aspx?frame=flist&search_resgroup=' + encodeURIComponent(s); }
function add_res() { parent.frames['dataframe'].location.href = 'resbuild.aspx?frame=fdata&act=add'; }
function window_onload() { }
function check_input() { return document.dataform.resgroup.value != '' && document.dataform.rescode.value != ''; }
function delete_res() { document.dataform.del.value = 'Y'; document.dataform.submit(); }
</script>
</head>
<%= generateHTML() %>
</html>
