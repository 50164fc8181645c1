' Builds HTML option lists of users for a project and reads project members and user records from
' the database, with users held in an application cache. getUserInfo and getUserList check the
' cache first and fall back to loaders that query sys_user. User settings are found by code
' through CodeToIndex into a cached row, and some blank or zero values are replaced by
' configuration defaults. LoadPMemList reads member rows, and resetPMemList drops the cached
' member list.
Option Strict Off
Option Explicit On

Imports seldenix.common.Database

Imports System.Drawing

Partial Public Module utils

#Region "getPMemListHTMLOptions2"
    ''' <summary>
    ''' Walks the full user list. The project admin ("padmin"), "tadmin" and ovalue are always
    ''' listed. Other users are listed only when they appear in the member list, and when bonlyvalid
    ''' is set only if their isvalid is "Y" in any case. The selected entry is wrapped in asterisks.
    ''' A user listed twice in members gets two options.
    ''' </summary>
    Public Function getPMemListHTMLOptions2(pguid, ovalue, ocaption, bonlyvalid, onlydefault)
        Dim rstr, users, user, members, member, userId
        rstr = "" & vbCrLf
        If ocaption <> "" Then rstr = rstr & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        rstr = rstr & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        members = getPMemList(pguid)
        users = getUserList()
        ' With onlydefault set, the full list is still built when ovalue is the project admin.
        ' Otherwise only ovalue's own option is emitted.
        If (Not onlydefault) Or (getProjValue(pguid, "padmin") = ovalue) Then
            For Each user In users
                userId = user(0)
                If (getProjValue(pguid, "padmin") = userId) Or (getProjValue(pguid, "tadmin") = userId) Or (ovalue = userId) Then
                    If ovalue = userId Then
                        rstr = rstr & "<OPTION value='" & HtmlEncode(userId) & "' SELECTED>*" & HtmlEncode(user(1)) & "(" & HtmlEncode(user(2)) & ")*</OPTION>" & vbCrLf
                    Else
                        rstr = rstr & "<OPTION value='" & HtmlEncode(userId) & "'>" & HtmlEncode(user(1)) & "(" & HtmlEncode(user(2)) & ")</OPTION>" & vbCrLf
                    End If
                Else
                    For Each member In members
                        If member(0) = userId Then
                            ' The ovalue user is kept even when invalid, so the current selection
                            ' still shows.
                            If (Not bonlyvalid) Or (bonlyvalid And UCase(member(1)) = "Y") Or (ovalue = userId) Then
                                If ovalue = userId Then
                                    rstr = rstr & "<OPTION value='" & HtmlEncode(userId) & "' SELECTED>*" & HtmlEncode(user(1)) & "(" & HtmlEncode(user(2)) & ")*</OPTION>" & vbCrLf
                                Else
                                    rstr = rstr & "<OPTION value='" & HtmlEncode(userId) & "'>" & HtmlEncode(user(1)) & "(" & HtmlEncode(user(2)) & ")</OPTION>" & vbCrLf
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Else
            For Each user In users
                userId = user(0)
                If userId = ovalue Then
                    rstr = rstr & "<OPTION value='" & HtmlEncode(userId) & "' selected>" & HtmlEncode(user(1)) & "(" & HtmlEncode(user(2)) & ")</OPTION>" & vbCrLf
                    ' Only the first matching user is emitted. If ovalue matches no user, only the
                    ' caption and separator lines remain.
                    Exit For
                End If
            Next
        End If
        getPMemListHTMLOptions2 = rstr
    End Function
#End Region

#Region "pmember"

    ''' <summary>
    ''' Returns an array of two-element string arrays holding uguid and isvalid.
    ''' </summary>
    Public Function LoadPMemList(ByVal pguid)
        Dim fields(1), r(), rst, i
        'each row: (uguid, isvalid)
        Dim str
        Dim sqlGuid = Replace(pguid & "", "'", "''")
        ' Checks whether the project admin is already a member. If not, the union adds the admin's
        ' row with the project's isvalid, so the admin always appears.
        str = "select count(*) from sys_pmember where pguid='" & sqlGuid & "' and uguid in (select padmin from sys_project where gguid='" & sqlGuid & "')"
        If Database.getSQLCount2("", str) > 0 Then
            str = "select uguid, isvalid from sys_pmember where pguid='" & sqlGuid & "'"
        Else
            str = "select uguid, isvalid from sys_pmember where pguid='" & sqlGuid & "' union " & _
                " select padmin as uguid,isvalid from sys_project where gguid='" & sqlGuid & "'"
        End If
        Call OpenDbRst("", str, rst, False)
        ' The array is sized from RecordCount, so an empty result gives a zero-length array.
        ReDim r(rst.RecordCount - 1)
        i = 0
        Do While Not rst.Eof
            fields(0) = rst.Fields("uguid").Value.ToString()
            fields(1) = rst.Fields("isvalid").Value.ToString()
            ' fields is reused on each row. Without Clone, every entry would point to the same
            ' array and hold the last row.
            r(i) = fields.Clone()
            i = i + 1
            rst.MoveNext()
        Loop
        rst = Nothing
        Return r
    End Function

    Public Function resetPMemList(ByVal pguid)
        removeAppInfo(CC_PMEMLIST, pguid)
    End Function

#End Region

#Region "User"

    Public Function getUserInfo(ByVal uguid)
        getUserInfo = getAppInfo(CC_USERINFO, uguid)
        ' A cache hit returns at once. On a miss the user row is loaded from sys_user.
        If Not getUserInfo Is Nothing Then Exit Function
        getUserInfo = LoadUserInfo(uguid)
    End Function

    Public Function getUserValue(ByVal uguid, ByVal scode)
        getUserValue = getUserValue2(uguid, scode) & ""
        ' Message and person settings fall back to config when blank, while template and
        ' pagereccount fall back when "0". For example, a stored pagereccount of "0" returns
        ' sys_pagereccount.
        If (scode = "msgshowform") And (getUserValue = "") Then
            getUserValue = getConfigInfo("msg_showform")
        ElseIf (scode = "msgautomail") And (getUserValue = "") Then
            getUserValue = getConfigInfo("msg_automail")
        ElseIf (scode = "template") And (getUserValue = "0") Then
            getUserValue = getConfigInfo("sys_template")
        ElseIf (scode = "pagereccount") And (getUserValue = "0") Then
            getUserValue = getConfigInfo("sys_pagereccount")
        ElseIf (scode = "proppopup") And (getUserValue = "") Then
            getUserValue = getConfigInfo("person_proppopup")
        ElseIf (scode = "drptdate") And (getUserValue = "") Then
            getUserValue = getConfigInfo("person_drptdate")
        End If
    End Function

    Public Function getUserValue2(ByVal uguid, ByVal scode)
        Dim userInfo, userId, index
        userId = uguid
        userInfo = getUserInfo(userId)
        index = CodeToIndex(CC_USERINFO, userId, scode)
        ' An unknown code (-1) or a missing user both yield an empty string.
        If index = -1 Then
            getUserValue2 = ""
        ElseIf userInfo Is Nothing Then
            getUserValue2 = ""
        Else
            getUserValue2 = userInfo(index)
        End If
    End Function

    Public Function setUserValue(ByVal uguid, ByVal scode, ByVal svalue)
        Dim userInfo, index
        userInfo = getUserInfo(uguid)
        index = CodeToIndex(CC_USERINFO, uguid, scode)
        If index = -1 Then
            setUserValue = ""
        ElseIf userInfo Is Nothing Then
            setUserValue = ""
        Else
            ' Only the cached row is changed and written back to the cache. Nothing here writes to
            ' the database.
            userInfo(index) = svalue
            Call setAppInfo(CC_USERINFO, uguid, userInfo)
        End If
    End Function

    Public Function LoadUserInfo(ByVal uguid)
        Dim rst, ss
        ' Both Nothing and "" give an empty string here, so no query is run for them.
        If "" & uguid = "" Then
            LoadUserInfo = Nothing
            Exit Function
        End If
        ' Single quotes are doubled before the id is placed in the SQL literal.
        ss = "select * from sys_user where gguid='" & Replace(uguid & "", "'", "''") & "'"
        Call OpenDbRst("", ss, rst, False)
        If rst.Eof Then
            LoadUserInfo = Nothing
        Else
            LoadUserInfo = RowSaveToApp(CC_USERINFO, uguid, rst)
        End If
        rst = Nothing
    End Function

    Public Function getUserList()
        getUserList = getAppInfo(CC_USERLIST, "")
        If Not getUserList Is Nothing Then Exit Function
        getUserList = LoadUserList()
        ' The loaded list is stored so later calls are served from the cache.
        setAppInfo(CC_USERLIST, "", getUserList)
    End Function

#End Region
End Module
