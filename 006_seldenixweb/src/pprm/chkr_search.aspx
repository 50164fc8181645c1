<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_search" %>
<html>
<head>
<title><%= ptCHKR_SEARCHTITLE() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function showdetailchkr2(n,g){var f=document.getElementById('FrmShowDetailchkr');f.action='chkr_detail_frame.aspx?m=2';showdetailchkr(n,g);f.action='chkr_detail_frame.aspx';}
function SetRtnVal(g,c){try{var f=window.opener.document.forms['<%= utils.SJScriptStrEnc(tform) %>'];f.elements['<%= utils.SJScriptStrEnc(ttitle) %>'].value=c;f.elements['<%= utils.SJScriptStrEnc(tvalue) %>'].value=g;}catch(e){}window.close();}
function p2(v){v=''+v;return v.length<2?'0'+v:v;}
function createDatePicker(n,y,m,d){document.write('<input type="text" class="input" style="width:80px" name="'+n+'" id="'+n+'" value="'+y+'-'+p2(m)+'-'+p2(d)+'">');return document.getElementById(n);}
<%= editlib.WEExtendFieldSetScript() %>
</script>
<%= writeContextClientFunction("chkr_search") %>
</head>
<body>
<form name="frmchadd" id="frmchadd" method="post" action="chkr_search.aspx?submit=Y&tform=<%= Server.UrlEncode(tform & "") %>&ttitle=<%= Server.UrlEncode(ttitle & "") %>&tvalue=<%= Server.UrlEncode(tvalue & "") %>">
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="4"><%= ptCHKR_QUERY() %> <%= utils.HtmlEncode(msPName & "") %></td></tr>
<tr><%= editlib.WEShowControl("chkrcd") %></tr>
<tr><%= editlib.WEShowControl("keyword") %></tr>
<tr><%= editlib.WEShowControl("state") %></tr>
<tr><%= editlib.WEShowControl("projphase") %><%= editlib.WEShowControl("priority") %></tr>
<tr><%= editlib.WEShowControl("severity") %><%= editlib.WEShowControl("vguid") %></tr>
<tr><%= editlib.WEShowControl("mguid") %><%= editlib.WEShowControl("vguidchange") %></tr>
<tr><%= editlib.WEShowControl("testenv") %></tr>
<tr><%= editlib.WEShowControl("chkroutline") %></tr>
<tr><%= editlib.WEShowControl("chkrexpectation") %></tr>
<tr><%= editlib.WEShowControl("uguid") %><%= editlib.WEShowControl("assignto") %></tr>
<tr><%= editlib.WEShowControl("txt_reqrid") %><%= editlib.WEShowControl("txt_bugid") %></tr>
<tr><%= editlib.WEShowControl("checkresult") %></tr>
<tr><%= editlib.WEShowControl("checkuguid") %><%= editlib.WEShowControl("closeuguid") %></tr>
<tr><%= editlib.WEShowControl("txtdtadd") %></tr>
<tr><%= editlib.WEShowControl("txtdtconfirm") %></tr>
<tr><%= editlib.WEShowControl("txtdtclose") %></tr>
<%= editlib.WEShowUDFControls(msPGuid, "CHKR") %>
<tr><%= editlib.WEShowControl("pguid") %></td></tr>
<tr><td colspan="4" align="center"><%= editlib.WEShowControl("tform") %><%= editlib.WEShowControl("ttitle") %><%= editlib.WEShowControl("tvalue") %>
 <input type="submit" class="btn" value="<%= ptSearch() %>" onclick="document.frmchadd.pn.value=1;"></td></tr>
</table>
<table width="98%" align="center" border="0"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("98%", "tb1") %>
</form>
<input type="hidden" name="hidGuid" id="hidGuid" value="">
<input type="hidden" name="hidState" id="hidState" value="">
<input type="hidden" name="iNum" id="iNum" value="">
<%= listlib.WGWriteShowDetail("chkr", sGuidListString & "", "chkr_detail_frame.aspx") %>
<% WorkflowLibrary.WKSWriteActionContext("chkr", False) %>
</body>
</html>
