<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_add_batch" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptAddTask") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(o){if(typeof o=='string')o=document.getElementById(o);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(o,c){if(typeof o=='string')o=document.getElementById(o);if(o)o.style.backgroundColor='';}
function pageinit(){
<% If sInputErrMsg & "" <> "" Then %>
 alert('<%= utils.SJScriptStrEnc(sInputErrMsg) %>');
 try{document.getElementById('<%= utils.SJScriptStrEnc(sInputErrCtl) %>').focus();}catch(e){}
<% End If %>
<%= sOnLoadScritp %>
}
</script>
</head>
<body onload="pageinit();">
<form id="frmBatch" method="post" runat="server">
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<tr><td nowrap align="right"><asp:Label id="lblProjectName" runat="server" /></td><td colspan="3"><asp:Label id="ProjectName" runat="server" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblParent" runat="server" /></td>
 <td colspan="3"><asp:DropDownList id="ddlParentTask" runat="server" AutoPostBack="True" CssClass="input" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblVersion" runat="server" /></td>
 <td><asp:DropDownList id="ddlVersion" runat="server" AutoPostBack="True" CssClass="input" /></td>
 <td nowrap align="right"><asp:Label id="lblCalendar" runat="server" /></td>
 <td><asp:DropDownList id="ddlCalendar" runat="server" CssClass="input" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblMaster" runat="server" /></td>
 <td><asp:DropDownList id="ddlMasterUguid" runat="server" CssClass="input" /></td>
 <td nowrap align="right"><asp:Label id="lblChecker" runat="server" /></td>
 <td><asp:DropDownList id="ddlCheckUguid" runat="server" CssClass="input" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblPriority" runat="server" /></td>
 <td><asp:DropDownList id="ddlPriority" runat="server" CssClass="input" /></td>
 <td nowrap align="right"><asp:Label id="lblSeverity" runat="server" /></td>
 <td><asp:DropDownList id="ddlSeverity" runat="server" CssClass="input" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblIsControl" runat="server" /></td>
 <td><asp:CheckBox id="chkIsControl" runat="server" Enabled="False" /></td>
 <td nowrap align="right"><asp:Label id="lblNew_max_worktime" runat="server" /></td>
 <td><asp:Label id="New_max_worktime" runat="server" /> <asp:Label id="lblUnit" runat="server" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblEstimate_worktime" runat="server" /></td>
 <td><asp:Label id="Estimate_worktime" runat="server" /></td>
 <td nowrap align="right"><asp:Label id="lblAssigned_worktime" runat="server" /></td>
 <td><asp:Label id="Assigned_worktime" runat="server" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblEstimate_finishdate" runat="server" /></td>
 <td colspan="3"><asp:Label id="Estimate_finishdate" runat="server" /></td></tr>
<tr><td nowrap align="right"><asp:Label id="lblChangeMemo" runat="server" /></td>
 <td colspan="3"><asp:TextBox id="txtAddMemo" runat="server" TextMode="MultiLine" CssClass="input" Width="500px" Height="40px" /></td></tr>
</table>
<br>
<asp:DataGrid id="dgTask" runat="server" AutoGenerateColumns="False" Width="98%" HorizontalAlign="Center" CssClass="tb1" CellPadding="1" CellSpacing="0" BorderColor="Navy">
 <HeaderStyle HorizontalAlign="Center" Wrap="False" />
 <Columns>
  <asp:BoundColumn DataField="gguid" Visible="False" />
  <asp:TemplateColumn><ItemStyle HorizontalAlign="Center" /><ItemTemplate><asp:CheckBox id="chkIsSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtTaskName" runat="server" CssClass="input" Width="160px" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlTaskPhase" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlTaskType" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlTestUguid" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtStartDate" runat="server" CssClass="input" Width="80px" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtFinishDate" runat="server" CssClass="input" Width="80px" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtPduration" runat="server" CssClass="input" Width="40px" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlState" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemStyle HorizontalAlign="Center" /><ItemTemplate><asp:CheckBox id="chkIfTrace" runat="server" /></ItemTemplate></asp:TemplateColumn>
  <asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtMemo" runat="server" CssClass="input" Width="120px" /></ItemTemplate></asp:TemplateColumn>
 </Columns>
</asp:DataGrid>
<table width="98%" align="center" border="0">
<tr><td><asp:Label id="lblNoteTip" runat="server" /> <asp:Label id="lblNote" runat="server" /> <asp:Label id="lblNote2" runat="server" /> <asp:HyperLink id="lnkTaskType" runat="server" /></td></tr>
<tr><td align="center">
 <asp:Button id="btnAdd" runat="server" CssClass="btn" />
 <asp:Button id="btnDelete" runat="server" CssClass="btn" />
 <asp:Button id="btnCopy" runat="server" CssClass="btn" />
 <asp:Button id="btnOK" runat="server" CssClass="btn" />
 <asp:Button id="btnAddMore" runat="server" CssClass="btn" />
 <asp:Button id="btnClose" runat="server" CssClass="btn" />
</td></tr>
</table>
</form>
</body>
</html>
