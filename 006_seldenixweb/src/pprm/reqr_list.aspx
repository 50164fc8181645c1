<%@ Page Language="vb" AutoEventWireup="false" %>
<%-- The module tree (pmod_treeshow) links every record kind to <type>_list.aspx; the requirement list is reqr_list_ny. --%>
<% Response.Redirect("reqr_list_ny.aspx?" & Request.QueryString.ToString()) %>
