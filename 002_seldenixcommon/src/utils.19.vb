Imports System.Web
Imports System.Net.Mail

Partial Public Module utils


    ''' <summary>
    ''' Builds client-side script text and returns it without writing it to the response. The script
    ''' first tries to reload the page that opened the parent frame and close the parent. Failing
    ''' that, it reloads the parent itself. As a last resort it reloads this window's opener and
    ''' closes this window. The catch block swallows any script error.
    ''' </summary>
    Public Function ExpParentRefresh2()
        Dim script_state
        script_state = script_state & "try {" & vbCrLf
        script_state = script_state & "if (window.parent.opener != null) {" & vbCrLf
        script_state = script_state & "window.parent.opener.location.reload();" & vbCrLf
        script_state = script_state & "window.parent.close();}" & vbCrLf
        script_state = script_state & "else if (window.parent != null)" & vbCrLf
        script_state = script_state & "window.parent.location.reload();" & vbCrLf
        script_state = script_state & "else if (window.opener != null) {" & vbCrLf
        script_state = script_state & "window.opener.location.reload();" & vbCrLf
        script_state = script_state & "window.close();}" & vbCrLf
        script_state = script_state & "}" & vbCrLf
        script_state = script_state & "catch(e)" & vbCrLf
        script_state = script_state & "{" & vbCrLf
        script_state = script_state & "//ignore all error" & vbCrLf
        script_state = script_state & "}" & vbCrLf
        ExpParentRefresh2 = script_state
    End Function


    ''' <summary>
    ''' Shared lock object that serializes GetBSID's read-then-write of sys_bsid counters, so two
    ''' requests in this process cannot read the same idcur and hand out the same number.
    ''' </summary>
    Private ReadOnly bsidLock As New Object()

    ''' <summary>
    ''' Returns the next sequential code for one pguid, type and prefix key. It reads the stored
    ''' counter, then increments it or creates it, formats the result with DealBSCODE and cuts it to
    ''' 50 characters.
    ''' </summary>
    Public Function GetBSID(strPguid, strType, strBcode)
        ' The cleaned prefix is used for the select, update and insert alike, so all three address
        ' the same key.
        strBcode = ReplaceStr(strBcode)

        Dim rst, sSQL, sTmp, strCurcode, strOutcode
        Dim dt As Date
        Dim gguid
        sSQL = "select idcur from sys_bsid where pguid=" & SqlEncode(strPguid) & " and BSTP =" & SqlEncodeUnicode(strType) & " and BSCD=" & SqlEncodeUnicode(strBcode) & ""
        SyncLock bsidLock
        sTmp = ""
        ' A non-zero result from OpenDbRst counts as failure: the error text is written and the
        ' response ended, so nothing below runs for this request.
        If Database.OpenDbRst(sTmp, sSQL, rst, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rst.Eof Then
            strCurcode = rst("idcur").Value.ToString()
            ' Late binding turns the stored text into a number before adding, so an idcur of "41"
            ' becomes 42.
            strCurcode = strCurcode + 1

            sSQL = "update sys_bsid set IDCUR = " & strCurcode & ",UPDTIME ="
            dt = Date.Now
            ' UPDTIME receives only the date part of now; the time of day is dropped.
            sSQL = sSQL & SDateTimeEnc(dt.Date) & " where pguid=" & SqlEncode(strPguid) & " and BSTP =" & SqlEncodeUnicode(strType) & " and BSCD=" & SqlEncodeUnicode(strBcode) & ""
            sTmp = ""
            Database.ExecuteSQL(sTmp, sSQL)

        Else
            ' First code for this key: the row starts with idcur 1 and idbase 1, and both
            ' timestamps hold today's date only.
            gguid = GetGGUID()
            sSQL = "insert into sys_bsid(gguid,pguid,bstp,bscd,idcur,crttime,updtime,idbase) values('" & gguid & "'," & SqlEncode(strPguid) & "," & SqlEncodeUnicode(strType) & "," & SqlEncodeUnicode(strBcode) & ",1,"
            dt = Date.Now
            sSQL = sSQL & SDateTimeEnc(dt.Date) & ","
            dt = Date.Now
            sSQL = sSQL & SDateTimeEnc(dt.Date) & ",1)"
            sTmp = ""
            Database.ExecuteSQL(sTmp, sSQL)
            strCurcode = 1
        End If
        End SyncLock

        ' Formatting runs outside the lock because it uses only local values.
        DealBSCODE(strBcode, strCurcode, strOutcode)
        GetBSID = Left(strOutcode, 50)
    End Function
    ''' <summary>
    ''' The result comes back through the ByRef outcode, not the return value. If prefix plus
    ''' counter is shorter than 6 characters, zeros are inserted between them to reach 6. For
    ''' example, "RQ" and 7 give L = "RQ7", and the loop adds three zeros to make "RQ0007".
    ''' Otherwise the two are joined as they are, so "REQ" and 1234 give "REQ1234".
    ''' </summary>
    Public Function DealBSCODE(strBcode, strCurcode, ByRef outcode)
        Dim L, i
        L = strBcode & strCurcode
        If Len(L) >= 6 Then
            outcode = strBcode & strCurcode
            Exit Function
        End If
        outcode = strBcode
        For i = 0 To 6 - Len(L) - 1
            outcode = outcode & "0"
        Next
        outcode = outcode & strCurcode
    End Function

    Public Function GetGGUID()
        ' Uppercase GUID wrapped in braces, used here as the key of newly inserted sys_bsid and
        ' user_message rows.
        GetGGUID = "{" & UCase(System.Guid.NewGuid().ToString()) & "}"
    End Function

    '字段混入码编码
    Public Function DordatraEncode(ByVal sInput)
        ' Encodes through the seldenix.license.encrypt class built with its DES provider option.
        ' Appending "" turns Nothing into an empty string before the call.
        Dim software As seldenix.license.encrypt
        software = New seldenix.license.encrypt(seldenix.license.encrypt.SymmProvEnum.DES)
        DordatraEncode = software.Encrypting(sInput & "")
        software = Nothing
    End Function

    '字段混入码解码
    Public Function DordatraDecode(ByVal sOutput)
        ' Reverses DordatraEncode with the same provider option and the same Nothing handling.
        Dim software As seldenix.license.encrypt
        software = New seldenix.license.encrypt(seldenix.license.encrypt.SymmProvEnum.DES)
        DordatraDecode = software.Decrypting(sOutput & "")
        software = Nothing
    End Function

    Public Function TaskNotify(sPguid, ssFrom, sTo, sTaskTp, sTitle, sContent, sLink)

        Dim stp
        ' The part before the first underscore picks the project setting: "B_X_Y" gives "B", and
        ' "PLAN_X" gives "PLAN".
        stp = Split(sTaskTp, "_")(0)
        Dim bNotify
        bNotify = "Y"

        '首先看新任务的状态是否需要发送消息提示
        If sTaskTp = "R_P_P" Or sTaskTp = "B_P_P" Or sTaskTp = "C_P_P" Or sTaskTp = "P_P_P" Or sTaskTp = "E_P_P" Or sTaskTp = "W_P_P" Then
            bNotify = "Y"
        Else
            ' Prefixes matching no case keep the initial "Y" and are notified. For R, C, B, PLAN
            ' and PTRACE, any project value other than "Y" suppresses the message.
            Select Case UCase(stp)
            Case "R"
                bNotify = getProjValue(sPguid, "reqrnotify")
            Case "C"
                bNotify = getProjValue(sPguid, "chkrnotify")
            Case "B"
                bNotify = getProjValue(sPguid, "bugrnotify")
            Case "P"
                bNotify = "Y"
            Case "W"
                bNotify = "Y"
            Case "PLAN"
                bNotify = getProjValue(sPguid, "plannotify")
            Case "PTRACE"
                bNotify = getProjValue(sPguid, "ptracenotify")
            End Select
        End If

        '满足条件则发送消息
        If bNotify = "Y" Then
            ' When nothing is sent, the function returns its default Nothing; otherwise it returns
            ' the new message's guid.
            TaskNotify = SendSysMessage(ssFrom, sTo, sTaskTp, sTitle, sContent, sLink)

        End If
    End Function

    '发送系统内部消息
    Public Function SendSysMessage(ssFrom, sTo, sMsgTp, sTitle, sContent, sLink)
        '发件人为自己
        Dim sAdmin
        ' An empty sender means the current logged-in user.
        If ssFrom = "" Then
            sAdmin = getLoginInfo("guid")
        Else
            sAdmin = ssFrom
        End If

        Dim sCmd, rc, rcid, t
        sCmd = "insert into user_message (gguid, sender, receiver, msgtp, title, link, content, status, createtime) values ("
        t = Date.Now()

        rcid = GetGGUID()

        sCmd = sCmd & "" & SqlEncode(rcid) & ","         'guid
        sCmd = sCmd & "" & SqlEncode(sAdmin) & ","'发送者guid
        sCmd = sCmd & "" & SqlEncode(sTo) & ","'接收者guid
        sCmd = sCmd & "" & SqlEncodeUnicode(sMsgTp) & ","'消息类型
        ' Title and link are cut to 200 characters; the content is stored at full length.
        sCmd = sCmd & "" & SqlEncodeUnicode(Left(sTitle, 200)) & ","'标题
        sCmd = sCmd & "" & SqlEncodeUnicode(Left(sLink, 200)) & ","'链接
        sCmd = sCmd & "" & SqlEncodeUnicode(sContent) & ","'消息内容
        ' New messages start with read status "N".
        sCmd = sCmd & "" & SqlEncode("N") & ","'阅读状态
        sCmd = sCmd & "" & SDateTimeEnc(t) & ""'创建时间
        sCmd = sCmd & ")"
        rc = ""

        Database.ExecuteSQL(rc, sCmd)

        '如果接收者在线则发送在线消息直接通知
        If Not (getOnlineInfobyUserGuid(sTo) Is Nothing) Then
            NotifyOnlineMsg(sTo, 1)
        Else
            '如果接收者设定为系统内部消息自动转公司email邮件，则自动发送email
            If getUserValue(sTo, "msgautomail") = "Y" Then
                Message2Email("MSG2EMAILAUTO", rcid, "", "")
            End If
        End If

        SendSysMessage = rcid
    End Function

    ' The receivers that the message and comment forms name, comma-separated: a user guid, <> for
    ' every valid user, <pguid> for a project's valid members, [department] for its valid users.
    ' Gives their guids, each followed by a comma.
    Public Function getReceiverGuids(ByVal sNames)
        Dim arrSharer, tmpUser, tmpStr, tmpRef, sSql, objRst
        tmpStr = ""
        ' Appending "" makes Nothing split into a single empty entry. Blank entries fall to the
        ' last branch and add a bare comma.
        For Each tmpUser In Split(sNames & "", ",")
            tmpUser = Trim(tmpUser)
            If tmpUser = "<>" Then
                arrSharer = getUserList()
                For Each tmpRef In arrSharer
                    ' Only user-list rows whose fourth column is "Y" contribute their first
                    ' column.
                    If Not IsDBNull(tmpRef) And tmpRef(3) = "Y" Then tmpStr = tmpStr & tmpRef(0) & ","
                Next
            ElseIf Mid(tmpUser, 1, 1) = "<" Then
                ' Both angle brackets are stripped before the value goes to getPMemList. Member
                ' rows whose second column is "Y" contribute their first column.
                arrSharer = getPMemList(Replace(Replace(tmpUser, "<", ""), ">", ""))
                For Each tmpRef In arrSharer
                    If Not IsDBNull(tmpRef) And tmpRef(1) = "Y" Then tmpStr = tmpStr & tmpRef(0) & ","
                Next
            ElseIf Mid(tmpUser, 1, 1) = "[" Then
                ' Square brackets are stripped to leave the department name, and only users marked
                ' isvalid 'Y' are selected.
                sSql = "SELECT gguid FROM sys_user WHERE isvalid ='Y' AND department=" & SqlEncode(Replace(Replace(tmpUser, "[", ""), "]", ""))
                If Database.OpenDbRst("", sSql, objRst, False) <> 0 Then
                    HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
                    HttpContext.Current.Response.End()
                End If
                ' EOF and BOF both true means the query returned no rows.
                If Not (objRst.eof And objRst.bof) Then
                    objRst.movefirst
                    While Not objRst.eof
                        tmpStr = tmpStr & objRst.fields("gguid").value.ToString & ","
                        objRst.movenext
                    End While
                End If
            Else
                ' Any other entry is copied verbatim as a guid. Duplicates are not removed, so
                ' "u1,<>" can list u1 twice.
                tmpStr = tmpStr & tmpUser & ","
            End If
        Next
        getReceiverGuids = tmpStr
    End Function

End Module
