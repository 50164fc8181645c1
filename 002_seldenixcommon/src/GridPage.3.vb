' Builds the HTML for a paged grid's top bar and sends export requests to the matching renderer.
' WGDisplayGridTopHeader joins three table cells: a page summary from WGDisplayGridTL, navigation
' links from WGDisplayGridTR and export buttons from WGDisplayGridTR2. All three read shared page
' state (giWGPageNo, giWGTotalPage, giWGTotalSize) and the form name gsWGFormName. The navigation
' links and export buttons work by setting fields on that form and submitting it. WGExport later
' reads gsWGShowType and picks the HTML or CSV output.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class GridPage
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns only the cell markup, so the caller must supply the surrounding table row.
    ''' </summary>
    Function WGDisplayGridTopHeader()
        Dim gsTemp
        gsTemp = ""

        gsTemp = gsTemp & ("<td align=""left"" nowrap>" & vbNewLine)
        gsTemp = gsTemp & WGDisplayGridTL() & vbNewLine
        gsTemp = gsTemp & ("</td>" & vbNewLine)

        gsTemp = gsTemp & ("<td align=""right"" nowrap>" & vbNewLine)
        gsTemp = gsTemp & WGDisplayGridTR() & vbNewLine
        gsTemp = gsTemp & ("</td>" & vbNewLine)

        gsTemp = gsTemp & ("<td align=""right"" width='5%' noWrap>" & vbNewLine)
        gsTemp = gsTemp & WGDisplayGridTR2() & vbNewLine
        gsTemp = gsTemp & ("</td>")
        Return gsTemp
    End Function

    Function WGDisplayGridTL()
        Dim s
        ' The pub_res template receives three values in order: total size, current page, then
        ' total pages.
        s = "<font class=list>" & utils.getRes("pub_res", "gsPAGES") & "</font>"
        Return utils.SFormat(s, giWGTotalSize, giWGPageNo, giWGTotalPage)
    End Function

    '****生成列表右上角链接
    Function WGDisplayGridTR()
        Dim gsTemp
        gsTemp = "	<font class=list>"

        '//首页连接
        If giWGPageNo <= 1 Then gsTemp = gsTemp & utils.getRes("pub_res", "gsLNK_FSTPAGE") _
        Else gsTemp = gsTemp & "<a href ='javascript:gotopage(1);'>" & utils.getRes("pub_res", "gsLNK_FSTPAGE") & "</a>"
        ' Each link is plain text when its target page would be out of range. For example, page 3
        ' of 5 gives gotopage(2), gotopage(4) and gotopage(5), while page 1 leaves "first" and
        ' "previous" unlinked.
        gsTemp = gsTemp & " &nbsp;"

        '//上页连接
        If giWGPageNo <= 1 Then gsTemp = gsTemp & utils.getRes("pub_res", "gsLNK_PREPAGE") _
        Else gsTemp = gsTemp & "<a href='javascript:gotopage(" & (giWGPageNo - 1) & ");'>" & utils.getRes("pub_res", "gsLNK_PREPAGE") & "</a>"
        gsTemp = gsTemp & " &nbsp;"

        '//下页连接
        If giWGPageNo >= giWGTotalPage Then gsTemp = gsTemp & utils.getRes("pub_res", "gsLNK_NXTPAGE") _
        Else gsTemp = gsTemp & "<a href ='javascript:gotopage(" & (giWGPageNo + 1) & ");'>" & utils.getRes("pub_res", "gsLNK_NXTPAGE") & "</a>"
        ' When giWGTotalPage is 0 or below the current page, "next" and "last" stay plain text
        ' because the check uses >=.
        gsTemp = gsTemp & " &nbsp;"

        '//尾页连接
        If giWGPageNo >= giWGTotalPage Then gsTemp = gsTemp & utils.getRes("pub_res", "gsLNK_LSTPAGE") _
        Else gsTemp = gsTemp & "<a href ='javascript:gotopage(" & (giWGTotalPage) & ");'>" & utils.getRes("pub_res", "gsLNK_LSTPAGE") & "</a>"
        gsTemp = gsTemp & " &nbsp;"

        '//go page
        Dim btemp
        ' The %s marker sits between the two resource strings and is where SFormat1 places the
        ' page-number input.
        btemp = utils.getRes("pub_res", "gsGO_PAGE") & "%s" & utils.getRes("pub_res", "gsPAGE")
        gsTemp = gsTemp & utils.SFormat1(btemp, "<input type=""text"" name=""pn"" id=""pn"" value=""" & giWGPageNo & """ class=""input"" style=""width:25px"" onfocus=""select();"">")
        ' The image input submits the form, so the typed page number in pn is posted.
        gsTemp = gsTemp & "<input type=""image"" src=""" & gsWGPathRoot & "images/go.gif"" id=image2 name=image2>"
        gsTemp = gsTemp & "</font>" & vbNewLine
        ' All the links call gotopage, and this script defines it only when a form name is set.
        If gsWGFormName <> "" Then
            gsTemp = gsTemp & "	<script language=javascript>" & vbNewLine
            ' gotopage writes the chosen page into pn and then submits the named form.
            gsTemp = gsTemp & "		function gotopage(i){document." & (gsWGFormName) & ".pn.value = i;document." & (gsWGFormName) & ".submit();}" & vbNewLine
            gsTemp = gsTemp & "	</script>"
        End If
        Return gsTemp
    End Function

    '***生成导出按钮
    Function WGDisplayGridTR2()
        Dim s
        s = ""

        ' Both buttons share this hidden field and fill it just before they submit.
        s = s & "	<input type=""hidden"" name=""showtype"" id=""exporttype"" value="""">" & vbNewLine

        s = s & "<input type=""button"" name=""button"" value=""" & "HTML" & utils.getRes("pub_res", "gs_Export") & """ class=""btn"" onclick='{"
        s = s & "document." & gsWGFormName & ".target=""_blank"";"
        s = s & "document." & gsWGFormName & ".showtype.value=""" & "HTML" & """;"
        s = s & "document." & gsWGFormName & ".submit();"
        ' After submitting, the field is cleared and the target is restored, so later paging posts
        ' open in the same window and are not treated as exports.
        s = s & "document." & gsWGFormName & ".showtype.value="""";"
        s = s & "document." & gsWGFormName & ".target=""_self"";}" & "'>" & vbNewLine

        s = s & "<input type=""button"" name=""button"" value=""" & "CSV" & utils.getRes("pub_res", "gs_Export") & """ class=""btn"" onclick='{"
        s = s & "document." & gsWGFormName & ".target=""_blank"";"
        s = s & "document." & gsWGFormName & ".showtype.value=""" & "CSV" & """; "
        s = s & "document." & gsWGFormName & ".submit();"
        s = s & "document." & gsWGFormName & ".showtype.value="""";"
        s = s & "document." & gsWGFormName & ".target=""_self"";}" & "'>" & vbNewLine
        Return s
    End Function

    '//*****初始化导出打印
    Function WGExport(Optional ByVal bSummary As Object = False)
        ' The cases match the values the export buttons put in showtype.
        Select Case gsWGShowType
            Case "HTML"
                Return WGDisplayHTML()
            Case "CSV"
                Return WGDisplayCSV(bSummary)
            Case Else
                ' Any other value, including an empty one, returns False to signal that no export
                ' was produced.
                Return False
        End Select
    End Function

End Class
