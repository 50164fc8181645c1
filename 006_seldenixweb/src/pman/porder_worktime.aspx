<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.porder_worktime" %>
<html>
<head><title></title>
<script language="javascript">
try { parent.document.forms['<%= HttpUtility.JavaScriptStringEncode(sFormName & "") %>'].elements['<%= HttpUtility.JavaScriptStringEncode(sDurName & "") %>'].value = '<%= HttpUtility.JavaScriptStringEncode(sDur & "") %>'; } catch (e) {}
</script>
</head>
<body></body>
</html>
