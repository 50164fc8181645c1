<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_menu" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<link rel="stylesheet" href="main.css">
</head>
<body>
<% If newProject & "" <> "" Then %><p class="msg"><%= Server.HtmlEncode(utils.getProjValue(newProject, "pname") & "") %></p><% End If %>
<table>
<%
    Dim sTopMenu As String = Request.QueryString("m1") & ""
    If sTopMenu = "" Then sTopMenu = utils.GetDefaultMenu("") & ""
    Dim oMenus As Object = utils.getMenuTree("")
    Dim oMenu As Object
    ' Project menus only for a user who has a project to work in (a member, an admin of one, or g_pcheck).
    Dim bHasProject As Boolean = (utils.getLastPCd() & "" <> "")
    If IsArray(oMenus) Then
        For Each oMenu In oMenus
            If IsArray(oMenu) AndAlso UCase(oMenu(2) & "") = "Y" AndAlso UCase(oMenu(6) & "") = "Y" AndAlso (bHasProject OrElse UCase(oMenu(8) & "") <> "Y") Then
                Dim bLevel2 As Boolean = (oMenu(1) & "" = sTopMenu)
                If bLevel2 OrElse (oMenu(1) & "" <> "" AndAlso utils.getMenuValue("", oMenu(1), "menuparent") & "" = sTopMenu) Then
%>
<tr><td class="<%= If(bLevel2, "tdtitle", "") %>"><%= If(bLevel2, "", "&nbsp;&nbsp;") %><% If oMenu(11) & "" <> "" Then %><a href="<%= Server.HtmlEncode(oMenu(11) & "") %>" target="main"><%= utils.getRes("menu_res", oMenu(4)) %></a><% Else %><%= utils.getRes("menu_res", oMenu(4)) %><% End If %></td></tr>
<%
                End If
            End If
        Next
    End If
%>
</table>
</body>
</html>
