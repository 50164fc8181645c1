' Serves the header frame of a customer detail view. Page_Load reads the customer id from the
' query string, loads that customer's code, name, relation, trace user and type, and counts the
' linked event and contract rows. DspMenu then uses those counts and the menu table to render a
' three-tab strip whose links open in the frame named fdown, so Page_Load must run first. defUrl
' and defbYellow expose the start tab's page and whether that tab is highlighted.
Option Explicit On

Imports seldenix.common.db

Public Class cust_detail_top
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Tab index taken from the "m" query value, set to 0 when empty, and used directly to index
    ''' arrTempMenu.
    ''' </summary>
    Protected defM
    Protected defUrl
    Protected strSql
    Protected objRst
    Protected msCGuid
    Protected sBugrcd
    Protected sCustCD
    Protected sCustName
    Protected sCustRelation
    Protected sCtraceUser
    Protected sCustType
    ''' <summary>
    ''' Three entries, each holding the tab index as text, its caption from a resource file, and a
    ''' page URL ending in "?" so "cguid=" can be appended straight after it.
    ''' </summary>
    Protected arrTempMenu(2)
    ''' <summary>
    ''' Holds the text "true" or "false", not a Boolean.
    ''' </summary>
    Public defbYellow As String
    Public eventCount As Long
    Public contractCount As Long
#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        seldenix.common.utils.WriteAspHeader()
        seldenix.common.utils.LoginCheck()
        defbYellow = "false"
        ' Appending "" turns a missing "cguid" into an empty string, so the test below can fall
        ' back to "curcguid".
        msCGuid = Request.QueryString("cguid") & ""
        If msCGuid = "" Then msCGuid = Trim(Request.QueryString("curcguid"))
        defM = Request.QueryString("m")
        If defM = "" Then defM = 0
        arrTempMenu(0) = New Object() {"0", seldenix.common.utils.getRes("pman_res", "proj_prop_detail_info"), "cust_edit.aspx?"}
        arrTempMenu(1) = New Object() {"1", seldenix.common.utils.getRes("pcrm_res", "cust_event_title"), "cust_link_event.aspx?"}
        arrTempMenu(2) = New Object() {"2", seldenix.common.utils.getRes("pcrm_res", "cust_contract_title"), "cust_link_contract.aspx?"}
        ' For example, m=1 picks cust_link_event.aspx? as the start page.
        defUrl = arrTempMenu(defM)(2)

        strSql = "select gguid,custname,custcd,crelation,ctraceuser,ctype from cust where gguid=" & seldenix.common.utils.SqlEncode(msCGuid) & ""
        Dim db As Object = ""
        ' OpenDbRst signals failure with any nonzero result; Response.End stops the page so the
        ' fields below are never read from a failed query.
        If OpenDbRst(db, strSql, objRst, True) <> 0 Then
            Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' When no customer matches, the five fields keep their default values.
        If Not objRst.eof And Not objRst.eof Then
            sCustCD = objRst("custcd").value.ToString
            sCustName = objRst("custname").value.ToString
            sCustRelation = objRst("crelation").value.ToString
            sCtraceUser = objRst("ctraceuser").value.ToString
            sCustType = objRst("ctype").value.ToString
        End If
        ' Both counts decide the tab colours, here for the start tab and in DspMenu for every tab.
        eventCount = getSQLCount2("", "select count(*) from cust_event where cguid=" & seldenix.common.utils.SqlEncode(msCGuid) & "")
        contractCount = getSQLCount2("", "select count(*) from cust_contract where cguid=" & seldenix.common.utils.SqlEncode(msCGuid) & "")
        ' Appending "" lets the test work whether defM holds the number 0 or query text; for
        ' example m=2 with three contracts gives "true".
        If (defM & "" = "1" And eventCount > 0) Or (defM & "" = "2" And contractCount > 0) Then
            defbYellow = "true"
        End If
    End Sub

    ''' <summary>
    ''' Each tab becomes left image, caption and right image cells, yellow when the tab has linked
    ''' records and blue otherwise. The last argument passed to SetStyle matches that colour.
    ''' </summary>
    Protected Function DspMenu()
        Dim i, Str
        Str = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
        Str = Str & "<tr>" & vbCrLf
        For i = 0 To 2
            If (i = 1 And eventCount > 0) Or (i = 2 And contractCount > 0) Then
                Str = Str & "<td width=12>"
                Str = Str & "<img width=12 id=left" & i & " src='../images/tabyellowleft2.gif'></td>" & vbCrLf
                Str = Str & "<td id=td" & i & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>"
                ' The customer id is URL-encoded through UrlCGuid before joining the link.
                Str = Str & "<A href='" & arrTempMenu(i)(2) & "cguid=" & UrlCGuid() & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',true);"" id=font" & i & ">" & vbCrLf
                Str = Str & arrTempMenu(i)(1) & "</a>" & vbCrLf
                Str = Str & "</td>" & vbCrLf
                Str = Str & "<td width=12>"
                Str = Str & "<img width=12 id=right" & i & " src='../images/tabyellowright2.gif'>"
                Str = Str & "</td>" & vbCrLf
            Else
                Str = Str & "<td width=12>"
                Str = Str & "<img width=12 id=left" & i & " src='../images/tabblueleft.gif'></td>" & vbCrLf
                Str = Str & "<td id=td" & i & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"
                Str = Str & "<A href='" & arrTempMenu(i)(2) & "cguid=" & UrlCGuid() & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',false);"" id=font" & i & ">" & vbCrLf
                Str = Str & arrTempMenu(i)(1) & "</a>" & vbCrLf
                Str = Str & "</td>" & vbCrLf
                Str = Str & "<td width=12>"
                Str = Str & "<img width=12 id=right" & i & " src='../images/tabblueright.gif'>"
                Str = Str & "</td>" & vbCrLf
            End If
        Next
        ' This filler cell takes the spare width, pushing the previous, next and close links to
        ' the right edge.
        Str = Str & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"
        Str = Str & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        Str = Str & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & seldenix.common.utils.getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf
        Str = Str & "</td>" & vbCrLf
        Str = Str & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        Str = Str & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & seldenix.common.utils.getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
        Str = Str & "</td>" & vbCrLf
        Str = Str & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        ' The empty href is never followed because onclick returns false after calling the parent
        ' frame's closeMe.
        Str = Str & "<a href='' onclick='parent.closeMe();return false;' title='" & seldenix.common.utils.getRes("pub_res", "gsCloseWindowTitle")
        Str = Str & "'>" & seldenix.common.utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        Str = Str & "</table>"
        DspMenu = Str
    End Function

    Private Function UrlCGuid() As String
        ' Server.UrlEncode leaves apostrophes as they are, so each one becomes %27 because the
        ' result sits inside single-quoted href attributes.
        Return Replace(Server.UrlEncode(msCGuid & ""), "'", "%27")
    End Function

End Class
