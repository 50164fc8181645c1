<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.headlevel_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "hllevel") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form id="form1" runat="server">
<asp:ValidationSummary id="valSum" runat="server" EnableClientScript="false" />
<asp:Label id="err_label" runat="server" ForeColor="Red" />
<asp:DataGrid id="DataGrid1" runat="server" Visible="false" />
<asp:DataGrid id="head_datagrid" runat="server" AutoGenerateColumns="false" DataKeyField="hllevel" ShowFooter="true" Width="100%" CssClass="tb1"
  HeaderStyle-CssClass="tdtitle" AlternatingItemStyle-CssClass="td1">
<Columns>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("hllevel") %></ItemTemplate>
<EditItemTemplate><%# Eval("hllevel") %></EditItemTemplate>
<FooterTemplate><asp:TextBox id="hllevel_add" runat="server" Columns="4" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="hllevel_add" ValidationExpression='<%# id_exp %>' ErrorMessage='<%# Cols(0)(4) %>' Display="None" EnableClientScript="false" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(Eval("hldesc") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="hldesc_edit" runat="server" Text='<%# Eval("hldesc") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="hldesc_add" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(Eval("hldesclong") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="hldesclong_edit" runat="server" Text='<%# Eval("hldesclong") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="hldesclong_add" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("hlbasebonus") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="hlbasebonus_edit" runat="server" Columns="8" Text='<%# Eval("hlbasebonus") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="hlbasebonus_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="hlbasebonus_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(3)(4) %>' Display="None" EnableClientScript="false" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("hlallowance") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="hlallowance_edit" runat="server" Columns="8" Text='<%# Eval("hlallowance") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="hlallowance_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="hlallowance_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(4)(4) %>' Display="None" EnableClientScript="false" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><asp:CheckBox runat="server" Enabled="false" Checked='<%# ischecked(Eval("ismanager") & "") %>' /></ItemTemplate>
<EditItemTemplate><asp:CheckBox id="ismanager_edit" runat="server" Checked='<%# ischecked(Eval("ismanager") & "") %>' /></EditItemTemplate>
<FooterTemplate><asp:CheckBox id="ismanager_add" runat="server" />
<asp:LinkButton runat="server" CommandName="Insert" Text="+" /></FooterTemplate>
</asp:TemplateColumn>
<asp:EditCommandColumn />
<asp:ButtonColumn CommandName="Delete" Text="X" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
