Option Strict Off
Imports System
Imports seldenix.common.utils

''' <summary>
''' Renders a monthly work report in two passes, keeping its state in late-bound Protected fields. A
''' request without show=data only sets a Loading placeholder and sets msshowpreview to "data". A
''' request with show=data builds SQL through oDaily, collects each record's gguid, then looks up
''' work categories and work data. It formats the final HTML into arrWorkCateStrDisplay.
''' </summary>
Public Class drpt_monthrpt
	Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields have no type, so under Option Strict Off they are Object and every call on them
    ''' is late-bound.
    ''' </summary>
    Protected lRe, lStruLen, lLength, i, strUguid, strPguid, strStartDate, strFinishDate
    Protected arrWorkCateStr, arrWCCode, arrWCDesc, arrWCData, objRecord, arrPguid, arrWorkCateStrDisplay, lStrLen, msshowpreview, strSql, bUserExist
    Protected oDaily As New seldenix.business.daily
#Region " Web 窗体设计器生成的代码 "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求调用该方法
		'不要使用代码编辑器修改它。
		InitializeComponent()
    End Sub

#End Region
    '功能：使用代码写html头，这样header文件可以节省编码时间。
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()

        Call LoginCheck()
        Call PermEnd("", "g_nodrbrow")
        ' Appending "" turns a missing query value into an empty string, so the test further down
        ' compares text rather than Nothing.
        msshowpreview = Request.QueryString("show") & ""
        strUguid = Request.QueryString("seluguid")
        ' Both "all" and an empty value skip the name lookup and count as an existing user.
        If (strUguid <> "all") And (strUguid <> "") Then
            '是否有用户。先简单处理，只做是不是有相应的人的姓名。
            If getUserValue(strUguid, "uname") = "" Then
                bUserExist = False
            Else
                bUserExist = True
            End If
        Else
            bUserExist = True
        End If

        ' This runs after the existence check, so a missing seluguid falls back to the login's
        ' gguid only for the report query.
        If strUguid = "" Or strUguid Is Nothing Then
            strUguid = getLoginInfo("gguid")
        End If
        strPguid = Request.QueryString("selpguid")

        strStartDate = Request.QueryString("datstartdate")
        strFinishDate = Request.QueryString("datfinishdate")

        If msshowpreview <> "data" Then
            msshowpreview = "data"
            arrWorkCateStrDisplay = "<table width=""90%"" >" & _
                                    "<tr align=center>" & _
                                    "<td height=100><font color=blue size=+2><b>Loading...</b></font></td></tr></table>" + vbCrLf
        Else
            msshowpreview = ""

            lRe = oDaily.MakeMonRptSql(strUguid, strPguid, strStartDate, strFinishDate, strSql)
            Call oDaily.ExecuteSearch(strSql, objRecord)

            lLength = objRecord.RecordCount

            ' With no records, the page shows the no-result message and skips all category and
            ' work-data calls.
            If lLength <= 0 Then

                arrWorkCateStrDisplay = "<DIV align=center><FONT color=red>" & getRes("pub_res", "ptMsgNoResult") & "</FONT></DIV>"
            Else
                ' An upper bound of lLength - 1 gives one slot per record, so three records fill
                ' indexes 0 to 2.
                ReDim arrPguid(lLength - 1)

                objRecord.move(0)


                For i = 0 To (lLength - 1)
                    arrPguid(i) = objRecord("gguid").Value

                    objRecord.movenext()
                Next

                lRe = oDaily.GetWorkCate(arrWCCode, arrWCDesc, lStrLen)
                ' Response.End stops the page, so later calls never receive a failed category
                ' lookup.
                If lRe < 0 Or IsArray(lStrLen) = False Then
                    Response.Write(getRes("pub_res", "gsDataBaseError"))
                    Response.End()
                End If
                lRe = oDaily.GetWorkData(arrPguid, lStrLen, arrWCData)
                If lRe < 0 Then
                    Response.Write(getRes("pub_res", "gsDataBaseError"))

                    Response.End()
                End If
                lRe = oDaily.FillWorkCateStrFrm(strUguid, lStrLen, arrWCData, strStartDate, strFinishDate, strPguid, arrWorkCateStrDisplay)
                If lRe < 0 Then
                    Response.Write(getRes("pub_res", "gsDataBaseError"))
                    Response.End()
                End If

            End If
        End If

    End Sub

End Class
