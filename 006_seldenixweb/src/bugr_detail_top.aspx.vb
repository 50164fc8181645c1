' Builds the tab bar at the top of a bug record's detail view. Page_Load reads the query
' parameters and resolves the project id and name. It then fills six menu entries, loads the bug's
' code, version, state and assignee, and counts linked rows in chkr, reqr and prm_comments.
' DspMenu runs after this and depends on those fields. It renders each tab as three table cells
' that point into the fdown frame, coloured yellow when the tab has related rows. It also adds
' previous, next and close links that call functions in the parent frame.
Option Strict Off
Option Explicit On 
Imports System
Imports System.Web
Imports System.Web.UI.WebControls

Imports seldenix.common.utils
Imports seldenix.common.db
Imports seldenix.business

Public Class bugr_detail_top : Inherits seldenix.business.bugr
    Public defM,defUrl
    Public strSql,objRst
    ''' <summary>
    ''' Holds six entries, indexes 0 through 5. Each entry is {index as text, caption, URL prefix
    ''' ending in '?' or '&amp;'}.
    ''' </summary>
    Public arrTempMenu(5)
    Public sBugrGuid,msPGuid,msPName,sBugrcd
    Public sVguid,sState,sOwner
    Public sFrom
    Public sAction,sActionType As String
    Public defbYellow As String
    ''' <summary>
    ''' These three counts decide which tabs DspMenu draws in yellow.
    ''' </summary>
    Public chkrCount as long
    Public reqrCount as long
    Public commentCount as long

    
    ' workflow parameters
    Public sWguid,sTguid,sWAction,sWActionType,sWtype As String

    Protected msgTitle As String
    Protected msgURL As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        
    End Sub
    
        <DebuggerStepThrough()> Private Sub InitializeComponent()    
        End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader

        Call LoginCheck

        ' Stays "false" unless the tab chosen by m has related rows.
        defbYellow = "false"
        
        sFrom = Request.QueryString("from")
        sAction = Request.QueryString("act")
        sActionType = Request.QueryString("acttype")

        ' workflow parameters
        sWguid = Request.QueryString("wguid")
        sTguid = Request.QueryString("tguid")
        sWAction = Request.QueryString("wact")
        sWActionType = Request.QueryString("wacttype")
        sWtype = Request.QueryString("wtype")

        msPGuid = Request.QueryString("pguid")&""
        ' The project id falls back in order: the pguid parameter, then getLastPCd(), then the
        ' trimmed curpguid parameter.
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid="" then MsPGuid = trim(Request.QueryString("curpguid"))
        msPName = getProjValue(msPGuid,"pname")
                
        defM = Request.QueryString("m")
        ' defM is used as an index into arrTempMenu below, so it must resolve to 0 through 5.
        if defM & "" = "" then defM = 0 
        sBugrGuid = Request.QueryString("bguid") & ""

        ' Each URL prefix ends in '&' so that DspMenu can append "bguid=..." directly.
        arrTempMenu(0) = New Object() {"0",ptBUGR_DETAIL(),"bugr_edit.aspx?" & getLastPCdUrl() & "&"}
        arrTempMenu(1) = New Object() {"1",getRes("ptest_res","ptWorkFlow_TITLE"),"bugr_workflow.aspx?" & getLastPCdUrl() & "&"}

        arrTempMenu(2) = New Object() {"2",getRes("chkr_res","ptREQR_RELATECHKR"),"bugr_link_chkr.aspx?" & getLastPCdUrl() & "&"}
        arrTempMenu(3) = New Object() {"3",getRes("chkr_res","ptREQR_RELATEREQR"),"bugr_link_reqr.aspx?" & getLastPCdUrl() & "&"}
        arrTempMenu(4) = New Object() {"4",ptBTN_HISTORY(),"pprm_his_list.aspx?" & getLastPCdUrl() & "&objtp=BUGR&"}
        arrTempMenu(5) = New Object() {"5",getRes("ptest_res","ptDiscuss"),"../lib/comment_detail.aspx?" & getLastPCdUrl() & "&objTp=BUGR&"}  

        ' The starting page for the lower frame is the URL prefix of the tab selected by m.
        defUrl = arrTempMenu(defM)(2)

        ' The id is passed through SqlEncode before it is joined into the SQL text.
        strSql = "select bugrcd,vguid,state,assignto from bugr where gguid=" & SqlEncode(sBugrGuid)
        ' A non-zero result from OpenDbRst means the query failed. The page then writes a database
        ' error message and ends the response.
        if not OpenDbRst("",strSql,objRst,True) = 0 then
            Response.write(getRes("pub_res","gsDataBaseError"))
            Response.end
        End If
        If objRst.EOF or objRst.BOF Then

        End If
        ' The fields and message title are set only when a bug row was found; otherwise they stay
        ' empty.
        If not objRst.eof then
            sBugrcd = objRst("bugrcd").Value.ToString
            sVguid = objRst("vguid").Value.ToString
            sState = objRst("state").Value.ToString
            sOwner = objRst("assignto").Value.ToString                  

            MsgTitle = getRes("bug_res","MSGBUG") & sBugrcd
            ' The relative URL is encoded so it can be passed as a single parameter value.
            MsgURL = Server.UrlEncode("pprm/bugr_detail_frame.aspx?bguid=" & sBugrGuid)
        End If


            
        chkrCount=getSQLCount2("","select count(*) from chkr where bugrguid=" & SqlEncode(sBugrGuid) & "")
        reqrCount=getSQLCount2("","select count(*) from reqr where bugrguid=" & SqlEncode(sBugrGuid) & "")
        commentCount = getSQLCount2("","select count(*) from prm_comments where objguid=" & SqlEncode(sBugrGuid) & "")

        ' And binds tighter than Or, so each mode is tested with its own count. For example, m=3
        ' with reqrCount 2 gives true, while m=3 with reqrCount 0 and chkrCount 5 gives false.
        If defM & "" = "2" and chkrCount>0 or defM & "" = "3" and reqrCount>0 or defM & "" = "5" and commentCount>0 Then          
            defbYellow = "true"
        End If
    End Sub
    

    Public Function DspMenu()
        dim strBody,j
        strBody = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbcrlf
        strBody = strBody & "<tr>" & vbcrlf
        ' Tabs 2, 3 and 5 turn yellow when they have related rows; tabs 0, 1 and 4 are always
        ' blue.
        For j = 0 to 5
            If j = 2 and chkrCount>0 or j = 3 and reqrCount>0 or j = 5 and commentCount>0 Then
                strBody = strBody & "<td width=12>" 
                strBody = strBody & "<img width=12 id=left" & j & " src='../images/tabyellowleft2.gif'></td>" & vbcrlf
                strBody = strBody & "<td id=td" & j & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>" 
                ' The bug id is appended through UrlArg because the href is single-quoted.
                strBody = strBody & "<A href='" & arrTempMenu(j)(2) & "bguid=" & UrlArg(sBugrGuid) 
                ' SetStyle receives the tab index, the URL prefix and whether the tab is yellow.
                strBody = strBody & "' target=fdown onclick=""return SetStyle('" & j & "','" & arrTempMenu(j)(2) 
                strBody = strBody & "',true);"" id=font" & j & ">" & vbcrlf
                strBody = strBody & arrTempMenu(j)(1) & "</a>" & vbcrlf
                strBody = strBody & "</td>" & vbcrlf
                strBody = strBody & "<td width=12>" 
                strBody = strBody & "<img width=12 id=right" & j & " src='../images/tabyellowright2.gif'>"
                strBody = strBody & "</td>" & vbcrlf
            Else     
                strBody = strBody & "<td width=12>" 
                strBody = strBody & "<img width=12 id=left" & j & " src='../images/tabblueleft.gif'></td>" & vbcrlf
                strBody = strBody & "<td id=td" & j & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>" 
                strBody = strBody & "<A href='" & arrTempMenu(j)(2) & "bguid=" & UrlArg(sBugrGuid) 
                strBody = strBody & "' target=fdown onclick=""return SetStyle('" & j & "','" & arrTempMenu(j)(2) 
                strBody = strBody & "',false);"" id=font" & j & ">" & vbcrlf
                strBody = strBody & arrTempMenu(j)(1) & "</a>" & vbcrlf
                strBody = strBody & "</td>" & vbcrlf
                strBody = strBody & "<td width=12>" 
                strBody = strBody & "<img width=12 id=right" & j & " src='../images/tabblueright.gif'>"
                strBody = strBody & "</td>" & vbcrlf
            End If
        Next
        ' The filler cell takes the remaining width and pushes the navigation links to the right
        ' edge.
        strBody = strBody & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"

        strBody = strBody & "<td align=right width=18 background='../images/tabback.gif'>" & vbcrlf    
        ' Previous and next call recGotoPrev and recGotoNext on the parent frame, which moves
        ' between records.
        strBody = strBody & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & getRes("pub_res","gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbcrlf    
        strBody = strBody & "</td>" & vbcrlf
        strBody = strBody & "<td align=right width=18 background='../images/tabback.gif'>" & vbcrlf    
        strBody = strBody & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & getRes("pub_res","gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbcrlf    
        strBody = strBody & "</td>" & vbcrlf
        strBody = strBody & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        ' The close link calls parent.closeMe and returns false, so the empty href is never
        ' followed.
        strBody = strBody & "<a href='' onclick='parent.closeMe();return false;' title='" & getRes("pub_res","gsCloseWindowTitle") & "'>"
        strBody = strBody & getRes("pub_res","gsCloseWindowCaption") & "</a></td></tr>"
        strBody = strBody & "</table>"

        DspMenu = strBody
    End Function

    ''' <summary>
    ''' URL-encodes the value and then turns apostrophes into %27, since HttpUtility.UrlEncode
    ''' leaves them as they are and the result is placed inside single-quoted attributes. For
    ''' example, "a'b c" becomes "a%27b+c". Nothing yields an empty string.
    ''' </summary>
    Private Shared Function UrlArg(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return HttpUtility.UrlEncode(s).Replace("'", "%27")
    End Function
End Class
