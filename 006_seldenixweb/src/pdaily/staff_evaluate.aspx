<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.staff_evaluate" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "tllevel") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form id="form1" runat="server">
<asp:ValidationSummary id="valSum" runat="server" EnableClientScript="false" />
<asp:Label id="err_label" runat="server" ForeColor="Red" />
<asp:DataGrid id="staff_datagrid" runat="server" AutoGenerateColumns="false" DataKeyField="gguid" Width="100%" CssClass="tb1"
  HeaderStyle-CssClass="tdtitle" AlternatingItemStyle-CssClass="td1">
<Columns>
<asp:TemplateColumn Visible="false"><ItemTemplate><%# Eval("gguid") %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><%# Server.HtmlEncode(Eval("ucd") & "") %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><%# Server.HtmlEncode(Eval("uname") & "") %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(utils.getUserValue(Eval("seniormember") & "", "uname") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="seniormember_edit" runat="server" Text='<%# Eval("seniormember") & "" %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(Eval("teclevel") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="teclevel_edit" runat="server" Columns="4" Text='<%# Eval("teclevel") & "" %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(Eval("headshiplevel") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="headshiplevel_edit" runat="server" Columns="4" Text='<%# Eval("headshiplevel") & "" %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:EditCommandColumn />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
