' Adds a page helper that passes all its arguments unchanged to GetTableHtml2IsWrite, with the
' final flag fixed at False, and returns its result.
Partial Class resbuild
    Inherits System.Web.UI.Page

    Public Function GetTableHtml2(ByVal iLeftTab, ByRef objRecordSet, ByVal strRecordSet, ByVal arrTableHeader, ByVal arrTableFields, ByVal strForm, ByVal sOrderBy, ByVal bPagination)
        GetTableHtml2 = GetTableHtml2IsWrite(iLeftTab, objRecordSet, strRecordSet, arrTableHeader, arrTableFields, strForm, sOrderBy, bPagination, False)
    End Function

End Class
