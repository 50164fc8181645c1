' Gathers the settings for a paged data grid. WGInit resets the counters and picks the CSV
' delimiter from configuration. WGParamParse reads the page number, show type and sort order from
' the form on a POST request, or from the query string otherwise. The reset methods size the
' search and column arrays and must run before the matching add methods, which write at the
' current counter position and then advance it.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports seldenix.license


Partial Public Class GridPage
    Inherits System.Web.UI.Page


    Public giWGTotalPage
    Public giWGTotalSize

    Public gsWGPathRoot
    Public gsWGRecordSet

    Public giWGSearch
    Public giWGColumn

    Public gsWGCSVSplit
    Public gsTRString = ""
    Public gsTRFieldName = ""

    Public goWGHost

    Public gsHeaderClass As String = "tdtitle"
    Public gsAlternatingItemClass As String = "td1"
    Public gsBorderColor As String = "Navy"
    Public gbWGHighLight As Boolean = True
    Public gsWGTableID As String = "tdg"

    Public Function WGInit()
        giWGTRCount = 0
        giWGTotalPage = 0
        gsWGShowType = 0
        giWGLeftTabCount = 2

        ' Tab is the default: a missing or empty csv_format setting, or "TAB" in any case, selects
        ' tab, and any other value gives a comma.
        If UCase(getConfigInfo("csv_format") & "") = "TAB" Or UCase(getConfigInfo("csv_format") & "") = "" Then
            gsWGCSVSplit = vbTab
        Else
            gsWGCSVSplit = ","
        End If
    End Function



    Public Function WGParamParse()

        If HttpContext.Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then
            giWGPageNo = HttpContext.Current.Request.Form("pn") & ""
            gsWGShowType = UCase(HttpContext.Current.Request.Form("showtype") & "")
            gsWGOrderBy = HttpContext.Current.Request.Form("ob") & ""
        Else
            giWGPageNo = HttpContext.Current.Request.QueryString("pn") & ""
            gsWGShowType = UCase(HttpContext.Current.Request.QueryString("showtype") & "")
            gsWGOrderBy = HttpContext.Current.Request.QueryString("ob") & ""
        End If

        ' A missing or non-numeric pn (for example "" or "abc") becomes page 1, and numbers below
        ' 1, such as 0 or -3, are raised to 1.
        If IsNumeric(giWGPageNo) Then
            giWGPageNo = CLng(giWGPageNo)
            If giWGPageNo < 1 Then
                giWGPageNo = 1
            End If
        Else
            giWGPageNo = 1
        End If

        giWGPageSize = PageRecCount()
    End Function

    Public Function WGResetSearchArray(ByVal iCount)
        ' This holds exactly iCount entries, at indexes 0 to iCount-1. A call to WGAddSearch
        ' beyond that count raises an index error.
        ReDim garrWGSearch(iCount - 1)

        giWGSearch = 0
    End Function
    Public Function WGResetColumnArray(ByVal iCount)

        ReDim garrWGColumn(iCount - 1)
        giWGColumn = 0
    End Function
    Public Function WGAddSearch(ByVal sFieldName, ByVal sSearchType, ByVal sValue, Optional ByVal sMore = "")
        garrWGSearch(giWGSearch) = New Object() {sFieldName, sSearchType, sValue, sMore}
        giWGSearch = giWGSearch + 1
    End Function
    Public Function WGAddColumn(ByVal sFieldName, ByVal sShowType, ByVal sSortFieldName, ByVal sCaption, ByVal sWidth, ByVal sTdAlign, Optional ByVal sTdMore = "")
        ' The eighth element is fixed to "Y" here, while WGAddColumn2 takes it from the caller as
        ' sIfList.
        garrWGColumn(giWGColumn) = New Object() {sFieldName, sShowType, sSortFieldName, sCaption, sWidth, sTdAlign, sTdMore, "Y"}
        giWGColumn = giWGColumn + 1
    End Function
    Public Function WGAddColumn2(ByVal sFieldName, ByVal sShowType, ByVal sSortFieldName, ByVal sCaption, ByVal sWidth, ByVal sTdAlign, ByVal sTdMore, ByVal sIfList)
        garrWGColumn(giWGColumn) = New Object() {sFieldName, sShowType, sSortFieldName, sCaption, sWidth, sTdAlign, sTdMore, sIfList}
        giWGColumn = giWGColumn + 1
    End Function
End Class
