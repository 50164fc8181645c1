' Provides cached lookups for selectable list items, configuration values, mail template text and
' per-user login values, and picks the display language for the current request. Configuration
' reads go getConfigInfo → getConfigInfo2 → application cache, and fall back to sys_config on a
' miss; each reset function drops one key or a whole cache group so the next read reloads it.
' getLang tries the query string, the session, the configured default, the browser and then the
' list of valid languages in turn, and writes a fallback result to cookies and the session.
' checkLanguage filters every browser-derived or listed candidate against a registration bitmask.
Imports System.Web

Partial Public Module utils


    ''' <summary>
    ''' Returns one five-element string array per row: value, localized text, isvalid, managedesc,
    ''' infodesc, in infosort order. The language code (sdeflang, else gLang()) is used as the
    ''' sys_resource column name, and rows join where rescode is infocode &amp; "_" &amp; infovalue,
    ''' e.g. code LANGUAGE with value res_936 matches rescode LANGUAGE_res_936.
    ''' </summary>
    Public Function LoadCollList(ByVal scode, Optional ByVal sdeflang = "")
        Dim sSQL, aRecord(4), rs, I
        Dim aList() As Array
        If sdeflang & "" <> "" Then
            sSQL = "select infovalue, " & sdeflang & " as res, isvalid,managedesc,infodesc from sys_infolist i inner join sys_resource r on i.infocode+'_'+i.infovalue= r.rescode where r.resgroup = 'infolist_res' and i.infocode=" & SqlEncodeUnicode(scode) & " order by i.infosort"
        Else
            sSQL = "select infovalue, " & gLang() & " as res, isvalid,managedesc,infodesc from sys_infolist i inner join sys_resource r on i.infocode+'_'+i.infovalue= r.rescode where r.resgroup = 'infolist_res' and i.infocode=" & SqlEncodeUnicode(scode) & " order by i.infosort"
        End If
        Database.OpenDbRst("", sSQL, rs, False)
        ' Sized from RecordCount, so an empty result gives a zero-length array.
        ReDim aList(rs.RecordCount - 1)
        I = 0
        Do While Not rs.Eof
            aRecord(0) = rs.Fields("infovalue").Value.ToString
            aRecord(1) = rs.Fields("res").Value.ToString
            aRecord(2) = rs.Fields("isvalid").Value.ToString
            aRecord(3) = rs.Fields("managedesc").Value.ToString
            aRecord(4) = rs.Fields("infodesc").Value.ToString
            ' aRecord is reused on every row, so without Clone every entry would share one array
            ' and all would show the last row.
            aList(I) = aRecord.Clone
            I = I + 1
            rs.MoveNext()
        Loop
        rs = Nothing
        LoadCollList = aList
    End Function

    ''' <summary>
    ''' An empty code clears the whole CC_COLL group. Otherwise the cached list for that code is
    ''' removed under makeKey(code, language) for the first element of each LANGUAGE entry, and the
    ''' infolist_res resources for that language are reset too.
    ''' </summary>
    Public Function resetCollInfo(ByVal scode)
        Dim aLang, slang

        If scode = "" Then
            clearAppInfo(CC_COLL)
        Else
            aLang = getCollList("LANGUAGE", "")
            For Each slang In aLang
                removeAppInfo(CC_COLL, makeKey(scode, slang(0)))
                resetResourceInfo("infolist_res", slang(0))
            Next
        End If
    End Function

    Public Function getConfigInfo(ByVal scode)
        Dim avalue
        avalue = getConfigInfo2(scode)
        getConfigInfo = avalue
    End Function

    ''' <summary>
    ''' On a cache miss the loaded value is stored under the requested code, overwriting whatever
    ''' LoadConfigInfo cached for that key while reading rows.
    ''' </summary>
    Public Function getConfigInfo2(ByVal scode)
        Dim avalue
        avalue = getAppInfo(CC_CONFIG, scode)
        If avalue Is Nothing Then
            avalue = LoadConfigInfo(scode)
            setAppInfo(CC_CONFIG, scode, avalue)
        End If
        getConfigInfo2 = avalue
    End Function


    ''' <summary>
    ''' An empty code reads every sys_config row. While reading, each row's raw cfgvalue is cached
    ''' under its cfgcd. The returned value is for the matching code only, and uses cfgdefault when
    ''' cfgvalue is empty.
    ''' </summary>
    Public Function LoadConfigInfo(ByVal scode)
        Dim sSQL, rs, avalue
        If scode = "" Then
            sSQL = "select cfgcd, cfgvalue, cfgdefault from sys_config order by cfgcd"
        Else
            sSQL = "select cfgcd, cfgvalue, cfgdefault from sys_config where cfgcd=" & SqlEncodeUnicode(scode) & " order by cfgcd"
        End If

        Database.OpenDbRst("", sSQL, rs, False)
        ' Any error while reading is swallowed, and whatever avalue holds is returned, which is
        ' Nothing if no row matched.
        Try
            Do While Not rs.Eof
                If rs.Fields("cfgcd").Value.ToString = scode Then
                    If rs.Fields("cfgvalue").Value.ToString = "" Then
                        avalue = rs.Fields("cfgdefault").Value.ToString
                    Else
                        avalue = rs.Fields("cfgvalue").Value.ToString
                    End If
                End If
                setAppInfo(CC_CONFIG, rs.Fields("cfgcd").Value.ToString, rs.Fields("cfgvalue").Value.ToString)
                rs.MoveNext()
            Loop
        Catch ex As Exception

        End Try

        LoadConfigInfo = avalue
    End Function


    Public Function resetConfigInfo(ByVal scode)
        If scode = "" Then
            clearAppInfo(CC_CONFIG)
        Else
            removeAppInfo(CC_CONFIG, scode)
        End If
    End Function


    Public Function getMailTemplateSubject(ByVal scode, ByVal sdeflang)
        Dim sSubject
        If sSubject Is Nothing Then
            sSubject = getRes("mailtemplate_res", scode & "_SUBJECT", sdeflang)
        End If
        If getRegInfo("EXPIRED") Then
            sSubject = sSubject & getRes("pub_res", "gsMailCopyright", sdeflang) & vbCrLf
        End If
        getMailTemplateSubject = sSubject
    End Function

    Public Function getMailTemplateContent(ByVal sUguid, ByVal scode, ByVal sdeflang)
        Dim sContent
        If sContent Is Nothing Then
            sContent = getRes("mailtemplate_res", scode & "_CONTENT", sdeflang) & getRes("mailtemplate_res", scode & "_CONTENT2", sdeflang)
        End If
        sContent = sContent & "<hr>" & vbCrLf
        sContent = sContent & "<A href='" & GetRootHttp2(sUguid) & "'>" & getWindowTitle(sdeflang) & "</A><BR>" & vbCrLf

        If getRegInfo("EXPIRED") Then
            sContent = sContent & getRes("pub_res", "gsMailCopyright", sdeflang) & "<BR><HR>" & vbCrLf
        End If
        getMailTemplateContent = "<html><body>" & sContent & "</body></html>" & vbCrLf
    End Function


    Public Function resetMailTemplateInfo(ByVal scode)
        If scode = "" Then
            clearAppInfo(CC_MAILTEMPLATE)
        Else
            removeAppInfo(CC_MAILTEMPLATE, scode)
        End If
    End Function

    ''' <summary>
    ''' Dispatches on the code. logip comes from the request, logtime and guid from the USERLOGIN
    ''' session group, and lang from USERLANG. Any other code is read from the logged-in user's
    ''' record on every call. An exception makes the result "".
    ''' </summary>
    Public Function getLoginInfo(ByVal scode)
        Dim avalue1
        Try
            If scode = "logip" Then
                getLoginInfo = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            ElseIf scode = "logtime" Then
                getLoginInfo = getSessionInfo("USERLOGIN", "logtime")
            ElseIf scode = "guid" Then
                getLoginInfo = getSessionInfo("USERLOGIN", "guid")
            ElseIf scode = "lang" Then
                ' An error here is swallowed without setting a result, so the function returns
                ' Nothing rather than "".
                Try
                    getLoginInfo = getSessionInfo("USERLANG", "lang")
                Catch ex As Exception
                Finally
                End Try
            ElseIf scode = "lastpcd" Then
                avalue1 = getSessionInfo(CC_LOGININFO, scode)
                If Not avalue1 Is Nothing Then
                    getLoginInfo = avalue1
                Else
                    ' The user info is reset before reading so the value is fresh. It is then
                    ' cached in the session so later calls skip the lookup.
                    resetUserInfo(getSessionInfo("USERLOGIN", "guid"))
                    getLoginInfo = getUserValue(getSessionInfo("USERLOGIN", "guid"), scode)
                    setSessionInfo(CC_LOGININFO, scode, getLoginInfo)
                End If
            Else
                getLoginInfo = getUserValue(getSessionInfo("USERLOGIN", "guid"), scode)
            End If
        Catch ex As Exception
            getLoginInfo = ""
        End Try
    End Function

    REM language functions
    Public Function getLang() As String
        Dim rs, sLang

        ' A query-string language is used only if it exists in the LANGUAGE list. Unlike the
        ' browser path, isvalid is not checked here.
        If HttpContext.Current.Request.QueryString("lang") <> "" Then
            sLang = HttpContext.Current.Request.QueryString("lang")
            If Database.getSQLCount2("", "select count(*) from sys_infolist where infocode=" & SqlEncodeUnicode("LANGUAGE") & " and infovalue=" & SqlEncodeUnicode(sLang)) = 0 Then
                sLang = getLoginInfo("lang")
            End If
        Else
            sLang = getLoginInfo("lang")
        End If


        If sLang & "" = "" Then
            sLang = getConfigInfo("sys_deflang")
            If sLang & "" = "" Then
                sLang = AutoLang()
                ' A browser-derived language must pass checkLanguage and be marked isvalid='Y'. If
                ' it does, it is saved to the USERLANG cookie, the session and a 30-day glang
                ' cookie, and the function returns early.
                If checkLanguage(sLang) And Database.getSQLCount2("", "select count(*) from sys_infolist where infocode=" & SqlEncodeUnicode("LANGUAGE") & " and infovalue=" & SqlEncodeUnicode(sLang) & " and isvalid='Y'") > 0 Then
                    getLang = sLang
                    HttpContext.Current.Response.Cookies("USERLANG")("lang") = sLang
                    setSessionInfo("USERLANG", "lang", sLang)

                    HttpContext.Current.Response.Cookies("glang").Value = sLang
                    HttpContext.Current.Response.Cookies("glang").Expires = DateTime.Now.AddDays(30)

                    rs = Nothing
                    Exit Function
                End If

                Dim sSQL
                sSQL = "select infovalue from sys_infolist where infocode=" & SqlEncodeUnicode("LANGUAGE") & " and isvalid='Y' order by infosort"
                Database.OpenDbRst("", sSQL, rs, False)
                While Not rs.Eof
                    sLang = rs("infovalue").Value.ToString
                    If checkLanguage(sLang) Then
                        Exit While
                    End If
                    ' Clearing sLang on each rejected row means a loop that finds nothing leaves
                    ' it empty, so res_1250 is used.
                    sLang = ""
                    rs.MoveNext()
                End While
                If sLang & "" = "" Then
                    sLang = "res_1250"
                End If
            End If

            ' Persisted only when the fallback chain ran. Values from the query string or session
            ' are not written back.
            HttpContext.Current.Response.Cookies("USERLANG")("lang") = sLang
            setSessionInfo("USERLANG", "lang", sLang)

            HttpContext.Current.Response.Cookies("glang").Value = sLang
            HttpContext.Current.Response.Cookies("glang").Expires = DateTime.Now.AddDays(30)
        End If

        getLang = sLang
        rs = Nothing

    End Function

    ''' <summary>
    ''' The glang cookie wins if it is licensed. Otherwise only the start of the uppercased
    ''' Accept-Language header counts: "en-US,zh;q=0.8" gives res_1250. ZH-TW is tested before plain
    ''' ZH.
    ''' </summary>
    Public Function AutoLang()

        Dim slang2, slang1
        ' Cookies("glang") is Nothing when the cookie is absent, so reading .Value throws; the
        ' Catch turns that into "".
        Try
            slang1 = HttpContext.Current.Request.Cookies("glang").Value & ""
        Catch ex As Exception
            slang1 = ""
        End Try


        If (slang1 & "" <> "" And checkLanguage(slang1)) Then
            AutoLang = slang1
            Exit Function
        End If

        slang2 = UCase(HttpContext.Current.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE"))

        If Left(slang2, 5) = "ZH-TW" Then
            AutoLang = "res_950"
        ElseIf (Left(slang2, 2) = "ZH") Then
            AutoLang = "res_936"
        ElseIf (Left(slang2, 2) = "JA") Then
            AutoLang = "res_932"
        ElseIf (Left(slang2, 2) = "EN") Then
            AutoLang = "res_1250"
        Else
            AutoLang = ""
        End If
    End Function

    ''' <summary>
    ''' LanguageNumber is a bitmask: 8 res_1250, 4 res_936, 2 res_932, 1 res_950. For example, 12
    ''' allows only res_1250 and res_936. A zero or non-numeric value allows every string, including
    ''' unknown codes.
    ''' </summary>
    Public Function checkLanguage(ByVal slanguage) As Boolean
        Dim iLang As Integer = 0

        checkLanguage = False
        If IsNumeric(getRegInfo("LanguageNumber")) Then iLang = getRegInfo("LanguageNumber")

        If iLang = 0 Then
            checkLanguage = True
            Exit Function
        End If

        Select Case slanguage
            Case "res_1250"
                If iLang And 8 Then checkLanguage = True
            Case "res_936"
                If iLang And 4 Then checkLanguage = True
            Case "res_932"
                If iLang And 2 Then checkLanguage = True
            Case "res_950"
                If iLang And 1 Then checkLanguage = True
            Case Else
                checkLanguage = False
        End Select
    End Function
End Module
