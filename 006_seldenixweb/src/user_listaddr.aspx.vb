' Lists users from sys_user, filtered by an optional keyword and limited to normal, valid
' accounts, after the header, login and sys_uaddr permission calls. Page_Load builds the where and
' order-by clauses through the shared GridPage object, counts matching rows, opens the row query,
' defines six display columns and binds the record set to the grid together with this page.
' getTdFieldValue then formats the ucd cell from the grid's current row and appends each such
' row's gguid to sGuidListString.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class user_listaddr : Inherits System.Web.UI.Page


    Protected msUGuid
    Protected sKeyWord, sStatus, sValid
    ''' <summary>
    ''' mlngTotalRds holds the result of the separate count query, which is handed to the grid along
    ''' with the record set.
    ''' </summary>
    Protected strSQL, strWhere, strOrderBy, mlngTotalRds, objRst

    ''' <summary>
    ''' Comma-separated gguid list, built up by getTdFieldValue as ucd cells are formatted.
    ''' </summary>
    Protected sGuidListString
    Protected oList As New common.GridPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: 不要删除或移动下面的语句，否则一旦它被修

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要将代码放入此点的编辑器中。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        WriteAspHeader()
        LoginCheck()
        ' These checks run before any query, so a caller stopped here never reaches the database.
        NoPermEnd("", "sys_uaddr")

        sKeyWord = CStr(Request.QueryString("kwd") & "")

        sStatus = "Y" '正常
        sValid = "Y" '有效

        '====================搜索部分 start
        oList.WGInit()

        oList.WGParamParse()

        ' Three search entries follow: the keyword is matched against worknumber, ucd and uname,
        ' while status and isvalid are fixed to Y.
        oList.WGResetSearchArray(3)
        oList.WGAddSearch(" worknumber, ucd, uname", "nkeyword", sKeyWord, "")
        oList.WGAddSearch("status", "text", sStatus, "")
        oList.WGAddSearch("isvalid", "text", sValid, "")

        strWhere = oList.WGBuildSearchSQL(strWhere)

        strOrderBy = oList.WGBuildOrderBySQL("ucd", "ucd")

        ' The count uses the same where clause as the row query, so the total matches the rows
        ' listed; for example, 40 matches give mlngTotalRds 40.
        strSQL = "select count(gguid) from sys_user "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        mlngTotalRds = getSQLCount2(, strSQL)

        strSQL = "select gguid,worknumber,ucd,uname,officenumber,email,usex,uzipcode,uaddress,utelephone,umobile,homepage from sys_user  "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' A nonzero result from OpenDbRst means the query failed, so the page writes the database
        ' error text and stops.
        If OpenDbRst(, strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        WriteLog2("USERMANAGE", getRes("sysconfig_res", "strsearchtitle"), 1, "")
        '-----------------------------------------------------------------------
        '  显示WG的起始部分
        '-----------------------------------------------------------------------

        '设置set中的标题
        '参数为set中的标题数
        oList.WGResetColumnArray(6)

        '-----------------------------------------------------------------------
        '  设置WG中set的相关属性
        '（不可变的0~4个字段，为对应的WG之属性)
        '注意：该函数中的字段应与此页面的SQL语法中的字段顺序相一致
        '      比如说设置了3个字段，SQL的前三个字段应为其中的字段，
        '-----------------------------------------------------------------------

        ' WG中是否打印工号 %%%%%%%%%%%%%%%%%%%%%
        oList.WGAddColumn("worknumber", "", "worknumber", getRes("sysconfig_res", "usrWorkerID2"), "5%", "center", "")
        oList.WGAddColumn("ucd", "callb", "ucd", getRes("sysconfig_res", "strsys_ucd"), "8%", "center", "")
        oList.WGAddColumn("uname", "", "uname", getRes("sysconfig_res", "strsys_uname"), "8%", "left", "")
        oList.WGAddColumn("email", "", "email", getRes("sysconfig_res", "strsys_uemail"), "10%", "center", "")
        oList.WGAddColumn("officenumber", "", "officenumber", getRes("sysconfig_res", "usrOffice"), "8%", "center", "")
        oList.WGAddColumn("homepage", "", "homepage", getRes("sysconfig_res", "struser_homepage"), "10%", "center", "")


        '设置set标题字样
        '设置WG中的输出循环
        oList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport returns True, the response is ended here.
        If oList.WGExport(False) Then
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Only the ucd field gets content; every other field name returns an empty string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)

        Dim sAns, sFd

        sFd = aField(0)

        Select Case sFd

            Case "ucd"
                Dim sTitle, sAction
                ' When a show type is set, the raw ucd is returned without markup; otherwise a
                ' showdetailuser link is built, bold and red when getOnlineInfobyUserGuid returns
                ' something.
                If oList.gsWGShowType <> "" Then
                    sAns = oList.goWGRecordSet(sFd).Value & ""
                Else
                    If Not getOnlineInfobyUserGuid(oList.goWGRecordSet("gguid").Value.ToString) Is Nothing Then
                        sAns = sAns & "<span title=""" & sAction & """><b><a href=""javascript:showdetailuser(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("gguid").Value & "');"" ><font color=red>" & Server.HtmlEncode(oList.goWGRecordSet(sFd).Value & "") & "</font></a></b></span>" & vbCrLf
                    Else
                        sAns = sAns & "<span title=""" & sTitle & """><a href=""javascript:showdetailuser(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("gguid").Value & "');"" >" & Server.HtmlEncode(oList.goWGRecordSet(sFd).Value & "") & "</a></span>" & vbCrLf
                    End If
                    ' A comma is added only after the first entry, so gguids a and then b give
                    ' "a,b".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").Value & ""
                End If
            Case Else
                sAns = ""
        End Select

        Return sAns
    End Function
End Class
