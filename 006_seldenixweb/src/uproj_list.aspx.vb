Imports seldenix.common
Imports seldenix.business.sysconfig

''' <summary>
''' Staff page listing the projects of the user given by the uguid query value, with keyword,
''' manager, status and validity filters, links to the membership editor, and export.
''' </summary>
Public Class uproj_list
Inherits Page

    Protected msUGuid, msPGuid
    Protected sKeyWord, sStatus, sValid, sPadmin
    Protected strSQL, strWhere, strOrderBy
    Protected mlngTotalRds
    Protected objRst
    Protected sGuidListString, sUrl
    ''' <summary>
    ''' One list object holds the search fields, columns, paging and export state for this page, and
    ''' getTdFieldValue reads its current row.
    ''' </summary>
    Protected olist as new GridPage

    #Region " Web Form Designer Generated Code " 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer 
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    #End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()

        ' This same uguid is also a search condition on sys_pmember.uguid, and the user column
        ' shows its name on every row instead of reading the row.
        msUGuid = Request.QueryString("uguid")
        msPGuid = Request.QueryString("pguid")
        NoPermEnd("", "sys_ubrow")

        'UPGRADE_WARNING: Couldn't resolve default property of object Request.QueryString("kwd"). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        sKeyWord = Request.QueryString("kwd") & ""
        'UPGRADE_WARNING: Couldn't resolve default property of object Request.QueryString("padmin"). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        sPadmin = Request.QueryString("padmin") & ""
        'UPGRADE_WARNING: Couldn't resolve default property of object Request.QueryString("pstatus"). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        sStatus = Request.QueryString("pstatus") & ""
        'UPGRADE_WARNING: Couldn't resolve default property of object Request.QueryString("isvalid"). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        sValid = Request.QueryString("isvalid") & ""
         '设置Search参数缺省值，初始化List Object
        olist.WGInit()
         '对提交的表单进行分析，并设置Search参数
        olist.WGParamParse()
         '设置Search数组元素个数,对每个Search数组元素赋初值
        olist.WGResetSearchArray(6)
        ' Each filter's first argument is the column it is matched against in the WHERE clause, so
        ' it must stay a column of sys_project or sys_pmember.
        olist.WGAddSearch("pname", "nkeyword", sKeyWord, "")
        olist.WGAddSearch("padmin", "ntext", sPadmin, "")
        olist.WGAddSearch("sys_project.pstatus", "ntext", sStatus, "")
        olist.WGAddSearch("sys_pmember.isvalid", "text", sValid, "")
        'UPGRADE_WARNING: Couldn't resolve default property of object msUGuid. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddSearch("sys_pmember.uguid", "text", msUGuid, "")
        
        '打特别检索条件
        strWhere = " sys_project.isvalid = 'Y'"
        '打普通检索条件
        strWhere = olist.WGBuildSearchSQL(strWhere)
        
        '处理排序
        strOrderBy = olist.WGBuildOrderBySQL("sys_project.pname", "sys_project.pname")

        'SQL语句
        strSQL = "select count(sys_project.gguid) from sys_project inner join sys_pmember on sys_project.gguid=sys_pmember.pguid"
        ' The count query and the row query must use the same WHERE clause, or the total passed to
        ' WGBindRecordSet will not match the rows.
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        '取得总记录数
        mlngTotalRds = getSQLCount2("", strSQL)

        'SQL语句
        strSQL = "SELECT sys_project.gguid,sys_project.pname,sys_project.padmin,sys_project.tadmin,"
        ' gguid must stay in this list because the project name link takes its pguid from it;
        ' padmin and tadmin hold user guids that are turned into names later.
        strSQL = strSQL & "sys_pmember.uguid,sys_pmember.memberposition,sys_pmember.enterdate,sys_pmember.isvalid" _
                 & " from sys_project " _
                 & " inner join sys_pmember  on sys_project.gguid=sys_pmember.pguid"
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        '排序
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

        ' A nonzero result means the query failed, so an error message is written and the request
        ' ends before any list is bound.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
           'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
           Response.Write(getRes("pub_res", "gsDataBaseError"))
           Response.End()
        End If

        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        WriteLog2("USERMANAGE", getRes("sysconfig_res", "strsearchtitle"), 1, "")
        
       '设置Columns参数，可以为一个列添加多个该列的操作链接，添加多个列
       ' prefix_path 为图标前缀路径，“../”表示返回上一层目录
        olist.WGResetColumnArray(7)
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("uguid", "callb", "sys_pmember.uguid", getRes("sysconfig_res", "strsys_uname"), "15%", "center", "noWrap")
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("pname", "callb", "sys_project.pname", getRes("sysconfig_res", "strproj_lname"), "30%", "center", "noWrap")
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("padmin", "callb", "sys_project.padmin", getRes("sysconfig_res", "strproj_admin"), "15%", "center", "noWrap")
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("tadmin", "callb", "sys_project.tadmin", getRes("pdaily_res", "msTEST_MANAGER"), "15%", "center", "noWrap")
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("memberposition", "info:user_pposition", "sys_pmember.memberposition", getRes("sysconfig_res", "cPMem_Position"), "10%", "center", "noWrap")
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("enterdate", "callb", "sys_pmember.enterdate", getRes("sysconfig_res", "cPMem_EnterDate"), "10%", "center", "noWrap")
        'UPGRADE_WARNING: Couldn't resolve default property of object getRes(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        olist.WGAddColumn("isvalid", "info:VALID", "sys_project.isvalid", getRes("sysconfig_res", "strproj_valid"), "10%", "center", "noWrap")

        '绑定数据集和列表，显示结果
        olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        'UPGRADE_WARNING: Couldn't resolve default property of object objRst. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        objRst = nothing
        ' When WGExport returns true the response ends here, so nothing after this line runs for
        ' an export.
        If olist.WGExport(false) Then Response.End()
        ' The current URL with its query string, encoded by SUrlEnc, is sent as the url parameter
        ' in each project's edit link.
        sUrl = SUrlEnc(Request.ServerVariables("URL") & "?" & getQueryStringPara() & "")

    End Sub

    ''' <summary>
    ''' Callback for the "callb" columns; aField(0) is the field name. A non-empty gsWGShowType gets
    ''' plain values with no markup, and an empty one gets HTML.
    ''' </summary>
    Function getTdFieldValue(aField)
        Select Case aField( 0)   'fieldname
          Case "uguid"    '取操作员名称
             If olist.gsWGShowType <> "" Then
                'UPGRADE_WARNING: Couldn't resolve default property of object getUserValue(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                getTdFieldValue = getUserValue(msUGuid, "uname") & ""
             Else
                'UPGRADE_WARNING: Couldn't resolve default property of object getUserValue(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                'UPGRADE_WARNING: Couldn't resolve default property of object getUserValue(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                getTdFieldValue = ShowNameCode(getUserValue(msUGuid, "uname"), getUserValue(msUGuid, "ucd"))
             End If
          ' The edit link URL-encodes both guids and HTML-encodes the project name; the plain
          ' branch returns the name without encoding.
          Case "pname"
             If olist.gsWGShowType <> "" Then
                getTdFieldValue = olist.goWGRecordSet(aField( 0)).Value
             Else
                'UPGRADE_WARNING: Couldn't resolve default property of object olist.goWGRecordSet(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                getTdFieldValue = "<a href=""uproj_edit.aspx?caller=uproj&type=edit&url=" & sUrl & "&uguid=" & Server.UrlEncode(msUGuid & "") & "&pguid=" & Server.UrlEncode(olist.goWGRecordSet("gguid").Value.ToString()) & """>" & Server.HtmlEncode(olist.goWGRecordSet(aField( 0)).Value.ToString()) & "</a>"
             End If
          ' Manager columns store user guids, so each one is looked up by getUserValue, for its
          ' name alone or its name with its code.
          Case "padmin","tadmin"
             if olist.gsWGShowType <> "" then
                 getTdFieldValue = getUserValue(olist.goWGRecordSet(aField( 0)).Value.ToString,"uname") & ""
             else
                 Dim sName
                 sName= getUserValue(olist.goWGRecordSet(aField( 0)).Value.ToString,"uname")
                 'UPGRADE_WARNING: Couldn't resolve default property of object getUserValue(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                 getTdFieldValue = ShowNameCode(sName, getUserValue(olist.goWGRecordSet(aField( 0)).Value.ToString, "ucd")) & ""
             end if
          Case "enterdate"
            if olist.gsWGShowType <> "" then
                ' Plain output keeps the raw stored date, while HTML output formats it with
                ' FmtTime2.
                getTdFieldValue = olist.goWGRecordSet(aField( 0)).Value.ToString() & ""
            else
                getTdFieldValue = FmtTime2(olist.goWGRecordSet(aField( 0)).Value.ToString()) & ""
            end if
          ' Any other field that reaches this callback shows an empty cell.
          Case else 
             getTdFieldValue = ""
        End Select
    End Function

End Class
