<%@ Page Language="vb" %>
<html>
<head>
<link rel="stylesheet" href="main.css">
<script language="javascript">
// Hides or shows the menu frame of the main/main2 frameset.
function pullpush() {
    var fs = parent.document.getElementById('fsBody');
    if (!fs) return;
    fs.cols = (fs.cols.indexOf('0,') == 0) ? '180,10,*' : '0,10,*';
}
</script>
</head>
<body style="margin:0">
<a href="#" onclick="pullpush();return false;" title="menu">&#8596;</a>
</body>
</html>
