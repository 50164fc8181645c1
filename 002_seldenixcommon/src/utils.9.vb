' Helpers that turn user and project rows into HTML option markup or comma lists, load those rows
' from sys_user, sys_pmember and sys_project, drop cached per-user entries, and read registration
' values. The per-user project list is read from the CC_UPROJLIST cache by user guid, loaded from
' the database on a miss and then stored, while the reset functions remove entries so the next
' read reloads. Rows are string arrays indexed by column position, so the builders depend on the
' column order the loaders select.
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Module utils

    '常用函数
    '本程序中用到的配置和项目的管理

#Region "user"


    'userlist select for html
    Public Function getUserListHtmlOptions(ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        Dim ofield, ocontent, orst

        ocontent = vbCrLf
        If ocaption <> "" Then
            ' An optional caption option and a fixed separator option, both with an empty value,
            ' always come before the user options.
            ocontent = ocontent & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        ocontent = ocontent & "<OPTION value=''> -------- </OPTION>" & vbCrLf

        orst = getUserList()

        For Each ofield In orst
            ' Rows are read as guid, code, name and valid flag, the order LoadUserList selects;
            ' with bonlyvalid set, an invalid user is still kept when ovalue equals its guid
            ' exactly.
            If (Not bonlyvalid) Or (bonlyvalid And UCase(ofield(3)) = "Y") Or (ovalue = ofield(0)) Then
                ' Selection treats ovalue as a comma list: for ovalue "a,b" and guid "b", ",a,b,"
                ' contains ",b,", so that option is marked SELECTED and its text is wrapped in
                ' asterisks.
                If InStr("," & ovalue & ",", "," & ofield(0) & ",") > 0 Then
                    ocontent = ocontent & "<OPTION value='" & utils.HtmlEncode(ofield(0)) & "' SELECTED>*" & utils.HtmlEncode(ofield(1)) & "(" & utils.HtmlEncode(ofield(2)) & ")*</OPTION>" & vbCrLf
                Else
                    ocontent = ocontent & "<OPTION value='" & utils.HtmlEncode(ofield(0)) & "'>" & utils.HtmlEncode(ofield(1)) & "(" & utils.HtmlEncode(ofield(2)) & ")</OPTION>" & vbCrLf
                End If
            End If
        Next

        getUserListHtmlOptions = ocontent
    End Function
    Public Function LoadUserList()
        Dim ss(3), ssub(), i, orst, osql

        osql = "select gguid, ucd, uname, isvalid from sys_user order by ucd"
        Database.OpenDbRst("", osql, orst, False)


        ' The array is sized from RecordCount before the loop, so the filled rows match the count
        ' it reports; an empty result gives a zero-length array.
        ReDim ssub(orst.RecordCount - 1)
        i = 0
        While (Not orst.Eof)
            ss(0) = orst.Fields("gguid").Value.ToString()
            ss(1) = orst.Fields("ucd").Value.ToString()
            ss(2) = orst.Fields("uname").Value.ToString()
            ss(3) = orst.Fields("isvalid").Value.ToString()

            ' ss is reused for every row, so each entry gets its own copy; without Clone every
            ' element would share one array holding the last row.
            ssub(i) = ss.Clone()
            i = i + 1
            orst.MoveNext()
        End While

        orst = Nothing
        LoadUserList = ssub
    End Function

#End Region

#Region "projects"
    Public Function resetUserInfo(ByVal uguid)
        ' Removes both this user's info entry and the whole user list entry, so later reads
        ' rebuild them.
        removeAppInfo(CC_USERINFO, uguid)
        removeAppInfo(CC_USERLIST, "")
    End Function
    Public Function getUProjList(ByVal uguid)
        Dim s
        s = getAppInfo(CC_UPROJLIST, uguid)
        ' Only a missing entry triggers a load; an empty array is stored and returned like any
        ' other result.
        If s Is Nothing Then
            s = LoadUProjList(uguid)
            setAppInfo(CC_UPROJLIST, uguid, s)
        End If
        getUProjList = s
    End Function

    'projlist select for html(user can: 1. admin 2. user 3.g_pcheck)
    Public Function getUProjListHtmlOptions(ByVal uguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByRef oselected)
        Dim ofield, ocontent, orst, ol, ssub, oval, b

        ocontent = ""
        oselected = False

        If ocaption <> "" Then
            ocontent = ocontent & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        '取出用户属于的项目或可以操作的项目
        orst = utils.getUProjList(uguid)
        '取出全部有效的项目
        ol = utils.getProjList()

        For Each ofield In ol
            oval = ofield(0)
            '是否本部属于项目
            b = False
            '用户本人项目或者是项目的管理员
            If ((ofield(4) = uguid) Or (ofield(5) = uguid)) And (ofield(6) = "Y") Then
                b = True
            ElseIf ofield(6) = "Y" Then
                If utils.getUPerm(uguid, "", "g_pcheck") Then
                    b = True
                Else
                    For Each ssub In orst
                        If (ssub(0) = oval) Then
                            If ((Not bonlyvalid) Or (bonlyvalid And UCase(ssub(1)) = "Y")) Then
                                b = True
                            End If
                        End If
                    Next
                End If
            End If
            If b Then
                If InStr(("," & ovalue & ","), ("," & oval & ",")) > 0 Then
                    ocontent = ocontent & "<OPTION value='" & utils.HtmlEncode(oval) & "' SELECTED>*" & utils.HtmlEncode(ofield(2)) & "*</OPTION>" & vbCrLf
                    ' oselected is passed back ByRef and ends True when at least one option was
                    ' marked selected.
                    oselected = True
                Else
                    ocontent = ocontent & "<OPTION value='" & utils.HtmlEncode(oval) & "'>" & utils.HtmlEncode(ofield(2)) & "</OPTION>" & vbCrLf
                End If
            End If
        Next

        getUProjListHtmlOptions = ocontent
    End Function

    'projlist select for a string list of available projects
    Public Function getAllUProjList(ByVal uguid, Optional ByVal ovalue = "", Optional ByVal bonlyvalid = False)
        Dim ofield, ocontent, orst, ol, ssub, oval, b

        ocontent = ""

        '取出用户属于的项目或可以操作的项目
        orst = getUProjList(uguid)
        '取出全部有效的项目
        ol = getProjList()

        For Each ofield In ol
            oval = ofield(0)
            '是否本部属于项目
            b = False
            ' Same access rule as getUProjListHtmlOptions; for two accessible projects p1 and p2
            ' the result is "p1,p2", and no access gives an empty string.
            If ((ofield(4) = uguid) Or (ofield(5) = uguid)) And (ofield(6) = "Y") Then
                b = True
            ElseIf ofield(6) = "Y" Then
                If getUPerm(uguid, "", "g_pcheck") Then
                    b = True
                Else
                    For Each ssub In orst
                        If (ssub(0) = oval) Then
                            If ((Not bonlyvalid) Or (bonlyvalid And UCase(ssub(1)) = "Y")) Then
                                b = True
                            End If
                        End If
                    Next
                End If
            End If
            If b Then
                If (ocontent & "") <> "" Then
                    ocontent = ocontent & ","
                End If
                ocontent = ocontent & oval
            End If
        Next
        getAllUProjList = ocontent
    End Function

    Public Function LoadUProjList(ByVal uguid)
        Dim ss(1), ssub(), i, orst, osql

        ' Single quotes in uguid are doubled so it stays inside the SQL literal; the union adds
        ' projects the user administers to those they are a member of, with duplicate
        ' guid-and-flag rows collapsed.
        osql = "select pguid, isvalid from sys_pmember where uguid='" & Replace(CStr(uguid), "'", "''") & _
          "'  union  select gguid as pguid,isvalid from sys_project where padmin='" & Replace(CStr(uguid), "'", "''") & "'"
        Database.OpenDbRst("", osql, orst, False)


        ReDim ssub(orst.RecordCount - 1)
        i = 0
        While (Not orst.Eof)
            ss(0) = orst.Fields("pguid").Value.ToString()
            ss(1) = orst.Fields("isvalid").Value.ToString()
            ssub(i) = ss.Clone()
            i = i + 1
            orst.MoveNext()
        End While
        orst = Nothing
        LoadUProjList = ssub
    End Function
    Public Function resetUProj(ByVal uguid)
        ' An empty guid clears every user's project list; otherwise only that user's entry is
        ' removed.
        If uguid = "" Then
            clearAppInfo(CC_UPROJLIST)
        Else
            removeAppInfo(CC_UPROJLIST, uguid)
        End If
    End Function
#End Region

#Region "reginfo"

    Public Function getRegInfo(ByVal scode)
        '如果没有一次性把注册信息读取到内存，以后再读
        Dim s
        Dim cryp As New license.encrypt(license.encrypt.SymmProvEnum.DES)
        s = getAppInfo(CC_REGISTER, scode)
        If s Is Nothing Then
            ' On a miss all registration values are loaded at once, then the entry is read again.
            LoadRegInfo()
            s = getAppInfo(CC_REGISTER, scode)
        End If
        ' Values are cached encrypted and decrypted with DES on each call, so the cache never
        ' holds the plain value.
        s = cryp.Decrypting(s)
        cryp = Nothing
        getRegInfo = s
    End Function

#End Region

End Module
