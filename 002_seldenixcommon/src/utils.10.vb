Imports System.Web

Partial Public Module utils

    '系统注册信息常量定义

    '系统日历信息

#Region "系统信息主要功能函数部分（由bulid.asp中的程序整理改造）"
    '读取注册信息，并把其放置在Application中
    Public Function LoadRegInfo()
        Dim SiteConnParray, analysisRes, expireddate, timeout, estTime, languageNumber
        Dim nstime, maxonline, maxproj, maxUsers, alltime, weektime
        Dim objSvr, strDBCat, strDBType, strRegInfo, strLicenseTime, strMacUSN, strDBPw, strDBSvr, strSvr
        Dim siteNm
        Dim LoadStr, NoDelStr, limitDate, strDBUsr

        Err.Clear()
        Dim objEnc As New seldenix.license.encrypt()
        ' Fallback creation time, kept if the establishTime call below fails while errors are
        ' being skipped.
        estTime = "2002-1-1"

        ' From here until On Error GoTo 0, any failing statement is skipped and leaves its target
        ' variable unchanged, so one failure can leave later values empty; only Err.Number at the
        ' end reports it.
        On Error Resume Next
        siteNm = getSiteNm()
        '取站点所在的服务器信息
        objSvr = CreateObject("PRM.ServerConfig")
        ' The config path is the site's mapped folder plus gcConfigPath, and it is set before any
        ' query on the object.
        objSvr.XMLPath = HttpContext.Current.Server.MapPath("/" & siteNm) & gcConfigPath
        strSvr = objSvr.siteConnection(CStr(siteNm))
        estTime = objSvr.establishTime(CStr(siteNm))

        ' Appending "" turns a Nothing result into an empty string before it is encrypted.
        strMacUSN = objSvr.MacUSN & ""
        strRegInfo = objSvr.License & ""

        ' The license limits and flags come back through the variables passed here; they are
        ' uninitialised until this call fills them.
        analysisRes = objSvr.AnalysisLicense(strRegInfo, LoadStr, NoDelStr, limitDate, maxonline, maxproj, maxUsers, _
                                languageNumber, alltime, nstime, weektime, timeout, expireddate)

        ' A limit date on the same day as the fixed date in the next line clears both the timeout
        ' and expired flags, so the language number below is kept.
        If IsDate(limitDate) Then
            If DateDiff(DateInterval.Day, CDate("3000-01-01"), CDate(limitDate)) = 0 Then
                timeout = False
                expireddate = False
            End If
        End If

        strLicenseTime = objSvr.licenseTime
        ' GetSiteInfo fills SiteConnParray; only slots 1, 3, 4, 5 and 6 are read, as type, server,
        ' catalog, user and password.
        objSvr.GetSiteInfo(CStr(siteNm), SiteConnParray)
        '分解所需的站点连接字到各个变量中
        strDBType = SiteConnParray(1) & ""
        strDBSvr = SiteConnParray(3) & ""
        strDBUsr = SiteConnParray(5) & ""
        strDBPw = SiteConnParray(6) & ""
        strDBCat = SiteConnParray(4) & ""

        SiteConnParray = Nothing
        objSvr = Nothing

        ' Err.Number holds any error raised since Err.Clear, and an empty site connection counts
        ' as failure too; Response.End stops the request, so nothing is cached.
        If Err.Number <> 0 Or strSvr & "" = "" Then
            HttpContext.Current.Response.Write("Site Config Error! Please Use Install Program to Install your Server!")
            HttpContext.Current.Response.End()
        End If
        On Error GoTo 0

        setAppInfo(CC_REGISTER, "MacUSN", objEnc.Encrypting(strMacUSN & ""))
        setAppInfo(CC_REGISTER, "License", objEnc.Encrypting(strRegInfo & ""))
        setAppInfo(CC_REGISTER, "LicenseTime", objEnc.Encrypting(strLicenseTime & ""))
        ' A timed-out license that is not flagged expired stores language number 0; for example,
        ' timeout True and expireddate False store "0".
        If timeout And Not expireddate Then
            languageNumber = 0
        End If

        setAppInfo(CC_REGISTER, "LanguageNumber", objEnc.Encrypting(languageNumber & ""))
        setAppInfo(CC_REGISTER, "SiteConn", objEnc.Encrypting(strSvr & ""))
        ' These conversions run with error skipping off, so a non-numeric limit throws here.
        setAppInfo(CC_REGISTER, "MaxOnline", objEnc.Encrypting(CLng(maxonline) & ""))
        setAppInfo(CC_REGISTER, "MaxUser", objEnc.Encrypting(CLng(maxUsers) & ""))
        setAppInfo(CC_REGISTER, "MaxProj", objEnc.Encrypting(CLng(maxproj) & ""))

        setAppInfo(CC_REGISTER, "TimeOut", objEnc.Encrypting(CBool(timeout) & ""))
        setAppInfo(CC_REGISTER, "Expired", objEnc.Encrypting(CBool(expireddate) & ""))
        setAppInfo(CC_REGISTER, "CreateDate", objEnc.Encrypting(CDate(estTime) & ""))
        setAppInfo(CC_REGISTER, "DbType", objEnc.Encrypting(CStr(strDBType) & ""))
        setAppInfo(CC_REGISTER, "DbServer", objEnc.Encrypting(CStr(strDBSvr) & ""))
        setAppInfo(CC_REGISTER, "DbUser", objEnc.Encrypting(CStr(strDBUsr) & ""))
        setAppInfo(CC_REGISTER, "DbPassword", objEnc.Encrypting(CStr(strDBPw) & ""))
        setAppInfo(CC_REGISTER, "DbDatabase", objEnc.Encrypting(CStr(strDBCat) & ""))

        objEnc = Nothing
    End Function

    '数据库连接名（空为站点的数据库）
    Public dsn As String = ""

    '从系统信息产生数据库链接
    Public Function GetConnectionString()
        Dim sCnt, DbSvr, DbUser, DbPW, DbCat
        DbSvr = getRegInfo("DbServer") & ""
        DbUser = getRegInfo("DbUser") & ""
        DbPW = getRegInfo("DbPassword") & ""
        DbCat = getRegInfo("DbDatabase") & ""
        ' For example, the parts S, U, P and D give "Server=S;UID=U;PWD=P;Database=D".
        sCnt = "Server=" & DbSvr & ";UID=" & DbUser & ";PWD=" & DbPW & ";Database=" & DbCat & ""
        GetConnectionString = sCnt
    End Function

    '清除注册信息
    Public Function resetRegInfo()
        ' Removes twelve keys; the DbServer, DbUser, DbPassword and DbDatabase entries written by
        ' LoadRegInfo are not removed here.
        removeAppInfo(CC_REGISTER, "MacUSN")
        removeAppInfo(CC_REGISTER, "License")
        removeAppInfo(CC_REGISTER, "LicenseTime")
        removeAppInfo(CC_REGISTER, "LanguageNumber")
        removeAppInfo(CC_REGISTER, "SiteConn")
        removeAppInfo(CC_REGISTER, "MaxOnline")
        removeAppInfo(CC_REGISTER, "MaxUser")
        removeAppInfo(CC_REGISTER, "MaxProj")
        removeAppInfo(CC_REGISTER, "TimeOut")
        removeAppInfo(CC_REGISTER, "Expired")
        removeAppInfo(CC_REGISTER, "CreateDate")
        removeAppInfo(CC_REGISTER, "DbType")
    End Function

    '取得制定日期的日期显示样式
    Public Function getDateStyleForDay(caltype, datDay)
        Dim lyear, DayInf, datestyle

        lyear = Year(datDay)

        DayInf = getCalDataInfoForDay(caltype, datDay)

        ' A calendar entry's style, element 1, wins; otherwise Saturday or Sunday gives DSWEEKEND
        ' and any other weekday gives DSNORMAL.
        If Not DayInf Is Nothing Then
            datestyle = DayInf(1)
        Else
            Select Case Weekday(datDay)
                Case vbSunday, vbSaturday
                    datestyle = "DSWEEKEND"
                Case Else
                    datestyle = "DSNORMAL"
            End Select
        End If
        getDateStyleForDay = datestyle
    End Function

    '获取指定日期的日历定义信息
    Public Function getCalDataInfoForDay(caltype, datDay)
        Dim lyear, cdInfo

        lyear = Year(datDay)

        cdInfo = getCalDataList(caltype, lyear)

        If cdInfo Is Nothing Then
            getCalDataInfoForDay = Nothing
        Else
            Dim tmp
            ' Linear scan with exact DateTime equality, so a datDay carrying a time of day matches
            ' no entry stored without one.
            For Each tmp In cdInfo
                If CDate(tmp(0)) = CDate(datDay) Then
                    getCalDataInfoForDay = tmp
                    Exit Function
                End If
            Next
            getCalDataInfoForDay = Nothing
        End If
    End Function

    '获取指定年份的日历定义信息
    Public Function getCalDataList(caltype, lyear)
        Dim DayInf
        DayInf = getAppInfo(CC_CALENDAR, makeKey(caltype, CStr(lyear)))

        ' On a miss the year's list is loaded and cached; later calls for the same type and year
        ' reuse it until resetCalDataList removes it.
        If DayInf Is Nothing Then
            DayInf = LoadCalDataList(caltype, lyear)
            setAppInfo(CC_CALENDAR, makeKey(caltype, lyear), DayInf)
        End If

        getCalDataList = DayInf
    End Function

    '加载指定类型、年份的日历定义信息并放入app中
    Public Function LoadCalDataList(caltype, lyear)
        ' temp is a three-slot buffer reused for every row.
        Dim temp(2), DayInfList(), trs, sSql, sYear, eYear, i
        sYear = CStr(lyear) & "-1-1"
        eYear = CStr(lyear) & "-12-31"

        sSql = "select caldate, datestyle, datememo from daily_calendar where caltype=" & _
                             SqlEncodeUnicode(caltype) & " and caldate between " & SDateTimeEnc(sYear) & " and " & _
                             SDateTimeEnc(eYear) & " "

        ' A nonzero result from OpenDbRst writes the localized database error and ends the
        ' request.
        If Database.OpenDbRst("", sSql, trs, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        ' Sized from RecordCount, so 5 rows give slots 0 to 4, and no rows give an empty array.
        ReDim DayInfList(CInt(trs.RecordCount - 1))
        i = 0
        While Not trs.Eof
            temp(0) = trs.Fields("caldate").Value.ToString()
            temp(1) = trs.Fields("datestyle").Value.ToString()
            temp(2) = trs.Fields("datememo").Value.ToString()

            ' Cloning gives each list slot its own array; storing temp itself would make every
            ' slot show the last row.
            DayInfList(i) = temp.Clone()
            i = i + 1
            trs.MoveNext()
        End While
        trs = Nothing

        LoadCalDataList = DayInfList
    End Function

    '重置列表信息
    Public Function resetCalDataList(caltype, lyear)
        removeAppInfo(CC_CALENDAR, makeKey(caltype, lyear))
    End Function

    '取得指定任务的信息
    Public Function getTaskArray(pguid, tguid)
        ' Quotes in both ids are doubled before they are embedded in the query.
        Dim tmp(), sSql, trs, i

        sSql = "select tlevel,gguidp, gguid, tasktp, name, state, taskphase," & _
                        "pguid,vguid,masteruguid,testuguid,checkuguid, caltype," & _
                        "startdate,finishdate,duration,durationfmt,pstartdate, " & _
                        "pduration,pdurationfmt,pfinishdate,progress,iftrace," & _
                        "priority, severity,taskmemo,totalworks,finishworks,checkworks,task_uid_project,worktime " & _
                        " from prm_task where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid='" & Replace(tguid & "", "'", "''") & "'"

        Database.OpenDbRst("", sSql, trs, False)

        If Not trs.Eof Then
            ' One slot per selected column, so the 31 columns give indices 0 to 30 in select
            ' order.
            ReDim tmp(CInt(trs.Fields.Count - 1))

            'properties are 
            '1.tlevel 2. gguidParent 3.gguid  4. tasktp 5. name    6. state   7. taskphase 
            '8. pguid 9. vguid       10.masteruguid 11.testuguid 12.checkuguid        13. caltype 
            '14. startdate 15. finishdate     16. duration      17. durationfmt    18. pstartdate 
            '19. pduration 20. pdurationfmt   21.pfinishdate    22. progress      23. iftrace 
            '24. priority  25. severity       26.taskmemo       27.totalworks      28. finishworks
            '29. checkworks 30. task_uid_project 31. worktime
            i = 0

            Dim fld
            For Each fld In trs.Fields

                tmp(i) = fld.value.ToString()
                i = i + 1
            Next
            getTaskArray = tmp
        Else
            ' With no matching row the result is Nothing, which getTaskArray2 replaces with
            ' blanks.
            getTaskArray = Nothing
        End If

        trs = Nothing
    End Function

    Public Function getTaskArray2(pguid, tguid)
        Dim tmp(), TskArr, j
        TskArr = getTaskArray(pguid, tguid)
        If Not IsArray(TskArr) Then
            ' The blank fallback has 31 empty strings, the same length as a found row, so callers
            ' can index it the same way.
            ReDim tmp(30)
            For j = 0 To 30
                tmp(j) = ""
            Next
            getTaskArray2 = tmp
        Else
            getTaskArray2 = TskArr
        End If

    End Function

    '获取指定任务的指定属性
    Public Function getProjTaskValue(pguid, tguid, scode)
        Dim trs, rtnVal
        Dim sSql

        ' scode is placed into the query as a column name, so only letters, digits and underscores
        ' pass; "name" passes, while "name,state" returns "".
        If Not System.Text.RegularExpressions.Regex.IsMatch(scode & "", "^\w+$") Then
            getProjTaskValue = ""
            Exit Function
        End If

        sSql = "select " & scode & " from prm_task where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid='" & Replace(tguid & "", "'", "''") & "'"
        Database.OpenDbRst("", sSql, trs, False)

        If Not trs.Eof Then
            ' The value is read back through the same column name that was selected.
            rtnVal = trs(scode).Value.ToString() & ""
        Else
            rtnVal = ""
        End If
        trs = Nothing

        getProjTaskValue = rtnVal
    End Function

#End Region

End Module
