<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmember_add_batch" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Member_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function pageLoad() {
<% If sInputErrMsg & "" <> "" Then %>	alert('<%= Replace(sInputErrMsg & "", "'", "\'") %>'); try { document.getElementById('<%= HttpUtility.JavaScriptStringEncode(sInputErrCtl & "") %>').focus(); } catch (e) {}
<% End If %>	<%= sOnLoadScritp %>
}
</script>
</head>
<body onload="pageLoad();">
<form id="frmBatch" runat="server">
<asp:Label id="lblProjectNameTitle" runat="server" /><asp:Label id="lblProjectName" runat="server" Font-Bold="true" />
<asp:DropDownList id="ddlSysUser" runat="server" Visible="false" />
<asp:DataGrid id="dgProjMem" runat="server" AutoGenerateColumns="false" Width="100%" CssClass="tb1"
  HeaderStyle-CssClass="tdtitle" AlternatingItemStyle-CssClass="td1">
<Columns>
<asp:TemplateColumn ItemStyle-HorizontalAlign="Center"><ItemTemplate><asp:CheckBox id="chkIsSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlSysUser" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:DropDownList id="ddlRole" runat="server" CssClass="input" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox id="txtAddDate" runat="server" CssClass="input" Columns="10" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<div align="center">
<asp:Button id="btnAdd" runat="server" CssClass="btn" />
<asp:Button id="btnDelete" runat="server" CssClass="btn" />
<asp:Button id="btnOK" runat="server" CssClass="btn" />
<asp:Button id="btnClose" runat="server" CssClass="btn" />
</div>
</form>
</body>
</html>
