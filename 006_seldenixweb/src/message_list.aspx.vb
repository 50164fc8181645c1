Imports System.Data.OleDb
Imports seldenix.common.utils
Imports seldenix.common.db

''' <summary>
''' Page that lists the logged-in user's messages, deletes the rows the user ticked, and turns each
''' record field into cell text through getTdFieldValue.
''' </summary>
Public Class message_list
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Holds the single two-date control for the createtime range; its values are kept in session
    ''' between requests.
    ''' </summary>
    Protected oEdit As New seldenix.common.EditPage
    ''' <summary>
    ''' Builds the search and order-by SQL, then binds the recordset for display; getTdFieldValue
    ''' reads the current row from its goWGRecordSet and gsWGShowType.
    ''' </summary>
    Protected oList As New seldenix.common.GridPage
    '该方法调用是 Web Form 设计器所必需的
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '设计后的代码在此初始化页
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The logged-in user's gguid with each single quote doubled, so it can be placed inside the
    ''' SQL string literals built below.
    ''' </summary>
    Protected msUGuid
    Protected sKeyWord, sSenderType, sUser, sCreateTime, sCreateTime2
    Protected strSQL, strWhere, strOrderBy
    Protected mlngTotalRds, objRst
    ''' <summary>
    ''' Numbers the row checkboxes as they are rendered; it starts at 0 on every load, so the rows
    ''' get chkdel1, chkdel2 and so on.
    ''' </summary>
    Protected sGuidListString, chkCount
    Protected sAction, iChkCount
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        ' Runs before getLoginInfo so that no login value is read for a request that has not
        ' passed the check.
        LoginCheck()
        ' Doubling quotes means an id such as a'b is embedded as a''b; the leading "" turns a
        ' missing value into an empty string.
        msUGuid = ("" & getLoginInfo("gguid")).Replace("'", "''")
        chkCount = 0
        With oEdit
            ' The array is sized to 1 because exactly one control is added below.
            .WEResetControlsArray(1) '重置数组
            .WEAddControlExt("txtdtadd", "createtime", "UCONTROL", "TWODATE", "DATE", getRes("personal_res", "msP_MSG_TIME"), "", False, "", "colspan=3", True, True)
            ' On a posted search (submitstate=Y) the date range is parsed and stored in session;
            ' on any other request it is restored from session, so paging keeps the last range.
            If Request.Form("submitstate") = "Y" Then
                .WEParseData()
                .WEParseTwoDate()
                .WESaveDataToSession()
                .WESaveTwoDateToSession()
            Else
                .WELoadDataFromSession()
                .WELoadTwoDateFromSession()
            End If
        End With

        ' sSenderType picks the direction filter in the Select Case below; only "SEND" and "RECV"
        ' have their own branches.
        sKeyWord = "" & Request.Form("kwd") : sSenderType = "" & Request.Form("sendertype")
        ' Quotes are doubled because sUser is concatenated straight into the sender/receiver
        ' conditions.
        sUser = ("" & Request.Form("user")).Replace("'", "''")
        sCreateTime = "" & Request.Form("createtime") : sCreateTime2 = "" & Request.Form("createtime2")

        '----------------------- 列表选择后的处理
        Dim ii, strSel
        strSel = ""
        ' Deletions run before the count and list queries, so removed messages are missing from
        ' both the total and the page; only boxes chkdel1 to chkdel50 are read.
        For ii = 1 To 50
            strSel = Trim(Request("chkdel" & ii))
            If strSel <> "" Then
                ' The posted gguid is not trusted as-is: DeleteMessage repeats the ownership test
                ' in its own WHERE clause.
                DeleteMessage(strSel)
            End If
        Next
        '----------------------------------------

        '给oList赋初值，为code list
        With oList
            .WGInit()  '初始化oList
            .WGParamParse()
            ' Three slots: the keyword search plus the lower and upper createtime bounds.
            .WGResetSearchArray(3)
            .WGAddSearch("m.title,m.content", "nkeyword", sKeyWord, "")
            ' When the control value at index 16 is "Y", the values at indexes 12 and 13 become
            ' the min and max bounds on m.createtime; the max value goes through GetMaxTime first.
            If oEdit.WEGetControlValue("txtdtadd", 16) = "Y" Then
                .WGAddSearch("m.createtime", "mindate", oEdit.WEGetControlValue("txtdtadd", 12), "")
                .WGAddSearch("m.createtime", "maxdate", GetMaxTime(oEdit.WEGetControlValue("txtdtadd", 13)), "")
            End If
        End With

        '构造出该择类所用的ＳＱＬ
        strWhere = ""
        strWhere = oList.WGBuildSearchSQL(strWhere)
        ' The trailing " and " lets the direction clause below be appended; because every branch
        ' appends a clause, strWhere is never empty afterwards.
        If strWhere <> "" Then strWhere = strWhere & " and "
        ' Example with me=U1: SEND with user U2 gives sender='U2' and receiver='U1'; SEND with no
        ' user gives receiver='U1'; naming yourself as user filters on your own id in that column
        ' only.
        Select Case sSenderType
            '增加对方名称搜索的SQL
            Case "SEND"
                If sUser & "" <> "" Then
                    If sUser = msUGuid Then
                        strWhere = strWhere & "(sender='" & sUser & "')"
                    Else
                        strWhere = strWhere & "(sender='" & sUser & "' and " & " receiver='" & msUGuid & "')"
                    End If
                Else
                    strWhere = strWhere & "(receiver='" & msUGuid & "')"
                End If
            ' RECV mirrors SEND: with user U2 and me U1 it gives receiver='U2' and sender='U1',
            ' and with no user, sender='U1'.
            Case "RECV"
                If sUser & "" <> "" Then
                    If sUser = msUGuid Then
                        strWhere = strWhere & "(receiver='" & sUser & "')"
                    Else
                        strWhere = strWhere & "(receiver='" & sUser & "'and sender='" & msUGuid & "')"
                    End If

                Else
                    strWhere = strWhere & "(sender='" & msUGuid & "')"
                End If
            Case Else
                If sUser & "" <> "" Then
                    strWhere = strWhere & "(((receiver='" & sUser & "') and (sender='" & msUGuid & "')) or (" _
                                        & "(receiver='" & msUGuid & "') and (sender='" & sUser & "')))"
                Else
                    strWhere = strWhere & "((receiver='" & msUGuid & "') or (sender='" & msUGuid & "'))"
                End If
        End Select

        '构造出该择类所用的ＳＱＬ
        strOrderBy = oList.WGBuildOrderBySQL("createtime desc", "createtime desc")

        ' The count uses the same joins and WHERE as the data query, so mlngTotalRds agrees with
        ' the rows listed; the inner joins leave out messages whose sender or receiver has no
        ' sys_user row.
        strSQL = "select count(*) from (user_message m inner join sys_user ua on m.sender=ua.gguid) inner join "
        strSQL = strSQL & "sys_user ub on m.receiver=ub.gguid"
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = getSQLCount2("", strSQL)
        ' ua joins the sender and ub the receiver, giving fromucd/fromuname and toucd/touname for
        ' the sender and receiver cells.
        strSQL = "select m.*, ua.ucd as fromucd, ua.uname as fromuname, ub.ucd as toucd, ub.uname as touname"
        strSQL = strSQL & " from (user_message m inner join sys_user ua on m.sender=ua.gguid) inner join "
        strSQL = strSQL & "sys_user ub on m.receiver=ub.gguid"
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' Any non-zero result counts as a failure: the error text is written and the response ends
        ' before any binding.
        If OpenDbRst("", strSQL, objRst) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        With oList
            ' Seven slots for the seven WGAddColumn calls that follow.
            .WGResetColumnArray(7)  '栏目数组
            .WGAddColumn("status", "callb", "m.status", getRes("personal_res", "msP_MSG_STATUS"), "10%", "center", "noWrap")
            '注意，该行字符之间不要插入空格 pdaily_res.ptSEL_ALL 全选
            .WGAddColumn("gguid", "callb", "", "<input type=checkbox id='chkdelall' name='chkdelall' onclick='changechkdel();'>" & getRes("pdaily_res", "ptSEL_ALL") & "</input>", "5%", "center", "noWrap")
            .WGAddColumn("sender", "callb", "sender", getRes("personal_res", "msP_MSG_SENDER"), "10%", "center", "noWrap")
            .WGAddColumn("receiver", "callb", "receiver", getRes("personal_res", "msP_MSG_RECVER"), "10%", "center", "noWrap") 'receiver
            .WGAddColumn("createtime", "callb", "createtime", getRes("personal_res", "msP_MSG_TIME"), "15%", "center", "noWrap")
            .WGAddColumn("title", "callb", "title", getRes("personal_res", "msP_MSG_TITLE") & "[" & getRes("personal_res", "msPERSONAL_DETAIL_CONTENT") & "]", "42%", "left", "noWrap")
            .WGAddColumn("attachfiles0", "callb", "attachfiles0", getRes("pman_res", "attach_file_count"), "8%", "center", "noWrap") '附件个数

            ' The total from the count query is passed along with the recordset, and Me gives the
            ' grid access to this page.
            .WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        End With

        objRst = Nothing

        ' The response is ended whenever WGExport returns True.
        If oList.WGExport(False) Then Response.End()
    End Sub

    ''' <summary>
    ''' aField(0) is the column key. A non-empty gsWGShowType gives plain values; an empty one gives
    ''' HTML with links, images and checkboxes.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Dim oField, sProcName, sProcDesc, nfield
        nfield = aField(0)
        oField = nfield
        Select Case oField '
            Case "gguid"
                If oList.gsWGShowType <> "" Then
                    getTdFieldValue = ""
                    Exit Function
                Else
                    ' Rows are numbered in render order, so the names match the chkdel1..chkdel50
                    ' loop in Page_Load on the next post.
                    chkCount = chkCount + 1
                    getTdFieldValue = ""
                    If ((oList.goWGRecordSet("sender").Value).ToString = msUGuid) And ((oList.goWGRecordSet("status").Value).ToString = "N") Or ((oList.goWGRecordSet("receiver").Value).ToString = msUGuid) Then
                        getTdFieldValue = "<input type=checkbox id='chkdel" & chkCount & "' name='chkdel" & chkCount & "' value='" & oList.goWGRecordSet(nfield).Value.ToString & "'></input>"
                    Else
                        getTdFieldValue = "<input type=checkbox id='chkdel" & chkCount & "' name='chkdel" & chkCount & "' value='" & oList.goWGRecordSet(nfield).Value.ToString & "' disabled></input>"
                    End If
                End If
            Case "title"
                If oList.gsWGShowType <> "" Then
                    getTdFieldValue = oList.goWGRecordSet(nfield).Value.ToString
                Else
                    ' A non-empty content adds its length, e.g. title Hi with 12 characters of
                    ' content shows Hi[12]; the title is HTML-encoded either way.
                    If Len(oList.goWGRecordSet("content").Value.ToString) = 0 Then
                        sProcDesc = HtmlEncode(oList.goWGRecordSet(nfield).Value.ToString)
                    Else
                        sProcDesc = HtmlEncode(oList.goWGRecordSet(nfield).Value.ToString()) & "[" & Len(oList.goWGRecordSet("content").Value.ToString) & "]"
                    End If
                    sProcName = "" & oList.goWGRecordSet("link").Value.ToString
                    If sProcName <> "" Then
                        ' Absolute http(s) links and root-relative links stay unchanged; anything
                        ' else gets ../ in front, e.g. x.aspx becomes ../x.aspx. The link icon
                        ' comes before the title anchor.
                        If LCase(Left(sProcName, 7)) = "http://" Or LCase(Left(sProcName, 8)) = "https://" Then
                            sProcName = sProcName
                        Else
                            If Left(sProcName, 1) = "/" Then
                                sProcName = sProcName
                            Else
                                sProcName = "../" + sProcName
                            End If
                        End If
                        getTdFieldValue = getTdFieldValue & "<a href=""javascript:openwin800('" & sProcName & "','');"" title=""" & getRes("personal_res", "msPERSONAL_MSG_LINK") & """><img border=0 src='../images/open.gif'></a>" & vbCrLf
                    End If

                    ' The title anchor opens the detail page with the message gguid URL-encoded.
                    getTdFieldValue = getTdFieldValue & "<a href=""javascript:openwin640('message_detail.aspx?guid="
                    getTdFieldValue = getTdFieldValue & Server.UrlEncode(oList.goWGRecordSet("gguid").Value.ToString) & "','');"" title=""" & getRes("personal_res", "msPERSONAL_CLICK") & """>"
                    getTdFieldValue = getTdFieldValue & sProcDesc & "</a>" & vbCrLf
                End If

            Case "createtime"
                getTdFieldValue = FmtTime100(oList.goWGRecordSet(nfield).Value.ToString)
            Case "sender"

                If oList.gsWGShowType <> "" Then
                    getTdFieldValue = getUserValue(oList.goWGRecordSet(nfield).Value.ToString, "uname")
                Else
                    ' The sender cell links to the send page in reply mode for this message,
                    ' labelled with the sender's name and code.
                    getTdFieldValue = "<a href=""javascript:openwin640('message_send.aspx?action=reply&guid="
                    getTdFieldValue = getTdFieldValue & Server.UrlEncode(oList.goWGRecordSet("gguid").Value.ToString) & "','');"" title=""" & getRes("personal_res", "msPERSONAL_BTN_REPLY") & """>"
                    getTdFieldValue = getTdFieldValue & ShowNameCode(oList.goWGRecordSet("fromuname").Value.ToString, oList.goWGRecordSet("fromucd").Value.ToString) & "</a>"
                End If

            Case "receiver"

                If oList.gsWGShowType <> "" Then
                    getTdFieldValue = getUserValue(oList.goWGRecordSet(nfield).Value.ToString, "uname")
                Else
                    ' The receiver cell opens the send page in forward mode and also passes the
                    ' receiver id as r.
                    getTdFieldValue = "<a href=""javascript:openwin640('message_send.aspx?action=forward&guid="
                    getTdFieldValue = getTdFieldValue & Server.UrlEncode(oList.goWGRecordSet("gguid").Value.ToString) & "&r=" & oList.goWGRecordSet("receiver").Value.ToString & "','');"" title=""" & getRes("personal_res", "msPERSONAL_BTN_FORWARD") & """>"
                    getTdFieldValue = getTdFieldValue & ShowNameCode(oList.goWGRecordSet("touname").Value.ToString, oList.goWGRecordSet("toucd").Value.ToString) & "</a>"
                End If

            Case "status"
                If oList.gsWGShowType <> "" Then
                    ' Only "Y" counts as yes; any other status, including empty, shows the "no"
                    ' text or new.gif.
                    If oList.goWGRecordSet(nfield).Value.ToString = "Y" Then
                        getTdFieldValue = getRes("personal_res", "msSTATES_YES")
                    Else
                        getTdFieldValue = getRes("personal_res", "msSTATES_NO")
                    End If
                Else
                    If oList.goWGRecordSet(nfield).Value.ToString = "Y" Then
                        getTdFieldValue = "<img src='../images/ok.gif' alt='" & getRes("personal_res", "msSTATES_YES") & "'>"
                    Else
                        getTdFieldValue = "<img src='../images/new.gif' alt='" & getRes("personal_res", "msSTATES_NO") & "'>"
                    End If
                End If
            Case "attachfiles0"
                ' A non-empty value is shown in brackets, e.g. 2 becomes [2]; an empty one gives
                ' an empty cell.
                If Len(oList.goWGRecordSet(nfield).Value.ToString) = 0 Then
                    getTdFieldValue = ""
                Else
                    getTdFieldValue = "[" & oList.goWGRecordSet(nfield).Value.ToString & "]"
                End If
            Case Else
                getTdFieldValue = ""
        End Select

    End Function
    '******************************************************************************************
    '名称:Function getSendUserTypeListHtmlOptions()
    '功能:取得在发件人类型的html option代码 
    '参数:ovalue:默认选择的项,ocaption:标题,bonlyvalid:是否只显示有效的项目(缺省为False)
    '返回:用参数形成的option代码
    '******************************************************************************************
    Function getSendUserTypeListHtmlOptions(ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        '初始化
        Dim osHTML
        ' Output is a caption option (only when ocaption is non-empty), a separator, then SEND and
        ' RECV; the selected one is wrapped in asterisks. For "RECV" the second option is
        ' selected, and any other value selects none. bonlyvalid is not read.
        osHTML = vbCrLf
        If ocaption <> "" Then osHTML = osHTML & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        osHTML = osHTML & "<OPTION value=''> -------- </OPTION>" & vbCrLf

        Select Case ovalue
            Case "SEND"
                osHTML = osHTML & "<OPTION value='SEND' SELECTED>*" & HtmlEncode(getRes("personal_res", "msP_MSG_SENDER")) & "*</OPTION>" & vbCrLf
                osHTML = osHTML & "<OPTION value='RECV'>" & HtmlEncode(getRes("personal_res", "msP_MSG_RECVER")) & "</OPTION>" & vbCrLf
            Case "RECV"
                osHTML = osHTML & "<OPTION value='SEND'> " & HtmlEncode(getRes("personal_res", "msP_MSG_SENDER")) & "</OPTION>" & vbCrLf
                osHTML = osHTML & "<OPTION value='RECV'SELECTED>*" & HtmlEncode(getRes("personal_res", "msP_MSG_RECVER")) & "*</OPTION>" & vbCrLf
            Case Else
                osHTML = osHTML & "<OPTION value='SEND'> " & HtmlEncode(getRes("personal_res", "msP_MSG_SENDER")) & "</OPTION>" & vbCrLf
                osHTML = osHTML & "<OPTION value='RECV'>" & HtmlEncode(getRes("personal_res", "msP_MSG_RECVER")) & "</OPTION>" & vbCrLf
        End Select

        '返回值
        getSendUserTypeListHtmlOptions = osHTML
    End Function

    Function DeleteMessage(ByVal smguid)
        Dim iCnt, strDeleteSelect, strDeletemsgCount
        Dim strDelSql
        ' The id is quote-doubled here because the same value goes into both the message and
        ' attachment deletes.
        smguid = ("" & smguid).Replace("'", "''")
        strDeleteSelect = "where gguid='" & smguid & "' and (receiver='" & msUGuid & "' or (sender='" & msUGuid & "'and status='N'))"
        strDeletemsgCount = "select count(gguid) from user_message " & strDeleteSelect
        iCnt = getSQLCount2("", strDeletemsgCount)
        ' A zero count, whether from a wrong id or no rights, skips both deletes, so attachments
        ' are removed only together with their message.
        If iCnt > 0 Then
            strDelSql = "delete from user_message " & strDeleteSelect
            ExecuteSQL("", strDelSql)
            '2006-07-10 ----删除附件  begin  
            strDelSql = "delete from prm_files where mainguid='" & smguid & "' and rpttp=" & SqlEncodeUnicode("MESSAGE") & ""
            ExecuteSQL("", strDelSql)
            '2006-07-10 ----删除附件  end
        End If

    End Function

End Class
