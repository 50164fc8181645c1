<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.techlevel_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "tllevel") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form id="form1" runat="server">
<asp:ValidationSummary id="valSum" runat="server" EnableClientScript="false" />
<asp:Label id="err_label" runat="server" ForeColor="Red" />
<asp:DataGrid id="DataGrid1" runat="server" Visible="false" />
<asp:DataGrid id="tech_datagrid" runat="server" AutoGenerateColumns="false" DataKeyField="tllevel" ShowFooter="true" Width="100%" CssClass="tb1"
  HeaderStyle-CssClass="tdtitle" AlternatingItemStyle-CssClass="td1">
<Columns>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tllevel") %></ItemTemplate>
<EditItemTemplate><%# Eval("tllevel") %></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tllevel_add" runat="server" Columns="4" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tllevel_add" ValidationExpression='<%# id_exp %>' ErrorMessage='<%# Cols(0)(4) %>' Display="None" EnableClientScript="false" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(Eval("tldesc") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tldesc_edit" runat="server" Text='<%# Eval("tldesc") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tldesc_add" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Server.HtmlEncode(Eval("tldesclong") & "") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tldesclong_edit" runat="server" Text='<%# Eval("tldesclong") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tldesclong_add" runat="server" /></FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tlworkfeelv") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tlworkfeelv_edit" runat="server" Columns="8" Text='<%# Eval("tlworkfeelv") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tlworkfeelv_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tlworkfeelv_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(3)(4) %>' Display="None" EnableClientScript="false" />
</FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tlworkbase") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tlworkbase_edit" runat="server" Columns="8" Text='<%# Eval("tlworkbase") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tlworkbase_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tlworkbase_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(4)(4) %>' Display="None" EnableClientScript="false" />
</FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tlmonthfix") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tlmonthfix_edit" runat="server" Columns="8" Text='<%# Eval("tlmonthfix") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tlmonthfix_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tlmonthfix_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(5)(4) %>' Display="None" EnableClientScript="false" />
</FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tldevelopfee") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tldevelopfee_edit" runat="server" Columns="8" Text='<%# Eval("tldevelopfee") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tldevelopfee_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tldevelopfee_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(6)(4) %>' Display="None" EnableClientScript="false" />
</FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tlbasebonus") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tlbasebonus_edit" runat="server" Columns="8" Text='<%# Eval("tlbasebonus") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tlbasebonus_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tlbasebonus_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(7)(4) %>' Display="None" EnableClientScript="false" />
</FooterTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate><%# Eval("tlallowance") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tlallowance_edit" runat="server" Columns="8" Text='<%# Eval("tlallowance") & "" %>' /></EditItemTemplate>
<FooterTemplate><asp:TextBox id="tlallowance_add" runat="server" Columns="8" />
<asp:RegularExpressionValidator runat="server" ControlToValidate="tlallowance_add" ValidationExpression='<%# money_exp %>' ErrorMessage='<%# Cols(8)(4) %>' Display="None" EnableClientScript="false" />
<asp:LinkButton runat="server" CommandName="Insert" Text="+" />
</FooterTemplate>
</asp:TemplateColumn>
<asp:EditCommandColumn />
<asp:ButtonColumn CommandName="Delete" Text="X" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
