<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cmm_research" %>
<html>
<head><title>CMM</title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= sErrorMsg %></font> <b><%= sMsg %></b>
<form id="form1" runat="server">
<table width="100%" class="tb1">
<tr><td>1. CMM适合我们公司吗</td></tr>
<tr><td><asp:RadioButton id="opt1_1" runat="server" GroupName="grp1" Text="A" /> <asp:RadioButton id="opt1_2" runat="server" GroupName="grp1" Text="B" /> <asp:RadioButton id="opt1_3" runat="server" GroupName="grp1" Text="C" /> <asp:RadioButton id="opt1_4" runat="server" GroupName="grp1" Text="D" /></td></tr>
<tr><td>2. 对公司项目管理水平的现状是</td></tr>
<tr><td><asp:RadioButton id="opt2_1" runat="server" GroupName="grp2" Text="A" /> <asp:RadioButton id="opt2_2" runat="server" GroupName="grp2" Text="B" /> <asp:RadioButton id="opt2_3" runat="server" GroupName="grp2" Text="C" /> <asp:RadioButton id="opt2_4" runat="server" GroupName="grp2" Text="D" /></td></tr>
<tr><td>3. 对CMM实施前的项目管理满意度</td></tr>
<tr><td><asp:RadioButton id="opt3_1" runat="server" GroupName="grp3" Text="A" /> <asp:RadioButton id="opt3_2" runat="server" GroupName="grp3" Text="B" /> <asp:RadioButton id="opt3_3" runat="server" GroupName="grp3" Text="C" /> <asp:RadioButton id="opt3_4" runat="server" GroupName="grp3" Text="D" /></td></tr>
<tr><td>4. 严格实施CMM对公司的未来</td></tr>
<tr><td><asp:RadioButton id="opt4_1" runat="server" GroupName="grp4" Text="A" /> <asp:RadioButton id="opt4_2" runat="server" GroupName="grp4" Text="B" /> <asp:RadioButton id="opt4_3" runat="server" GroupName="grp4" Text="C" /> <asp:RadioButton id="opt4_4" runat="server" GroupName="grp4" Text="D" /></td></tr>
<tr><td>5. CMM实施对个人的价值</td></tr>
<tr><td><asp:RadioButton id="opt5_1" runat="server" GroupName="grp5" Text="A" /> <asp:RadioButton id="opt5_2" runat="server" GroupName="grp5" Text="B" /> <asp:RadioButton id="opt5_3" runat="server" GroupName="grp5" Text="C" /> <asp:RadioButton id="opt5_4" runat="server" GroupName="grp5" Text="D" /></td></tr>
<tr><td>6. CMM是否可以提高项目管理水平</td></tr>
<tr><td><asp:RadioButton id="opt6_1" runat="server" GroupName="grp6" Text="A" /> <asp:RadioButton id="opt6_2" runat="server" GroupName="grp6" Text="B" /> <asp:RadioButton id="opt6_3" runat="server" GroupName="grp6" Text="C" /> <asp:RadioButton id="opt6_4" runat="server" GroupName="grp6" Text="D" /></td></tr>
<tr><td>7. CMM是否可以改善我们的管理意识</td></tr>
<tr><td><asp:RadioButton id="opt7_1" runat="server" GroupName="grp7" Text="A" /> <asp:RadioButton id="opt7_2" runat="server" GroupName="grp7" Text="B" /> <asp:RadioButton id="opt7_3" runat="server" GroupName="grp7" Text="C" /> <asp:RadioButton id="opt7_4" runat="server" GroupName="grp7" Text="D" /></td></tr>
<tr><td>8. 对我们公司而言, 80%以上的问题是过程不良产生的吗?</td></tr>
<tr><td><asp:RadioButton id="opt8_1" runat="server" GroupName="grp8" Text="A" /> <asp:RadioButton id="opt8_2" runat="server" GroupName="grp8" Text="B" /> <asp:RadioButton id="opt8_3" runat="server" GroupName="grp8" Text="C" /> <asp:RadioButton id="opt8_4" runat="server" GroupName="grp8" Text="D" /></td></tr>
<tr><td>9. 我们做项目, 需要一直想着CMM吗?</td></tr>
<tr><td><asp:RadioButton id="opt9_1" runat="server" GroupName="grp9" Text="A" /> <asp:RadioButton id="opt9_2" runat="server" GroupName="grp9" Text="B" /> <asp:RadioButton id="opt9_4" runat="server" GroupName="grp9" Text="D" /></td></tr>
<tr><td>10. 你认为照目前的方法实行CMM, 最终结果如何</td></tr>
<tr><td><asp:RadioButton id="opt10_1" runat="server" GroupName="grp10" Text="A" /> <asp:RadioButton id="opt10_2" runat="server" GroupName="grp10" Text="B" /> <asp:RadioButton id="opt10_3" runat="server" GroupName="grp10" Text="C" /> <asp:RadioButton id="opt10_4" runat="server" GroupName="grp10" Text="D" /></td></tr>
<tr><td class="tdtitle">对目前的质量体系</td></tr>
<tr><td>1) 你的了解程度</td></tr>
<tr><td><asp:RadioButton id="opt11_1" runat="server" GroupName="grp11" Text="A" /> <asp:RadioButton id="opt11_2" runat="server" GroupName="grp11" Text="B" /> <asp:RadioButton id="opt11_4" runat="server" GroupName="grp11" Text="D" /></td></tr>
<tr><td>2) 目前的质量体系可实施性如何</td></tr>
<tr><td><asp:RadioButton id="opt12_1" runat="server" GroupName="grp12" Text="A" /> <asp:RadioButton id="opt12_2" runat="server" GroupName="grp12" Text="B" /> <asp:RadioButton id="opt12_3" runat="server" GroupName="grp12" Text="C" /> <asp:RadioButton id="opt12_4" runat="server" GroupName="grp12" Text="D" /></td></tr>
<tr><td>3) 是否需要全面实施目前的质量体系</td></tr>
<tr><td><asp:RadioButton id="opt13_1" runat="server" GroupName="grp13" Text="A" /> <asp:RadioButton id="opt13_2" runat="server" GroupName="grp13" Text="B" /> <asp:RadioButton id="opt13_3" runat="server" GroupName="grp13" Text="C" /> <asp:RadioButton id="opt13_4" runat="server" GroupName="grp13" Text="D" /></td></tr>
<tr><td>对目前的质量体系, 你认为最满意的地方</td></tr>
<tr><td><asp:TextBox id="manyi" runat="server" TextMode="MultiLine" Rows="4" Width="600px" /></td></tr>
<tr><td>对目前的质量体系, 你认为最不满意的地方</td></tr>
<tr><td><asp:TextBox id="bumanyi" runat="server" TextMode="MultiLine" Rows="4" Width="600px" /></td></tr>
<tr><td>对目前的质量体系的其他意见</td></tr>
<tr><td><asp:TextBox id="other" runat="server" TextMode="MultiLine" Rows="4" Width="600px" /></td></tr>
<tr><td>对CMM的总体印象和意见</td></tr>
<tr><td><asp:TextBox id="total" runat="server" TextMode="MultiLine" Rows="4" Width="600px" /></td></tr>
<tr><td align="center"><asp:Button id="btnOK" runat="server" Text="OK" /></td></tr>
</table>
</form>
<% If sErrorControl <> "" Then %><script language="javascript">try { document.getElementById('<%= sErrorControl %>').focus(); } catch (e) {}</script><% End If %>
</body>
</html>
