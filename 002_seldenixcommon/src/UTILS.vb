' Shared helpers for a web application: constants naming log types, cache categories and log
' levels, plus wrappers over ASP.NET Application and Session state that store each value under a
' "category_code" key built by makeKey. The category functions put a cache in front of the
' database: they look a key up with getAppInfo, treat Nothing as a miss, and call a loader on a
' miss. Several readers swallow errors with On Error Resume Next or an empty Catch and fall back
' to defaults, so callers get a value instead of an exception.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Drawing.Imaging
Imports Microsoft.Win32
Imports seldenix.license
Imports System.Data.SqlClient

Partial Public Module utils

    Public Const gcConfigPath As String = "\..\promise.xml"

    ''' <summary>
    ''' The space character appears twice, once as the first character and again at the start of the
    ''' punctuation run, and a tab sits between the digits and the lowercase letters.
    ''' </summary>
    Public Const CharSet As String = " 0123456789" + vbTab + "abcdefghijklmnopqrstuvwxyz" + "ABCDEFGHIJKLMNOPQRSTUVWXYZ" + " `~!@#$%^&*()_+|-=\{}[]<>?,./"

    '日志分类
    Public Const LOGTP_LOGIN As String = "LOGIN"
    Public Const LOGTP_LOGOUT As String = "LOGOUT"
    Public Const LOGTP_NTLOGIN As String = "NTLOGIN"
    Public Const LOGTP_FINDPWD As String = "FINDPWD"
    Public Const LOGTP_TASK As String = "TASK"
    Public Const LOGTP_REQR As String = "REQR"
    Public Const LOGTP_CHKR As String = "CHKR"
    Public Const LOGTP_UPLOAD As String = "UPLOAD"
    Public Const LOGTP_BUGR As String = "BUGR"
    Public Const LOGTP_PERSONAL As String = "PERSONAL"
    Public Const LOGTP_SYSUSER As String = "USERMANAGE"
    Public Const LOGTP_LOGMANAGE As String = "LOGMANAGE"
    Public Const LOGTP_SYSSETTING As String = "SYSETTING"
    Public Const LOGTP_PROJMANAGE As String = "PROJMANAGE"
    Public Const LOGTP_VERMANAGE As String = "VERMANAGE"
    Public Const LOGTP_MODMANAGE As String = "MODMANAGE"
    Public Const LOGTP_PCOMM As String = "PCOMM"
    Public Const LOGTP_CRMMANAGE As String = "CRMMANAGE"
    Public Const LOGTP_DRPT As String = "DRPT"


    Public Const C_COMMA As String = ","

    ''' <summary>
    ''' These values are passed as the scate argument to the App and Session helpers, so CC_CATE
    ''' with code "A1" is stored under the key "CATEGORY_A1".
    ''' </summary>
    Public Const CC_ONLINE As String = "ONLINE"
    Public Const CC_LOGININFO As String = "LOGININFO"
    Public Const CC_PERM As String = "PERM"
    Public Const CC_CONFIG As String = "CONFIG"
    Public Const CC_COLL As String = "COLLECTION"   '收藏缓存
    Public Const CC_CATE As String = "CATEGORY"
    Public Const CC_MAILTEMPLATE As String = "MAILTEMPLATE"
    Public Const CC_PROJINFO As String = "PROJINFO"
    Public Const CC_PROJLIST As String = "PROJLIST"  '所有项目ID，需要时可以从缓存构造
    Public Const CC_PROJVER As String = "PROJVER"    '项目下的所有版本ID


    Public Const CC_PVERLIST As String = "PVERLIST"
    Public Const CC_PROJMOD As String = "PROJMOD"    '项目下的所有模块ID
    Public Const CC_PMODTREE As String = "PMODTREE"
    Public Const CC_PROJMEM As String = "PROJMEM"    '项目下的所有成员ID
    Public Const CC_PMEMLIST As String = "PMEMLIST"
    Public Const CC_USERINFO As String = "USERINFO"
    Public Const CC_USERLIST As String = "USERLIST"
    Public Const CC_UPROJLIST As String = "UPROJLIST"
    Public Const CC_LOCK As String = "LOCK"
    Public Const CC_REGISTER As String = "REGISTER"
    Public Const CC_CALENDAR As String = "CALENDAR"
    Public Const CC_PROJTASK As String = "PROJTASK"
    Public Const CC_PTASKTREE As String = "PTASKTREE"

    ''' <summary>
    ''' clearAppInfo matches a bare prefix with no underscore, so clearing WORKCATE also removes
    ''' WORKCATELIST keys; TECHLEVEL and HEADSHIP behave the same way with their LIST forms.
    ''' </summary>
    Public Const CC_WORKCATE As String = "WORKCATE"
    Public Const CC_WORKCATELIST As String = "WORKCATELIST"
    Public Const CC_WORKCOST As String = "WORKCOST"
    Public Const CC_TECHLEVEL As String = "TECHLEVEL"
    Public Const CC_TECHLEVELLIST As String = "TECHLEVELLIST"
    Public Const CC_HEADSHIP As String = "HEADSHIP"
    Public Const CC_HEADSHIPLIST As String = "HEADSHIPLIST"

    Public Const CC_RESOURCE As String = "RES"

    Public Const CC_PROJUDFLIST As String = "PROJUDFLIST"
    Public Const CC_SYSFUNC As String = "SYSFUNC"
    Public Const CC_PROJFUNC As String = "PROJFUNC"
    Public Const CC_MENUTREE As String = "MENUTREE"
    Public Const CC_MENU As String = "SYSMENU"

    '日志级别
    Public Const C_LOG0 As Integer = 0
    Public Const C_LOG1 As Integer = 1
    Public Const C_LOG2 As Integer = 2
    Public Const C_LOG3 As Integer = 3

    '属性信息
    Public Function PageRecCount()
        ' rt starts at 0, so the login setting is always read. A value of "25" gives 25 and "abc"
        ' gives 10. If getLoginInfo raises an error, Resume Next skips the assignment, rt stays at
        ' 0 (which is numeric) and the result is 0.
        Dim rt As Object = 0
        On Error Resume Next
        If rt = 0 Then
            rt = getLoginInfo("pagereccount")
            If Not IsNumeric(rt) Then
                rt = 10
            End If
        End If
        If Not IsNumeric(rt) Then
            PageRecCount = 10
        Else
            PageRecCount = CLng(rt)
        End If
        On Error GoTo 0
    End Function

    Public Function gLang()
        ' vt is new on every call, so getLang is always called; an error in it is swallowed and
        ' leaves vt unset.
        On Error Resume Next
        Dim vt As Object
        If vt & "" = "" Then
            vt = getLang()
        End If
        gLang = vt
    End Function

    Public Function gLangCode()
        Dim vt As Object, rt As Object
        vt = gLang()
        ' The code is taken from the text after the first "_", so "xx_936" gives "936". With no
        ' "_" present, InStr returns 0 and Mid keeps the whole string.
        vt = Mid(vt, InStr(1, vt, "_") + 1)
        Select Case vt
            Case "932"
            Case "936"
            Case "1250"
            Case "950"
            ' Only the four listed codes pass through unchanged; any other text, including an
            ' empty string, becomes "1250".
            Case Else
                vt = "1250"
        End Select
        rt = vt
        gLangCode = rt
    End Function

    Public Function getDbType()
        On Error Resume Next
        Dim vt As Object
        ' vt is always empty here, so the registry is read on every call.
        If vt = "" Then
            vt = getRegInfo("DbType") & ""
            ' The match is exact, so only "SQL SERVER" maps to SQLSERVER; a missing or different
            ' registry value yields ACCESS.
            If vt = "SQL SERVER" Then
                vt = "SQLSERVER"
            Else
                vt = "ACCESS"
            End If
        End If
        getDbType = vt
    End Function

    '应用信息
    Public Function setAppInfo(ByVal scate, ByVal scode, ByVal svalue)
        HttpContext.Current.Application.Contents.Item(makeKey(scate, scode)) = svalue
        setAppInfo = True
    End Function
    Public Function getAppInfo(ByVal scate, ByVal scode)
        ' A missing key returns Nothing, and the cache functions below use that Nothing to detect
        ' a miss.
        getAppInfo = HttpContext.Current.Application.Contents.Get(makeKey(scate, scode))
    End Function
    Public Function removeAppInfo(ByVal scate, ByVal scode)
        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application.Contents.Remove(makeKey(scate, scode))
        HttpContext.Current.Application.UnLock()
        removeAppInfo = True
    End Function
    Public Function existAppInfo(ByVal scate, ByVal scode)
        ' A key whose stored value is Nothing also counts as absent.
        existAppInfo = Not HttpContext.Current.Application.Contents.Item(makeKey(scate, scode)) Is Nothing
    End Function
    Public Function clearAppInfo(ByVal scate)
        Dim i, total, curkey
        HttpContext.Current.Application.Lock()
        With HttpContext.Current.Application
            total = .Contents.Count
            ' The loop walks backwards so that removing a key does not shift the indexes still to
            ' be visited; the lock is held for the whole sweep.
            For i = total - 1 To 0 Step -1
                curkey = .Contents.AllKeys(i)
                If Left(curkey, Len(scate)) = scate Then
                    .Contents.Remove(curkey)
                End If
            Next
        End With
        HttpContext.Current.Application.UnLock()
    End Function
    Public Function getAppInfoList(ByVal scate)
        Dim i, curkey, rs
        rs = ""
        HttpContext.Current.Application.Lock()
        With HttpContext.Current.Application
            For i = 1 To .Contents.Count
                curkey = .Contents.Keys.Get(i - 1)
                ' Only keys of the form "scate_" are matched, so keys PROJVER_12 and PROJVER_15
                ' with scate PROJVER give "12,15". An empty string means no key matched.
                If Left(curkey, Len(scate) + 1) = scate & "_" Then
                    If rs <> "" Then
                        rs = rs & C_COMMA
                    End If
                    rs = rs & Mid(curkey, Len(scate) + 2)
                End If
            Next
        End With
        HttpContext.Current.Application.UnLock()
        getAppInfoList = rs
    End Function
    Public Function makeKey(ByVal scate, ByVal scode)
        ' When scate itself contains "_", as in the cgroup_cateparent keys below, the key gains a
        ' third part, for example "G_P_C".
        makeKey = scate & "_" & scode
    End Function

    '会话信息
    Public Function setSessionInfo(ByVal scate, ByVal scode, ByVal svalue)
        HttpContext.Current.Session.Contents.Item(makeKey(scate, scode)) = svalue
        setSessionInfo = True
    End Function
    Public Function getSessionInfo(ByVal scate, ByVal scode)
        Dim rt
        rt = ""
        ' An error reading the session, such as no session being available, is swallowed and
        ' leaves rt as "".
        Try
            rt = HttpContext.Current.Session.Contents.Item(makeKey(scate, scode))
        Catch ex As Exception
        End Try
        If rt & "" = "" Then
            ' And binds tighter than Or, so the test is USERLOGIN with guid or logtime, or
            ' USERLANG with lang; only these three values fall back to a cookie.
            If scate & "" = "USERLOGIN" And (scode & "" = "guid" Or scode & "" = "logtime") _
                Or scate & "" = "USERLANG" And scode & "" = "lang" Then
                Dim ck As HttpCookie = HttpContext.Current.Request.Cookies.Item(scate & "")
                If Not ck Is Nothing Then rt = ck(scode & "")
                ' The cookie value is copied into the session even when it is empty, so later
                ' reads do not need the cookie for a non-empty value.
                setSessionInfo(scate, scode, rt)
            End If
        End If
        getSessionInfo = rt
    End Function
    Public Function removeSessionInfo(ByVal scate, ByVal scode)
        HttpContext.Current.Session.Contents.Remove(makeKey(scate, scode))
        removeSessionInfo = True
    End Function
    Public Function existSessionInfo(ByVal scate, ByVal scode)
        existSessionInfo = Not HttpContext.Current.Session.Contents.Item(makeKey(scate, scode)) Is Nothing
    End Function
    Public Function clearSessionInfo(ByVal scate)
        Dim i, total, curkey
        With HttpContext.Current.Session
            total = .Contents.Count
            For i = total - 1 To 0 Step -1
                curkey = .Contents.Keys(i)
                If Left(curkey, Len(scate)) = scate Then
                    .Contents.Remove(curkey)
                End If
            Next
        End With
    End Function
    Public Function getSessionInfoList(ByVal scate)
        Dim i, curkey, rs
        rs = ""
        With HttpContext.Current.Session
            For i = 1 To .Contents.Count
                curkey = .Contents.Keys(i - 1)
                ' Unlike getAppInfoList, the prefix is matched without the underscore, while Mid
                ' still drops scate plus one character. USERLOGIN_guid gives "guid", and a key
                ' that only shares a longer prefix is also listed, with its first characters cut
                ' off.
                If Left(curkey, Len(scate)) = scate Then
                    If rs <> "" Then
                        rs = rs & C_COMMA
                    End If
                    rs = rs & Mid(curkey, Len(scate) + 2)
                End If
            Next
        End With
        getSessionInfoList = rs
    End Function


    '项目类别、项目、项目成员
    Public Function getCateInfo(ByVal scate)
        Dim v
        v = getAppInfo(CC_CATE, scate)
        ' The loaded value is stored even if it is Nothing, and a stored Nothing reads back as a
        ' miss, so the load repeats on the next call.
        If v Is Nothing Then
            v = LoadCateInfo(scate)
            setAppInfo(CC_CATE, scate, v)
        End If
        getCateInfo = v
    End Function
    Public Function getCateTreeInfoList(ByVal cgroup, ByVal cateparent, ByVal catecode)
        Dim v
        v = getAppInfo(cgroup & "_" & cateparent, catecode)
        ' Unlike getCateInfo, this method does not call setAppInfo on a miss; it returns whatever
        ' LoadCateTreeInfoList gives.
        If v Is Nothing Then
            v = LoadCateTreeInfoList(cgroup, cateparent, catecode)
        End If
        getCateTreeInfoList = v
    End Function
    Public Function getCateTreeInfoValue(ByVal cgroup, ByVal cateparent, ByVal catecode, ByVal scode)
        Dim v, idx
        v = getCateTreeInfoList(cgroup, cateparent, catecode)
        ' The list is fetched before the index is looked up. An index of -1 or a missing list both
        ' give an empty string rather than an error.
        idx = CodeToIndex(cgroup & "_" & cateparent, catecode, scode)
        If idx = -1 Then
            getCateTreeInfoValue = ""
        ElseIf v Is Nothing Then
            getCateTreeInfoValue = ""
        Else
            getCateTreeInfoValue = v(idx)
        End If
    End Function
    Public Function getCateTreeList(ByVal cgroup, ByVal cateparent)
        Dim v
        v = getAppInfo(cgroup, cateparent)
        If v Is Nothing Then
            v = LoadCateTreeList(cgroup, cateparent)
            ' Only a result that is not Nothing is cached, so a category with no tree is looked up
            ' in the database again on every call.
            If Not v Is Nothing Then
                setAppInfo(cgroup, cateparent, v)
            End If
        End If
        getCateTreeList = v
    End Function

    Public Function LoadCateTreeInfoList(ByVal cgroup, ByVal cateparent, ByVal catecode)
        Dim rs, v
        ' Each value passes through SqlEncodeUnicode before it is joined into the query, and rows
        ' come back in sortid order.
        v = "select catecode,rescode,sortid,wcunit,isworktime,isrest,isvalid,tasktypegroup from sys_catetree " & _
            " where cgroup=" & SqlEncodeUnicode(cgroup) & _
            " and cateparent=" & SqlEncodeUnicode(cateparent) & _
            " and catecode=" & SqlEncodeUnicode(catecode) & " order by sortid"
        Database.OpenDbRst("", v, rs, False)
        ' An empty result returns Nothing, which getCateTreeInfoValue turns into an empty string.
        If rs.Eof Then
            LoadCateTreeInfoList = Nothing
        Else
            ' The rows are passed to RowSaveToApp with the same cgroup_cateparent category and
            ' catecode that getCateTreeInfoList uses for its lookup.
            LoadCateTreeInfoList = RowSaveToApp(cgroup & "_" & cateparent, catecode, rs)
        End If
        rs = Nothing
    End Function

End Module
