' Code-behind of lib/fileshow.aspx, the download page that upload.getFileListHtml links to
' (fileshow.aspx?fguid=...): it sends the file stored in prm_files under that gguid.
Imports seldenix.common

Public Class fileshow
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sName As Object = "", sType As Object = "", oContent As Object = Nothing
        utils.WriteAspHeader()
        utils.LoginCheck()

        Dim oUpload As New upload
        oUpload.FileGetContent(Request.QueryString("fguid") & "", sName, sType, oContent)
        ' Anything other than a byte array in oContent answers with 404 and the no-record text,
        ' and Response.End stops the page there.
        If Not TypeOf oContent Is Byte() Then
            Response.StatusCode = 404
            Response.Write(utils.getRes("pub_res", "gsMSG_ComNoRecord"))
            Response.End()
        End If

        Response.Clear()
        ' When no content type is stored, the file is sent as a generic binary download.
        If sType & "" = "" Then sType = "application/octet-stream"
        Response.ContentType = sType
        ' The filename* form with UTF-8 and percent-escaping lets names with non-ASCII characters
        ' reach the browser intact.
        Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" & System.Uri.EscapeDataString(sName & ""))
        Response.BinaryWrite(CType(oContent, Byte()))
        Response.End()
    End Sub

End Class
