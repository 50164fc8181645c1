<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_state_date" %>
<html>
<head><title></title>
<script language="javascript">
var f = null;
try { f = parent.document.forms['<%= HttpUtility.JavaScriptStringEncode(If(sSource & "" = "", "frmbgadd", sSource & "")) %>']; } catch (e) {}
function setv(n, v) { if (!f) return; var a = [n, n + 'ReadOnly']; for (var i = 0; i < a.length; i++) { var e = f.elements[a[i]]; if (e) e.value = v; } }
setv('plan_use_worktime', '<%= plan_use_worktime %>');
setv('used_worktime_progress', '<%= used_worktime_progress %>');
setv('startdate', '<%= startdate %>');
setv('old_estimate_finishdate', '<%= old_estimate_finishdate %>');
setv('old_estimate_size', '<%= old_estimate_size %>');
setv('uncheck_worktime', '<%= uncheck_worktime %>');
setv('old_confirm_uguid', '<%= HttpUtility.JavaScriptStringEncode(old_confirm_uguid & "") %>');
setv('old_confirm_time', '<%= HttpUtility.JavaScriptStringEncode(old_confirm_time & "") %>');
setv('used_worktime', '<%= used_worktime %>');
setv('finished_worktime', '<%= finished_worktime %>');
setv('used_worktime_warp', '<%= used_worktime_warp %>');
setv('finished_worktime_progress', '<%= finished_worktime_progress %>');
setv('plan_use_worktime_progress', '<%= plan_use_worktime_progress %>');
setv('finished_worktime_progress_warp', '<%= finished_worktime_progress_warp %>');
setv('used_span', '<%= used_span %>');
setv('old_estimate_span', '<%= old_estimate_span %>');
setv('used_span_warp', '<%= used_span_warp %>');
setv('assigned_worktime', '<%= assigned_worktime %>');
setv('old_estimate_worktime', '<%= old_estimate_worktime %>');
setv('assigned_worktime_warp', '<%= assigned_worktime_warp %>');
setv('old_estimate_worktime_warp', '<%= old_estimate_worktime_warp %>');
setv('assigned_span', '<%= assigned_span %>');
setv('assigned_span_warp', '<%= assigned_span_warp %>');
setv('old_estimate_span_warp', '<%= old_estimate_span_warp %>');
setv('forcast_worktime', '<%= forcast_worktime %>');
setv('forcast_worktime_warp', '<%= forcast_worktime_warp %>');
setv('forcast_span', '<%= forcast_span %>');
setv('forcast_span_warp', '<%= forcast_span_warp %>');
setv('todo_reqr', '<%= todo_reqr %>'); setv('doing_reqr', '<%= doing_reqr %>'); setv('done_reqr', '<%= done_reqr %>'); setv('cancel_reqr', '<%= cancel_reqr %>'); setv('total_reqr', '<%= total_reqr %>');
setv('todo_bugr', '<%= todo_bugr %>'); setv('doing_bugr', '<%= doing_bugr %>'); setv('done_bugr', '<%= done_bugr %>'); setv('cancel_bugr', '<%= cancel_bugr %>'); setv('total_bugr', '<%= total_bugr %>');
setv('iscontrol', '<%= HttpUtility.JavaScriptStringEncode(iscontrol & "") %>');
setv('new_max_worktime', '<%= new_max_worktime %>');
</script>
</head>
<body></body>
</html>
