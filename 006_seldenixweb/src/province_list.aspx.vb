' Code-behind of pcrm/province_list.aspx, the page province_edit returns to
' (province_list.aspx?gp=<cgroup>&catecode=<parent>): the entries of sys_catetree under one
' parent, read through utils.getCateTreeList as province_edit's reset expects.
Imports seldenix.common

Public Class province_list
    Inherits System.Web.UI.Page

    Protected sGP, InfoCD, aRows

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        utils.NoPermEnd("", "sys_cate")

        sGP = Request.QueryString("gp") & ""
        InfoCD = Request.QueryString("catecode") & ""
        aRows = utils.getCateTreeList(sGP, InfoCD)
    End Sub

End Class
