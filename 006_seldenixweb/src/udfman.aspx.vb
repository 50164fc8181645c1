Imports seldenix.common.utils
Imports seldenix.common.db

Partial Public Class pudf_list
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' msPGuid and objtp are filled from the query string in Page_Load. Both feed the WHERE filter
    ''' and the edit links built in getTdFieldValue, so they must be set before the grid is bound
    ''' and renders its cells.
    ''' </summary>
    Protected msPGuid, objtp
    Protected strSQL, strWhere, strOrderBy
    ''' <summary>
    ''' mlngTotalRds holds the result of the count query and is handed to WGBindRecordSet together
    ''' with objRst.
    ''' </summary>
    Protected mlngTotalRds, objRst
    ''' <summary>
    ''' sGuidListString collects each rendered row's gguid, comma separated, for the Excel export.
    ''' It is only appended to while shortdesc cells render with an empty gsWGShowType.
    ''' </summary>
    Protected sGuidListString

    ''' <summary>
    ''' olist is shared by Page_Load and getTdFieldValue; the latter reads the current row through
    ''' goWGRecordSet and the display mode through gsWGShowType.
    ''' </summary>
    Protected olist As New seldenix.common.GridPage

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The steps run in a fixed order: header, login check, permission gate, grid init and
    ''' parameter parse, WHERE and ORDER BY, count, row query, column setup, binding, and export.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()
        Call LoginCheck()
        ' Appending "" turns a missing parameter into an empty string, so the comparison with ""
        ' below also covers an absent pguid.
        msPGuid = Request.QueryString("pguid") & ""
        objTp = Request.QueryString("objtp") & ""

        ' With no pguid, only g_admin passes. With a pguid, any of three global rights passes, and
        ' failing those, padmin or tadmin on that project. NoPermEnd runs only when all five
        ' checks fail.
        If msPGuid = "" Then
            If Not getPerm("", "g_admin") Then Call NoPermEnd("", "g_admin")
        Else
            ' VB's And does not short-circuit, so every getPerm call in this condition runs even
            ' after one returns true.
            If Not getPerm("", "g_pcheck") And Not getPerm("", "sys_pbrow") And _
                Not getPerm("", "sys_padmin") Then
                If Not getPerm(msPGuid, "padmin") And Not getPerm(msPGuid, "tadmin") Then
                    Call NoPermEnd("", "sys_pbrow")
                End If
            End If
        End If
        '''''''''''''''''''''''''''''''''''
        '1. 创建对象
        Call olist.WGInit()

        '2. 解析参数
        Call olist.WGParamParse()

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '3. 创建SQL语句，包括创建WHERE条件和创建ORDER BY语句两部分

        '创建WHERE条件：只需要判断所需的参数。
        '创建ORDER BY语句：只需要传入字段（以；间隔）就可以，该行返回ORDER BY字符串-不包括ORDER BY
        '如果传入第二个参数，表示将显示名转换为实际字段名
        strWhere = " pguid= '" & Replace(msPGuid & "", "'", "''") & "' and objtp='" & Replace(objtp & "", "'", "''") & "'"
        ' strWhere doubles single quotes in both values, so a pguid of a'b becomes the literal
        ' 'a''b'. WGBuildOrderBySQL returns the sort text without the ORDER BY keyword, which is
        ' added when the row query is built.
        strOrderBy = olist.WGBuildOrderBySQL("udfsort", "udfsort")

        ' The count query uses the same strWhere as the row query, so mlngTotalRds matches the
        ' rows bound to the grid.
        strSQL = "select count(gguid) from proj_udf "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        mlngTotalRds = getSQLCount2("", strSQL)


        '4. 创建查询记录的SQL
        '只取所需的字段。
        strSQL = "select gguid, udfsort,fldname,shortdesc,longdesc,udftype,udfnull,udfdefault,isvalid,udflength from proj_udf "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

        '5. 打开记录集
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            ' A nonzero return from OpenDbRst counts as failure. A localized database error is
            ' written, and Response.End stops the page before any grid output.
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '''''''''''''''''''''''''''''''''''''''''
        '6. 输出HTML
        '6.1 设置Grid标题，每个标题包括4个内容：
        '显示列标题、排序字段名、使Grid折行、标题背景的颜色、列宽度、表格列对齐方式、是否折行显示（默认为"noWrap", "wrap"为折行）。
        '以调用WGAddColumn函数来实现。
        Call olist.WGResetColumnArray(8)

        '增加字段,方法完全一样:OK-Pass
        Call olist.WGAddColumn( _
                "udfsort", "", "", getRes("sysconfig_res", "strsortword"), _
                "5%", "center", "noWrap")
        ' The column widths 5+15+25+10+15+10+10+10 add up to 100%, and the eight columns match
        ' WGResetColumnArray(8). shortdesc and longdesc are the only columns given callb, and they
        ' are the only fields getTdFieldValue formats.
        Call olist.WGAddColumn( _
                "shortdesc", "callb", "", getRes("pman_res", "udf_shortdesc"), _
                "15%", "center", "noWrap")
        Call olist.WGAddColumn( _
                "longdesc", "callb", "", getRes("pman_res", "udf_longdesc"), _
                "25%", "center", "noWrap")
        Call olist.WGAddColumn( _
                "udftype", "info:pudf_udftype", "", getRes("pman_res", "udf_udftype"), _
                "10%", "center", "noWrap")
        Call olist.WGAddColumn( _
                "udfdefault", "", "", getRes("pman_res", "udf_udfdefault"), _
                "15%", "center", "noWrap")
        Call olist.WGAddColumn( _
                "udflength", "", "", getRes("pman_res", "udf_udflength"), _
                "10%", "center", "noWrap")
        Call olist.WGAddColumn( _
                "udfnull", "info:valid", "", getRes("pman_res", "udf_udfnull"), _
                "10%", "center", "noWrap")
        '逻辑删除时使用
        Call olist.WGAddColumn( _
                "isvalid", "info:valid", "", getRes("pman_res", "pm_valid"), _
                "10%", "center", "noWrap")


        '6.2 将记录集绑定到Grid上，包括三部分：记录集、Form名称以及相对路径。

        Call olist.WGBindRecordSet(objRst, "objRst", _
                                   "frmSearch", "../", mlngTotalRds, Me)

        ' The page drops its reference to the recordset once it has been bound to the grid.
        objRst = Nothing

        ' When WGExport(False) returns true, the response ends at once, so no further output
        ' follows the exported content.
        If olist.WGExport(False) Then
            Response.End()
        End If

    End Sub

    '该函数需要放到每一个显示列表的页面，返回每一个字段（列）的值，可用于：
    '不同使用者对相同字段的显示值不同时，可以根据不同的color配置信息来显示不同的值（颜色）。
    Function getTdFieldValue(ByVal aField)
        ' aField(0) carries the column's field name, which picks both the branch and the recordset
        ' field to read.
        Dim objOT, tmpValue, strValue

        objOT = aField(0)
        Select Case objOT
            Case "shortdesc"
                ' A non-empty gsWGShowType returns the raw value with no encoding or link.
                ' Otherwise the value is HTML encoded and wrapped in a link to the edit page.
                If olist.gsWGShowType <> "" Then
                    strValue = olist.goWGRecordSet(objOT).Value.ToString
                Else
                    tmpValue = Server.HtmlEncode(olist.goWGRecordSet(objOT).Value.ToString)
                    ' An empty description becomes &nbsp; so the anchor still has content to
                    ' click.
                    If tmpValue & "" = "" Then tmpValue = "&nbsp;"
                    ' objtp and pguid are URL encoded into the link, and the row's gguid is passed
                    ' as udfguid.
                    strValue = "<a href=""pudf_edit.aspx?objtp=" & Server.UrlEncode(objtp & "") & "&pguid=" _
                        & Server.UrlEncode(msPGuid & "") & "&udfguid=" _
                        & olist.goWGRecordSet("gguid").Value.ToString & """ >" _
                        & tmpValue & "</a>"

                    '增加所有GUID,用于导出Excel
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    ' The comma is only added once the list is non-empty, so rows with gguids a
                    ' and b give "a,b".
                    sGuidListString = sGuidListString & olist.goWGRecordSet("gguid").Value.ToString & ""
                End If
            Case "longdesc"
                If olist.gsWGShowType <> "" Then
                    strValue = olist.goWGRecordSet(objOT).Value.ToString
                Else
                    ' The text is encoded before GetBrief receives it, so the 30 applies to the
                    ' encoded form; one & already counts as the five characters of &amp;.
                    strValue = GetBrief(Server.HtmlEncode(olist.goWGRecordSet(objOT).Value.ToString), 30)
                End If
            Case Else
                strValue = ""
        End Select

        getTdFieldValue = strValue
    End Function

    ''' <summary>
    ''' getObjtpDesc returns the localized name of one object type from the language column chosen
    ''' by gLang(). It returns "" when no row matches.
    ''' </summary>
    Function getObjtpDesc(ByVal sObjTp)
        Dim sSQL, objRs

        sSQL = "select list.infocode,list.infosort,list.infovalue,list.isvalid,res.rescode,res."
        sSQL = sSQL & gLang() & " as SubCateName from sys_resource res, sys_infolist list "
        sSQL = sSQL & " where res.rescode like 'pudf_objtp%' and res.resgroup='infolist_res'"
        ' Rows pair when rescode equals infocode, an underscore and infovalue; infocode pudf_objtp
        ' with infovalue 1 matches rescode pudf_objtp_1.
        sSQL = sSQL & " and list.infocode+'_'+list.infovalue=res.rescode and list.infovalue='" & Replace(sObjTp & "", "'", "''") & "'"
        If OpenDbRst("", sSQL, objRs, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Only the first matching row is read, and the recordset is closed in both cases.
        If Not objRs.eof Then
            getObjtpDesc = objRs("SubCateName").value.ToString
        Else
            getObjtpDesc = ""
        End If

        objRs.close
        objRs = Nothing

    End Function

End Class

Partial Public Class pudfobjtp_list
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' InfoCD is fixed to pudf_objtp and is used as the LIKE prefix that picks the object-type
    ''' entries.
    ''' </summary>
    Protected msPGuid, InfoCD
    Protected strSQL, strWhere, strOrderBy
    Protected mlngTotalRds, objRst

    Protected olist As New seldenix.common.GridPage

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The permission gate is the same as in pudf_list: g_admin without a pguid, otherwise the
    ''' global or project-level rights.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()
        Call LoginCheck()
        msPGuid = Request.QueryString("pguid") & ""
        InfoCD = "pudf_objtp"

        If msPGuid = "" Then
            If Not getPerm("", "g_admin") Then Call NoPermEnd("", "g_admin")
        Else
            If Not getPerm("", "g_pcheck") And Not getPerm("", "sys_pbrow") And _
                Not getPerm("", "sys_padmin") Then
                If Not getPerm(msPGuid, "padmin") And Not getPerm(msPGuid, "tadmin") Then
                    Call NoPermEnd("", "sys_pbrow")
                End If
            End If
        End If
        '''''''''''''''''''''''''''''''''''
        '1. 创建对象
        Call olist.WGInit()

        '2. 解析参数
        Call olist.WGParamParse()

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '3. 创建SQL语句，包括创建WHERE条件和创建ORDER BY语句两部分

        '创建WHERE条件：只需要判断所需的参数。
        '创建ORDER BY语句：只需要传入字段（以；间隔）就可以，该行返回ORDER BY字符串-不包括ORDER BY
        '如果传入第二个参数，表示将显示名转换为实际字段名
        strWhere = " res.rescode like '" & InfoCD & "%' and res.resgroup='infolist_res' and list.infocode+'_'+list.infovalue=res.rescode "
        ' The type list is sorted by list.infosort through the same WGBuildOrderBySQL call used
        ' for the field list.
        strOrderBy = olist.WGBuildOrderBySQL("list.infosort", "list.infosort")

        ' The count runs over the same join and filter as the row query, so the paging total
        ' matches the listed types.
        strSQL = "select count(list.infocode) from sys_resource res, sys_infolist list "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        mlngTotalRds = getSQLCount2("", strSQL)


        '4. 创建查询记录的SQL
        '只取所需的字段。
        strSQL = "select list.infocode,list.infosort,list.infovalue,list.isvalid,res.rescode,res."
        ' The localized name column is aliased to SubCateName, which the grid column and
        ' getTdFieldValue both reference.
        strSQL = strSQL & gLang() & " as SubCateName from sys_resource res, sys_infolist list "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

        '5. 打开记录集
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '''''''''''''''''''''''''''''''''''''''''
        '6. 输出HTML
        '6.1 设置Grid标题，每个标题包括4个内容：
        '显示列标题、排序字段名、使Grid折行、标题背景的颜色、列宽度、表格列对齐方式、是否折行显示（默认为"noWrap", "wrap"为折行）。
        '以调用WGAddColumn函数来实现。
        Call olist.WGResetColumnArray(4)

        '增加字段,方法完全一样:OK-Pass
        Call olist.WGAddColumn( _
                "infosort", "", "", getRes("sysconfig_res", "strsortword"), _
                "20%", "center", "noWrap")
        ' The four widths 20+40+20+20 add up to 100%, matching WGResetColumnArray(4).
        Call olist.WGAddColumn( _
                "SubCateName", "callb", "", getRes("cateman_res", "L_CateValue"), _
                "40%", "center", "noWrap")
        '逻辑删除时使用
        Call olist.WGAddColumn( _
                "isvalid", "info:valid", "", getRes("sysconfig_res", "strisvalid"), _
                "20%", "center", "noWrap")
        ' Each rendered row of this column triggers a separate count query through getValidObjNum.
        Call olist.WGAddColumn( _
                "infovalue", "callb", "", getRes("pman_res", "udf_ValidObjNum"), _
                "20%", "center", "noWrap")


        '6.2 将记录集绑定到Grid上，包括三部分：记录集、Form名称以及相对路径。

        Call olist.WGBindRecordSet(objRst, "objRst", _
                                   "frmSearch", "../", mlngTotalRds, Me)

        objRst = Nothing

        If olist.WGExport(False) Then
            Response.End()
        End If

    End Sub

    '该函数需要放到每一个显示列表的页面，返回每一个字段（列）的值，可用于：
    '不同使用者对相同字段的显示值不同时，可以根据不同的color配置信息来显示不同的值（颜色）。
    Function getTdFieldValue(ByVal aField)
        Dim objOT, tmpValue, strValue

        objOT = aField(0)
        Select Case objOT
            ' The SubCateName link opens pudf_list.aspx with the row's infovalue as objtp, which
            ' is how pudf_list receives the type it filters on.
            Case "SubCateName"
                If olist.gsWGShowType <> "" Then
                    strValue = olist.goWGRecordSet(objOT).Value.ToString
                Else
                    tmpValue = olist.goWGRecordSet(objOT).Value.ToString
                    If tmpValue & "" = "" Then tmpValue = "&nbsp;"
                    strValue = "<a href=""pudf_list.aspx?pguid=" & Server.UrlEncode(msPGuid & "") & "&objtp=" _
                        & olist.goWGRecordSet("infovalue").Value.ToString & """ >" _
                        & tmpValue & "</a>"

                End If
            ' This case ignores gsWGShowType, so normal and export modes both show the count.
            Case "infovalue"
                strValue = getValidObjNum(olist.goWGRecordSet(objOT).Value.ToString)
            Case Else
                strValue = ""
        End Select

        getTdFieldValue = strValue
    End Function

    ''' <summary>
    ''' getValidObjNum counts proj_udf rows for the current msPGuid and the given type where isvalid
    ''' is Y. Quotes in both values are doubled as in the list query.
    ''' </summary>
    Function getValidObjNum(ByVal sObjType)
        Dim sSQL

        sSQL = "select count(*) from proj_udf where pguid='" & Replace(msPGuid & "", "'", "''") _
            & "' and objtp='" & Replace(sObjType & "", "'", "''") & "' and isvalid='Y'"

        getValidObjNum = getSQLCount2("", sSQL)
    End Function

End Class
