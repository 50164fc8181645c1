' Builds a client-side JavaScript function, WEExtendFieldSet, as a string. Given a starting
' element, the script finds its enclosing detail DIV and, if that DIV is hidden, clicks the first
' link inside the same FIELDSET.
Imports System.Web.UI

Partial Public Class EditPage
    Inherits Page
#Region "Page Code Section"

    ''' <summary>
    ''' Each call returns a fresh string and registers nothing, so the caller must emit it before
    ''' any element calls WEExtendFieldSet.
    ''' </summary>
    Public Function WEExtendFieldSetScript()
        Dim strScript As String
        strScript = ""
        strScript += "function WEExtendFieldSet(start)" + vbCrLf
        strScript += "{" + vbCrLf
        strScript += "	var bExtend = false;" + vbCrLf
        strScript += "	var temp;" + vbCrLf
        strScript += "	var coll;" + vbCrLf
        ' Climbs parents to a DIV whose id contains detail_desc; if none exists, start becomes
        ' null and nothing happens.
        strScript += "	while((start != null) && ((start.tagName != ""DIV"") || (start.id.indexOf(""detail_desc"")<0)))" + vbCrLf
        strScript += "	{	" + vbCrLf
        strScript += "		start = start.parentElement;" + vbCrLf
        strScript += "	}" + vbCrLf
        ' Only a hidden detail DIV triggers expansion; a visible one is left as is.
        strScript += "	if(start != null && start.style.display == ""none"")" + vbCrLf
        strScript += "	{" + vbCrLf
        strScript += "		while((start != null) && (start.tagName != ""FIELDSET""))" + vbCrLf
        strScript += "		{" + vbCrLf
        strScript += "			start = start.parentElement;" + vbCrLf
        strScript += "		}" + vbCrLf
        strScript += "		if(start != null)" + vbCrLf
        strScript += "		{" + vbCrLf
        ' Scans every anchor in document order; the first whose nearest FIELDSET ancestor matches
        ' is focused and clicked, then the window regains focus.
        strScript += "			coll = document.all.tags(""A"");" + vbCrLf
        strScript += "			if (coll!=null)" + vbCrLf
        strScript += "			{" + vbCrLf
        strScript += "				for(i=0; i<coll.length; i++)" + vbCrLf
        strScript += "				{" + vbCrLf
        strScript += "					temp = coll[i];" + vbCrLf
        strScript += "					while((temp != null) && (temp.tagName != ""FIELDSET""))" + vbCrLf
        strScript += "					{" + vbCrLf
        strScript += "						temp = temp.parentElement;" + vbCrLf
        strScript += "					}" + vbCrLf
        strScript += "					if(temp != null)" + vbCrLf
        strScript += "					{" + vbCrLf
        strScript += "						if(start == temp)" + vbCrLf
        strScript += "						{" + vbCrLf
        strScript += "							coll[i].focus();" + vbCrLf
        strScript += "							coll[i].click();" + vbCrLf
        strScript += "							window.focus();" + vbCrLf
        strScript += "							return;" + vbCrLf
        strScript += "						}" + vbCrLf
        strScript += "					}" + vbCrLf
        strScript += "				}" + vbCrLf
        strScript += "			}" + vbCrLf
        strScript += "		}" + vbCrLf
        strScript += "	}" + vbCrLf
        strScript += "}" + vbCrLf
        Return strScript
    End Function

#End Region

End Class
