' Keeps per-session online records, row edit locks and project rows in application-wide storage
' reached through getAppInfo, setAppInfo and removeAppInfo, each entry keyed by a category
' constant plus a key. getOnlineInfo builds a session's online array from the login info the first
' time it is needed; the getters, setters and message counters then read or rewrite that stored
' array by index. A lock maps a table and key pair to the session id that placed it, so
' getLockUser can join it to that session's online record to get a display name. Project rows are
' loaded from sys_project on a miss, and the full project list is cached once under an empty key.
Imports System.Web.HttpContext
Imports System
Imports System.Security.Cryptography
Imports System.Data.OleDb

Partial Public Module utils

#Region "online functions"

    '-------------------------------------------------------------
    ' appinfo(ONLINE,datakey) = array(
    '   (0) = sessionid.
    '   (1) = useraccount,
    '   (2) = ucd,
    '   (3) = uname,
    '   (4) = ip,
    '   (5) = msgcount [0..]
    '   (6) = logtime
    '   (7) = lastvisittime
    ' )
    ''' <summary>
    ''' Builds the online array on first use in a session and caches it under the session id.
    ''' LoadOnlineInfo raises error 5 when there is no login guid, so call this only after login.
    ''' </summary>
    Public Function getOnlineInfo()
        Dim sessionid = Current.Session.SessionID
        Dim sresult = getAppInfo(CC_ONLINE, sessionid)
        If sresult Is Nothing Then
            sresult = LoadOnlineInfo()
            ' Storing the new array here lets later setOnlineValue and NotifyOnlineMsg calls
            ' update the same record instead of rebuilding it.
            setAppInfo(CC_ONLINE, sessionid, sresult)
        End If
        getOnlineInfo = sresult
    End Function
    Public Function getOnlineValue(ByVal scode)
        Dim result, arrinfo, sessionid, sidx
        sessionid = Current.Session.SessionID
        Dim arrOnline = getOnlineInfo()
        ' A comma-separated string is also accepted and split, so both stored forms are indexed
        ' the same way; an index past the end raises an error.
        If IsArray(arrOnline) Then
            arrinfo = arrOnline
        Else
            arrinfo = Split(arrOnline, ",")
        End If
        sidx = OnlineCodeToIndex(scode)
        result = arrinfo(sidx)
        getOnlineValue = result
    End Function
    Public Function OnlineCodeToIndex(ByVal scode)
        Dim sr
        ' Codes must be numeric: "5" gives 5, while a name such as "uname" fails in CLng.
        sr = CLng(scode)
        OnlineCodeToIndex = sr
    End Function
    Public Function setOnlineValue(ByVal scode, ByVal svalue)
        Dim sessionid = Current.Session.SessionID
        Dim arrinfo = getOnlineInfo()
        Dim sidx = OnlineCodeToIndex(scode)
        ' getOnlineInfo returns an array here, so the slot is changed in place and then written
        ' back under the same session id.
        arrinfo(sidx) = svalue
        setAppInfo(CC_ONLINE, sessionid, arrinfo)
    End Function
    Public Function refreshOnlineMsgCount()
        Dim sql, miret, sret, rst
        ' Counts only the logged-in user's messages with status 'N' and stores the count as a
        ' string in slot 5. NotifyOnlineMsg later adds to it numerically.
        sql = "select count(*) from user_message where receiver=" & SqlEncode(getLoginInfo("guid"))
        sql = sql & " and status = 'N'"
        Dim scon As String = ""
        Database.OpenDbRst(scon, sql, rst, False)
        sret = rst.Fields(0).Value.ToString()
        rst = Nothing
        setOnlineValue(5, sret)
        refreshOnlineMsgCount = miret
    End Function

    Public Function LoadOnlineInfo()
        If getLoginInfo("guid") = "" Then
            Err.Raise(5, "Promise.Lib.utils_lib.aspx", "LoadOnlineInfo:getLoginInfo('guid') is empty ,can not load onlineinfo!!!!! line 874!")
        End If


        Dim nmsgcount, sql, sessionid, miret
        sql = "select count(*) from user_message where receiver=" & SqlEncode(getLoginInfo("guid")) & " and status = 'N'"
        nmsgcount = Database.getSQLCount2("", sql)
        sessionid = Current.Session.SessionID
        ' The array has eleven slots: 0 to 7 follow the layout comment, and 8 to 10 start as empty
        ' strings. Slot 7 is set to the load time.
        miret = New Object() {sessionid, getLoginInfo("guid"), _
                      getLoginInfo("ucd"), getLoginInfo("uname"), _
                      Current.Request.ServerVariables("REMOTE_ADDR"), nmsgcount, _
                      getLoginInfo("logtime"), Date.Now, "", "", ""}
        LoadOnlineInfo = miret
    End Function
    Public Function getOnlineList()
        Dim arrList
        ' getAppInfoList is split on commas into the session ids of stored online records. Entries
        ' that no longer hold an array are skipped by the IsArray checks in the callers.
        arrList = Split(getAppInfoList(CC_ONLINE), ",")
        getOnlineList = arrList
    End Function
    Public Function resetOnlineList()
        Dim sessionid = Current.Session.SessionID
        ' Only this session's record is dropped; the next getOnlineInfo call rebuilds it from the
        ' current login info.
        removeAppInfo(CC_ONLINE, sessionid)
    End Function

    '通知指定用户有消息.
    Public Function NotifyOnlineMsg(ByVal suser, ByVal msgcount)
        Dim nCounter, sKey, arrInfo, arrList, sMsgCount
        nCounter = 0
        arrList = getOnlineList()
        ' One user can have several sessions, and each matching one is bumped. With counts 1 and
        ' "x" and msgcount 2, they become 3 and 2, and the result is 2.
        For Each sKey In arrList
            arrInfo = getAppInfo(CC_ONLINE, sKey)
            If IsArray(arrInfo) Then
                If arrInfo(1) = suser Then
                    sMsgCount = arrInfo(5)
                    If Not IsNumeric(sMsgCount) Then sMsgCount = 0
                    sMsgCount = sMsgCount + msgcount
                    arrInfo(5) = sMsgCount
                    setAppInfo(CC_ONLINE, sKey, arrInfo)
                    nCounter = nCounter + 1
                End If
            End If
        Next
        NotifyOnlineMsg = nCounter
    End Function
    Public Function getOnlineInfobyUserGuid(ByVal suser)
        Dim sKey, sresult, arrInfo, arrList
        sresult = Nothing
        arrList = getOnlineList()
        ' Returns the first session found for the user, in list order, or Nothing when none
        ' matches.
        For Each sKey In arrList
            arrInfo = getAppInfo(CC_ONLINE, sKey)
            If IsArray(arrInfo) Then
                If arrInfo(1) = suser Then
                    sresult = arrInfo
                    Exit For
                End If
            End If
        Next
        getOnlineInfobyUserGuid = sresult
    End Function
    Public Function getOnlineRefreshHtml(ByVal sfile)
        Dim sresult
        ' Emits a hidden iframe that reloads sfile every msg_interval seconds. For example, a
        ' setting of 30 gives setTimeout(..., 30000).
        sresult = vbCrLf & "<IFRAME id='refreshframe' name='refreshframe' width='0' height='0'  src='blank.aspx'></IFRAME>" & vbCrLf
        sresult = sresult & "<script language='jscript'>" & vbCrLf
        sresult = sresult & "function doRefresh(){" & vbCrLf
        sresult = sresult & "self.refreshframe.location='" & sfile & "';" & vbCrLf
        sresult = sresult & "setTimeout('doRefresh()'," & getConfigInfo("msg_interval") * 1000 & ");" & vbCrLf
        sresult = sresult & "}" & vbCrLf
        sresult = sresult & "doRefresh();" & vbCrLf
        sresult = sresult & "</script>" & vbCrLf
        getOnlineRefreshHtml = sresult
    End Function
    '---------------------------------------------------------------
    ' appinfo(LOCK,datakey) = sessionid.
    ' appinfo(ONLINE,usersession) = userinfo by array.
    ''' <summary>
    ''' Returns True only when this call placed the lock. It returns False whenever any session
    ''' holds the lock, including the caller's own session.
    ''' </summary>
    Public Function DataLock(ByVal stable, ByVal spk)
        DataLock = True
        ' Test and set happen under one monitor, so two DataLock calls in this process cannot both
        ' place the same lock. TestLock and DataUnLock do not take this monitor.
        SyncLock dataLockSync
            If TestLock(stable, spk) Then
                DataLock = False
            Else
                setAppInfo(CC_LOCK, makeKey(stable, spk), Current.Session.SessionID)
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Module members are shared, so this single object serialises lock placement across all
    ''' sessions.
    ''' </summary>
    Private ReadOnly dataLockSync As New Object()
    Public Function TestLock(ByVal stable, ByVal spk)
        ' Any stored value counts as locked; which session holds it is not checked.
        TestLock = Not getAppInfo(CC_LOCK, makeKey(stable, spk)) Is Nothing
    End Function
    Public Function getLockUser(ByVal stable, ByVal spk)
        Dim miret, sessionid, arrLockinfo
        miret = ""
        sessionid = getAppInfo(CC_LOCK, makeKey(stable, spk))
        If Not sessionid Is Nothing Then
            arrLockinfo = getAppInfo(CC_ONLINE, sessionid)
            If IsArray(arrLockinfo) Then
                ' Gives text such as "name(ip)", built from slots 3 and 4. The result is empty
                ' when there is no lock or the holder's online record is gone.
                miret = arrLockinfo(3) & "(" & arrLockinfo(4) & ")"
            End If
        End If
        getLockUser = miret
    End Function
    Public Function DataUnLock(ByVal stable, ByVal spk)
        DataUnLock = True
        ' The stored session id is not compared, so any session can release the lock. False only
        ' means nothing was locked.
        If Not TestLock(stable, spk) Then
            DataUnLock = False
        Else
            removeAppInfo(CC_LOCK, makeKey(stable, spk))
        End If
    End Function

#End Region

#Region "Project functions"

    '-------------------------------------------------------------
    ' appinfo(PROJINFO,pguid) = array by project row data.
    ''' <summary>
    ''' A miss is not stored here. An unknown pguid gives Nothing and is queried again on every
    ''' call.
    ''' </summary>
    Public Function getProjInfo(ByVal pguid)
        Dim sresult = getAppInfo(CC_PROJINFO, pguid)
        If sresult Is Nothing Then
            sresult = LoadProjInfo(pguid)
        End If
        getProjInfo = sresult
    End Function
    ' scode must be below string.
    '   g_user
    '   g_manager
    '   g_developer
    '   g_confirmer
    '   g_tester
    '     g - group
    Public Function getProjValue(ByVal pguid, ByVal scode)
        Dim result, iidx

        ' `& ""` treats Nothing as empty. Only the three notify codes fall back to configuration
        ' defaults; other empty codes stay empty.
        getProjValue = getProjValue2(pguid, scode)
        result = getProjValue
        If result & "" = "" Then
            Select Case scode
                Case "reqrnotify"
                    getProjValue = getConfigInfo("prj_reqrnotify")
                Case "chkrnotify"
                    getProjValue = getConfigInfo("prj_chkrnotify")
                Case "bugrnotify"
                    getProjValue = getConfigInfo("prj_bugrnotify")
            End Select
        End If
    End Function
    Public Function getProjValue2(ByVal pguid, ByVal scode)
        Dim arrinfo, mycode
        arrinfo = getProjInfo(pguid)
        ' CodeToIndex maps the code to a column position; -1 marks an unknown code, which gives ""
        ' even when the row exists.
        mycode = CodeToIndex(CC_PROJINFO, pguid, scode)
        If mycode = -1 Then
            getProjValue2 = ""
        Else
            If arrinfo Is Nothing Then
                getProjValue2 = ""
            Else
                getProjValue2 = arrinfo(mycode)
            End If
        End If
    End Function
    Public Function LoadProjInfo(ByVal pguid)
        Dim sql, rst, sresult
        sql = "select * from sys_project where gguid=" & SqlEncode(pguid)
        Database.OpenDbRst("", sql, rst, False)
        ' A missing project gives Nothing, which getProjInfo does not store, so the query repeats
        ' on the next call.
        If rst.Eof Then
            sresult = Nothing
        Else
            sresult = RowSaveToApp(CC_PROJINFO, pguid, rst)
        End If
        rst = Nothing
        LoadProjInfo = sresult
    End Function
    '以Array返回所有项目的列表.
    ' appinfo(PROJLIST,) = array by project row data.
    Public Function getProjList()
        ' The list is cached under an empty key and is reused until that entry is removed.
        Dim sresult = getAppInfo(CC_PROJLIST, "")
        If sresult Is Nothing Then
            sresult = LoadProjList()
            setAppInfo(CC_PROJLIST, "", sresult)
        End If
        getProjList = sresult
    End Function
    '返回所有项目的列表.
    ' ovalue = 默认被选择的项目guid,必须做SqlEncode,可以为空，多个用逗号分隔.
    ' ocaption = 第一个空item显示的项目名,必须做HtmlEncode,为空表示不允许空选择.
    Public Function getProjListHtmlOptions(ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        Dim miret, rowx, sresult
        sresult = vbCrLf
        If ocaption <> "" Then
            sresult = sresult & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        For Each rowx In getProjList()
            ' With bonlyvalid set, only rows whose column 6 is "Y" are listed; column 0 gives the
            ' value and column 2 the caption.
            If (Not bonlyvalid) Or (bonlyvalid And (rowx(6) = "Y")) Then
                ' Wrapping both sides in commas makes the match exact. For "a1,b2", the string
                ' ",a1,b2," contains ",a1," but not ",a12,". Selected items are shown between
                ' asterisks.
                If InStr("," & ovalue & ",", "," & rowx(0) & ",") > 0 Then
                    sresult = sresult & "<OPTION value='" & HtmlEncode(rowx(0)) & "' SELECTED>*" & HtmlEncode(rowx(2)) & "*</OPTION>" & vbCrLf
                Else
                    sresult = sresult & "<OPTION value='" & HtmlEncode(rowx(0)) & "'>" & HtmlEncode(rowx(2)) & "</OPTION>" & vbCrLf
                End If
            End If
        Next
        getProjListHtmlOptions = sresult
    End Function

#End Region

#Region "New user create functions"
    Public Function resetPermInfo(ByVal uguid, ByVal pguid)
        Dim arruser
        ' An empty uguid means the logged-in user, taken from login info "gguid"; only that user
        ' and project pair is removed.
        If uguid = "" Then
            arruser = getLoginInfo("gguid")
        Else
            arruser = uguid
        End If
        removeAppInfo(CC_PERM, makeKey(arruser, pguid))
    End Function

    Public Function resetUserPermInfo(ByVal uguid)
        ' Passes a combined category and user key to clearAppInfo, rather than removing one user
        ' and project pair as resetPermInfo does.
        clearAppInfo(makeKey(CC_PERM, uguid))
    End Function

#End Region

End Module
