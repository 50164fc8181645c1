<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_edit_batch" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Module_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function pageLoad() {
<% If sInputErrMsg & "" <> "" Then %>	alert('<%= Replace(sInputErrMsg & "", "'", "\'") %>'); try { document.getElementById('<%= HttpUtility.JavaScriptStringEncode(sInputErrCtl & "") %>').focus(); } catch (e) {}
<% End If %>	<%= sOnLoadScritp %>
}
</script>
</head>
<body onload="pageLoad();">
<form id="frmBatch" runat="server">
<asp:Table id="Table2" runat="server" Width="100%">
<asp:TableRow><asp:TableCell Wrap="false">
<asp:Label id="lblProjectName" runat="server" /><asp:Label id="ProjectName" runat="server" Font-Bold="true" />
&nbsp;&nbsp;<asp:Label id="lblParent" runat="server" /><asp:DropDownList id="ddlParentModule" runat="server" CssClass="input" />
</asp:TableCell></asp:TableRow>
</asp:Table>
<asp:DataGrid id="dgModule" runat="server" AutoGenerateColumns="false" Width="100%" CssClass="tb1"
  HeaderStyle-CssClass="tdtitle" AlternatingItemStyle-CssClass="td1">
<Columns>
<asp:BoundColumn DataField="gguid" Visible="false" />
<asp:TemplateColumn ItemStyle-HorizontalAlign="Center"><ItemTemplate><asp:CheckBox id="chkIsSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtModuleName" runat="server" CssClass="input" Columns="30" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlModuleState" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtModuleDescript" runat="server" CssClass="input" Columns="50" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<div align="center">
<asp:Button id="btnAdd" runat="server" CssClass="btn" />
<asp:Button id="btnCopy" runat="server" CssClass="btn" />
<asp:Button id="btnDelete" runat="server" CssClass="btn" />
<asp:Button id="btnOK" runat="server" CssClass="btn" />
<asp:Button id="btnAddMore" runat="server" CssClass="btn" />
<asp:Button id="btnClose" runat="server" CssClass="btn" />
</div>
</form>
</body>
</html>
