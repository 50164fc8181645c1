Imports seldenix.common

Public Class user_list
    Inherits System.Web.UI.Page
    Protected msUGuid
    Protected sKeyWord
    Protected sDepartment
    Protected sStatus
    Protected sValid
    Protected strSQL
    Protected strWhere
    Protected strOrderBy
    Protected mlngTotalRds
    Protected objRst
    Protected sGuidListString
    Protected olist As New seldenix.Common.GridPage
    Protected oUser As New seldenix.business.UserPage


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    '得到查询字符串
    'Put user code to initialize the page here
    WriteAspHeader()
    LoginCheck()

    NoPermEnd("", "sys_ubrow")

    ' Appending "" turns a missing query value (Nothing) into an empty string, so the filters
    ' below always receive strings; the same is done for the other three parameters.
    sKeyWord = Request.QueryString("kwd") & ""
    sDepartment = Request.QueryString("department") & ""
    sStatus = Request.QueryString("status") & ""
    sValid = Request.QueryString("isvalid") & ""

    olist.WGInit()

    '开始取参数，并将参数转化为SQL
    olist.WGParamParse() '得到参数

    oUser.user_edit_init("", "frmSearch")

    '设置查询条件相关变量
    olist.WGResetSearchArray(4)
    ' One keyword entry spans the worknumber, ucd, uname and department columns, and three
    ' single-column text filters follow; these four entries match the size passed to
    ' WGResetSearchArray(4).
    olist.WGAddSearch("worknumber,ucd,uname,department", "nkeyword", sKeyWord)
    olist.WGAddSearch("department", "text", sDepartment)
    olist.WGAddSearch("status", "text", sStatus)
    olist.WGAddSearch("isvalid", "text", sValid)

    strWhere = olist.WGBuildSearchSQL(strWhere)
    strOrderBy = olist.WGBuildOrderBySQL("ucd", "ucd")

    '1.取总数
    strSQL = "select count(gguid) from sys_user "
    ' The count query and the record query use the same strWhere, so the total passed to the grid
    ' matches the filtered rows; an empty strWhere leaves both queries over the whole sys_user
    ' table.
    If strWhere <> "" Then
        strSQL = (strSQL & " where " & strWhere)
    End If
    mlngTotalRds = getSQLCount2("", strSQL)

    '2.取记录集
    strSQL = "select gguid,worknumber,ucd,uname,ntaccount,department,email,officenumber,status,isvalid from sys_user  "
    If strWhere <> "" Then  'where and order by
        strSQL = (strSQL & " where " & strWhere)
    End If
    If strOrderBy <> "" Then
        strSQL = (strSQL & " order by " & strOrderBy)
    End If
    ' A non-zero return from OpenDbRst is treated as failure: the error text is written and the
    ' response ends, so logging and binding run only with an opened record set.
    If OpenDbRst("", strSQL, objRst) <> 0 Then
        Response.Write(getRes("pub_res", "gsDataBaseError"))
        Response.End()
    End If
    WriteLog2("USERMANAGE", getRes("sysconfig_res", "strsearchtitle"), 1)

    '绑定记录
    olist.WGResetColumnArray(9)
    ' Nine columns are added, matching WGResetColumnArray(9); department, status and isvalid get
    ' "info:" types, while ucd gets "callb", the one column whose markup getTdFieldValue builds.
    olist.WGAddColumn("worknumber", "", "worknumber", getRes("sysconfig_res", "usrWorkerID2"), "5%", "center", "noWrap")
    olist.WGAddColumn("ucd", "callb", "ucd", getRes("sysconfig_res", "strsys_ucd"), "10%", "center", "noWrap")
    olist.WGAddColumn("uname", "", "uname", getRes("sysconfig_res", "strsys_uname"), "10%", "left", "")
    olist.WGAddColumn("ntaccount", "", "ntaccount", getRes("sysconfig_res", "strsys_ntaccount"), "15%", "center", "noWrap")
    olist.WGAddColumn("department", "info:user_department", "department", getRes("sysconfig_res", "strsys_department"), "15%", "center", "noWrap")
    olist.WGAddColumn("email", "", "email", getRes("sysconfig_res", "strsys_uemail"), "15%", "center", "noWrap")
    olist.WGAddColumn("officenumber", "", "officenumber", getRes("sysconfig_res", "usrOffice"), "10%", "center", "noWrap")
    olist.WGAddColumn("status", "info:USER_STATUS", "status", getRes("sysconfig_res", "strsys_ustate"), "10%", "center", "noWrap")
    olist.WGAddColumn("isvalid", "info:VALID", "isvalid", getRes("sysconfig_res", "strisvalid"), "10%", "center", "noWrap")

    ' Me is passed along with the record set and the total from the count query; the reference is
    ' cleared right after binding.
    olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
    objRst = Nothing
    '导出Excel表格
    If olist.WGExport(False) Then Response.End()

End Sub

''' <summary>
''' aField(0) holds the column name, and only "ucd" yields content; any other name returns an empty
''' string.
''' </summary>
Function getTdFieldValue(ByVal aField)

    Dim stemp
    stemp = aField(0)

    Select Case stemp
        Case "ucd" '对ucd字段特殊处理
            ' When gsWGShowType is non-empty, the raw ucd value is returned with no markup and the
            ' gguid is not added to sGuidListString.
            If olist.gsWGShowType <> "" Then
                getTdFieldValue = olist.goWGRecordSet(stemp).Value & ""
            Else
                ' Both branches render a showdetailuser link from the row's gguid and giWGTRCount;
                ' only when CanMDataInput is true is an onContextMenu handler added that calls
                ' goContext.
                If CanMDataInput() Then
                    '判断该用户是否已经登陆
                    If getOnlineInfobyUserGuid(olist.goWGRecordSet("gguid").Value & "") Is Nothing Then
                        ' The function's return value starts empty, so this concatenation produces
                        ' just the new span.
                        getTdFieldValue = getTdFieldValue & "<span title=""" & getRes("sysconfig_res", "strUserOffline") & """><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & olist.goWGRecordSet("gguid").Value & "',0);""   onContextMenu=""goContext('" & olist.goWGRecordSet("gguid").Value & "'," & olist.giWGTRCount & ",206);return false;"">" _
                                                    & Server.HtmlEncode(olist.goWGRecordSet(stemp).Value & "") _
                                            & "</a></span>" & vbCrLf
                    Else
                        getTdFieldValue = getTdFieldValue & "<span title=""" & getRes("sysconfig_res", "strUserOnline") & """><b><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & olist.goWGRecordSet("gguid").Value & "',0);""  onContextMenu=""goContext('" & olist.goWGRecordSet("gguid").Value & "'," & olist.giWGTRCount & ",206);return false;""><font color=red>" _
                                                    & Server.HtmlEncode(olist.goWGRecordSet(stemp).Value & "") _
                                            & "</font></a></b></span>" & vbCrLf
                    End If
                Else
                    If getOnlineInfobyUserGuid(olist.goWGRecordSet("gguid").Value & "") Is Nothing Then
                        getTdFieldValue = getTdFieldValue & "<span title=""" & getRes("sysconfig_res", "strUserOffline") & """><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & olist.goWGRecordSet("gguid").Value & "',0);"" >" _
                                                    & Server.HtmlEncode(olist.goWGRecordSet(stemp).Value & "") _
                                            & "</a></span>" & vbCrLf
                    Else
                        getTdFieldValue = getTdFieldValue & "<span title=""" & getRes("sysconfig_res", "strUserOnline") & """><b><a href=""javascript:showdetailuser(" & olist.giWGTRCount & ", '" & olist.goWGRecordSet("gguid").Value & "',0);"" ><font color=red>" _
                                                    & Server.HtmlEncode(olist.goWGRecordSet(stemp).Value & "") _
                                            & "</font></a></b></span>" & vbCrLf
                    End If

                End If

                ' sGuidListString is a page field, so it grows across rows rendered in this mode:
                ' a first gguid "a" gives "a", and a second "b" gives "a,b".
                If sGuidListString <> "" Then
                    sGuidListString = sGuidListString & ","
                End If
                '必须加"" 为解决objectvar not set错
                sGuidListString = sGuidListString & olist.goWGRecordSet("gguid").Value & ""

            End If
        Case Else
            getTdFieldValue = ""
    End Select
End Function

''' <summary>
''' Builds "url=" plus the encoded current path, "?" and the query string; with a query "kwd=x" the
''' text before encoding is "/path?kwd=x&amp;", and with no query it is "/path?".
''' </summary>
Protected Function GetCurrentUrl() ' as string
    Dim scurrurl
    scurrurl = Context.Request.ServerVariables("URL").ToString & "?" _
        & Context.Request.QueryString.ToString
    ' The trailing "&" is added only when a query string exists, so a caller can append further
    ' parameters directly.
    If Context.Request.QueryString.ToString <> "" Then _
        scurrurl = scurrurl & "&"
    GetCurrentUrl = "url=" & _
        seldenix.common.utils.SUrlEnc(scurrurl)
End Function

End Class
