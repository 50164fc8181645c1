''' <summary>
''' Validates a 62-character license code and unpacks its settings. DecryptUL2 strips the dashes and
''' checks a checksum. It then reverses a key-based character shift and turns the result into a
''' comma-separated list. AnalysisLicense2 splits that list into nine fields in a fixed order and
''' derives the expiry date. In non-demo mode it then compares the decoded serial with CheckUSN's
''' hardware serial, which MacUSN builds from a network adapter's MAC address. Every failure sets
''' the public ErrorMessage and m_lErrorNumber and hands the caller the fallback values from
''' setDefaultValue.
''' </summary>
Public Class clsAnalyse

#Region " API "

    '----------------------------------------------------------
    ' Function: AnalysisLicense2
    ' Params  : strUL   - License Code
    '           strUSN  - return License certified unique serial number
    '           strExpireDate - return license expire date
    '           strTimeOutDate- return license timeout date
    '           lOnlineUsers - return number of online users
    '           lMaxProj- return number of max projects
    '           lMaxUser- return number of max users
    '           lAccessNumb- return number of user access db
    '           lMssqlNumb - return number of user access client db
    '           lExpireDay - return number of user operate database
    '           lToolPermit- return user operate database permission
    '               0 - Full Control
    '               1 - only allowed to operate the database
    '               2 - ReadOnly
    '               3 - Import Control
    '               4 - Export Control
    '           bIFTimeOut - return license has timeout
    '           bIFExpire - return license has expire
    ' Return  :  1 - Success
    '            0 - Failue
    ' Purpose :  Analysis License Code
    '----------------------------------------------------------
    Private Const IDS_PROJNAME As String = "PMISLA"

    Private Const IDS_ERROR_10001 As String = "Get user serial number error!"
    Private Const IDS_ERROR_10002 As String = "User license can't be empty!"
    Private Const IDS_ERROR_10003 As String = "analysis license error!"
    Private Const IDS_ERROR_10004 As String = "License is invalid!"
    Private Const IDS_ERROR_10005 As String = "Out of date!"

    Public m_lToolPermit As Long        '工具权限
    Public m_lOnlineUsers As Long       '授权在线人数 
    Public m_lMaxProj As Long           '授权项目上限
    Public m_lMaxUser As Long           '授权人员上限
    Public m_lExpireDay As Long         '授权有效天数
    Public m_lAccessNumb As Long        '数量限制
    Public m_lMssqlNumb As Long         '是否可以使用mssql数据库
    Public m_lErrorNumber As Long       '错误号

    Public m_bIFExpire As Boolean       '数据库是否过期(D)
    Public m_bIFTimeOut As Boolean      '使用期限是否过期(A)

    Public m_strUSN As String           '序列号
    Public m_strExpireDate As String    '授权日期
    ''' <summary>
    ''' Set only on failure paths, here and in the other methods; nothing clears it at the start of
    ''' a call, so after a success it still holds the text of the last failure.
    ''' </summary>
    Public ErrorMessage As String       '错误信息
    Public m_strTimeOutDate As String   '数据库失效日期
    Public m_strUL As String            '访问码


    Public Function AnalysisLicense2( _
    ByVal strUL As String, _
        ByRef strUSN As String, _
        ByRef strExpireDate As String, _
        ByRef strTimeOutDate As String, _
        ByRef lOnlineUsers As Long, _
        ByRef lMaxProj As Long, _
        ByRef lMaxUser As Long, _
        ByRef lAccessNumb As Long, _
        ByRef lMssqlNumb As Long, _
        ByRef lExpireDay As Long, _
        ByRef lToolPermit As Long, _
        ByRef bIFTimeOut As Boolean, _
        ByRef bIFExpire As Boolean) As Long

        ' Assumes success; every failure path below resets the result to 0 and fills the outputs
        ' with setDefaultValue's fallbacks.
        AnalysisLicense2 = 1
        Dim m_bIFCheckUSN As Boolean
        m_bIFCheckUSN = True
        strExpireDate = ""
        lOnlineUsers = 0
        lMaxProj = 0
        lMaxUser = 0
        lExpireDay = 0
        lToolPermit = 0
        lAccessNumb = 0
        lMssqlNumb = 0
        strTimeOutDate = ""

        bIFTimeOut = False
        bIFExpire = False
        Dim k As Long = 0

        Try
            ' strUSN is read as an input flag before it is overwritten with the decoded serial, so
            ' the caller must set it before the call; the value "1" skips the hardware serial
            ' check further down.
            If strUSN = "1" Then
                '演示版不检查验证码
                m_bIFCheckUSN = False
            Else
                m_bIFCheckUSN = True
            End If

            '先对授权码解码
            If Not DecryptUL2(strUL) Then
                ' DecryptUL2 has already set ErrorMessage and m_lErrorNumber, so only the outputs
                ' are reset here.
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取GUID
            k = InStr(strUL, ",")
            ' Each field is cut at the first comma and removed with its comma, e.g.
            ' "AB12,30,5,..." gives the serial "AB12" and leaves "30,5,...". A missing comma means
            ' too few fields and fails with 10003.
            If k > 0 Then
                strUSN = Left$(strUL, k - 1)
                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取过期日期
            k = InStr(strUL, ",")
            If k > 0 Then
                ' The second field is a day count kept both as a number and as text; the text form
                ' is replaced by a computed date later. CLng throws on non-numeric text, which
                ' lands in the Catch with error 10003.
                lExpireDay = CLng(Left$(strUL, k - 1))
                strExpireDate = Left$(strUL, k - 1)


                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取在线人数
            k = InStr(strUL, ",")
            If k > 0 Then
                lOnlineUsers = CLng(Left$(strUL, k - 1))
                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取项目上限
            k = InStr(strUL, ",")
            If k > 0 Then
                lMaxProj = CLng(Left$(strUL, k - 1))
                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取人员上限
            k = InStr(strUL, ",")
            If k > 0 Then
                lMaxUser = CLng(Left$(strUL, k - 1))
                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取软件过期日期
            k = InStr(strUL, ",")
            If k > 0 Then
                strTimeOutDate = Left$(strUL, k - 1)
                strUL = Right$(strUL, Len(strUL) - k)
                ' The sixth field is an eight-digit date with no separators; two inserts turn
                ' "yyyymmdd" into "yyyy-mmdd" and then "yyyy-mm-dd", so CDate can parse it later.
                strTimeOutDate = Left$(strTimeOutDate, 4) & "-" & Right$(strTimeOutDate, Len(strTimeOutDate) - 4)
                strTimeOutDate = Left$(strTimeOutDate, 7) & "-" & Right$(strTimeOutDate, Len(strTimeOutDate) - 7)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If


            ' The seventh and eighth fields are parsed the same way into lAccessNumb and then
            ' lMssqlNumb.
            k = InStr(strUL, ",")
            If k > 0 Then
                lAccessNumb = CLng(Left$(strUL, k - 1))
                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If


            k = InStr(strUL, ",")
            If k > 0 Then
                lMssqlNumb = CLng(Left$(strUL, k - 1))
                strUL = Right$(strUL, Len(strUL) - k)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            '取权限
            If Len(strUL) <> 0 Then
                ' The last field has no trailing comma, so the whole remainder is the tool
                ' permission; an empty remainder means the list was one field short.
                lToolPermit = CLng(strUL)
            Else
                ErrorMessage = IDS_ERROR_10003
                m_lErrorNumber = 10003
                setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                AnalysisLicense2 = 0
                Exit Function
            End If

            Dim dtCurTime As Date
            Dim dtTimeOutDate As Date
            '数据库是否过期
            If strExpireDate <> "-1" Then
                ' Unless the day count is "-1", the database expiry date is the timeout date plus
                ' that many days, e.g. a timeout date plus 30 days, written as a zero-padded
                ' yyyy-mm-dd string.
                dtTimeOutDate = CDate(strTimeOutDate)
                dtTimeOutDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, CLng(strExpireDate), dtTimeOutDate)
                strExpireDate = Right$("0000" & CStr(Year(dtTimeOutDate)), 4) & "-" & Right$("00" & CStr(Month(dtTimeOutDate)), 2) & "-" & Right$("00" & CStr(Day(dtTimeOutDate)), 2)
            End If

            '如果不是演示版
            If m_bIFCheckUSN Then
                '检查序列号是否匹配
                If Not CheckUSN(strUSN) Then
                    ' A serial that doesn't match this machine fails with 10004; the check runs
                    ' only after the whole string has parsed.
                    bIFExpire = False
                    ErrorMessage = IDS_ERROR_10004
                    m_lErrorNumber = 10004
                    setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
                    AnalysisLicense2 = 0
                    Exit Function
                End If
            End If

            ' A date equal to today counts as expired, because only a date strictly after today
            ' clears the flag.
            If (CDate(strExpireDate) > DateTime.Now.Date) Then
                bIFExpire = False
            Else
                bIFExpire = True
            End If

            If (CDate(strTimeOutDate) > DateTime.Now.Date) Then
                bIFTimeOut = False
            Else
                bIFTimeOut = True
            End If

            ' A fixed timeout date literal marks a license with no time limit: both dates are
            ' shown as "XXXX-XX-XX" and both flags are cleared, overriding the comparisons above.
            If "1111-11-11" = strTimeOutDate Then
                strExpireDate = "XXXX-XX-XX"
                strTimeOutDate = "XXXX-XX-XX"
                bIFExpire = False
                bIFTimeOut = False
            End If

        Catch ex As Exception
            ' Any conversion error from CLng or CDate in the steps above ends here, so malformed
            ' numbers or dates fail with 10003 rather than raising.
            ErrorMessage = IDS_ERROR_10003
            m_lErrorNumber = 10003
            setDefaultValue(strUSN, strExpireDate, strTimeOutDate, lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, bIFTimeOut, bIFExpire)
            AnalysisLicense2 = 0
        End Try

    End Function

    '----------------------------------------------------------
    ' Function: CheckUSN
    ' Params  : strUSN   - Serail number
    ' Return  :  True - License is valid
    '            False - License is invalid
    ' Purpose :  Check License validation
    '            1) get the serial number of this PC from its
    '               network adapter (using WMI)
    '            2) compare it with the given serial number
    '----------------------------------------------------------
    Public Function CheckUSN(ByVal strUSN As String) As Boolean
        Dim strTemp As String = ""
        CheckUSN = False
        ' A serial of exactly twelve X characters is accepted without reading the hardware.
        If "XXXXXXXXXXXX" = strUSN Then
            CheckUSN = True
            Exit Function
        End If
        '1) 取得网卡序列号
        Try
            ' The decoded serial must equal MacUSN's shifted MAC string character for character;
            ' the comparison is case-sensitive.
            strTemp = MacUSN()

            If strTemp = strUSN Then
                CheckUSN = True
                Exit Function
            End If
        Catch ex As Exception
            ' Only an exception from the WMI query sets 10001; a plain mismatch returns False with
            ' no message, leaving the error to the caller.
            ErrorMessage = IDS_ERROR_10001
            m_lErrorNumber = 10001
            CheckUSN = False
        End Try
    End Function

    '----------------------------------------------------------
    ' Function: DecryptUL2
    ' Params  : strUL   - User License
    ' Return  :  True - Success
    '            False - Failue
    ' Purpose :  Decrypt Serial Code
    '----------------------------------------------------------
    Public Function DecryptUL2(ByRef strUL As String) As Boolean
        Dim strTempUL As String = ""  'temp string
        Dim strKeyString As String    'decrypt string (1-Z)
        Dim strBaseString As String   'base string
        Dim lTempUL As Long           'temp UL length
        Dim lKL As Long               'Key Length
        Dim lX As Long                'Key length after reduce the dash codes
        Dim lM As Long                'dash code split number
        Dim lASCIILeft, lASCIIRight, lNum As Long
        Dim strASCIILeft, strASCIIRight As String
        Dim prev_equl As Long
        Dim this_equl As Long
        Dim ul_len As Long
        Dim key_len As Long
        Dim s_offset, a_offset As Long
        Dim next_base As String = ""
        Dim real_len As Long
        Dim str_pos As Long
        Dim equl_num As Long
        Dim next_asc As String

        s_offset = 0
        a_offset = 0

        'ul index
        str_pos = 0

        'ul length
        ul_len = 0

        'key length
        key_len = 0

        'key = "=" number
        equl_num = 0

        lASCIILeft = 0
        lASCIIRight = 0

        strASCIILeft = ""
        strASCIIRight = ""
        strKeyString = "QYKX98UDIAS8BHQ2GSSFI0ESZNGO93G4V4KWNIA72WPEVGXKPNLI5O1RXP9EBO488" & _
                       "RP030MCMR41TRJE801724M1H7NJO4BG8U7Q"
        strBaseString = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"   'base string
        lTempUL = 54
        lM = 6
        ' The expected length is 54 payload characters plus one dash after every 6: 54 + 54/6 - 1
        ' = 62.
        lKL = CLng(lTempUL + (lTempUL / lM) - 1)
        lX = -1
        prev_equl = -1
        this_equl = -1
        lNum = 0
        ' strUL is ByRef and is overwritten with the decoded text only after the checksum passes.
        DecryptUL2 = True

        '检查长度是否符合要求
        ul_len = Len(strUL)

        ' Anything not exactly 62 characters long is rejected before any decoding.
        If ul_len <> lKL Then
            ErrorMessage = IDS_ERROR_10004
            m_lErrorNumber = 10004
            DecryptUL2 = False
            Exit Function
        End If

        '检查减号是否符合要求
        strTempUL = strUL
        ' Positions divisible by 7 (7, 14, ... 56, eight in all) must be dashes. Walking from the
        ' end lets each removal leave the lower positions unshifted; afterwards 54 characters
        ' remain.
        For key_len = ul_len To 1 Step -1
            If (key_len Mod (lM + 1)) = 0 Then
                If "-" = Mid$(strTempUL, key_len, 1) Then
                    strTempUL = Left$(strTempUL, key_len - 1) & _
                                Right$(strTempUL, Len(strTempUL) - key_len)
                Else
                    ErrorMessage = IDS_ERROR_10004
                    m_lErrorNumber = 10004
                    DecryptUL2 = False
                    Exit Function
                End If

            End If

        Next

        '检查等号是否在前两位是否符合要求
        For key_len = 1 To ul_len
            ' Finds the first two digit characters. The loop runs to the original length while the
            ' string is now shorter; Mid past the end returns "", which fails the digit test.
            If ("0" <= Mid$(strTempUL, key_len, 1) _
                And Mid$(strTempUL, key_len, 1) <= "9") Then
                If prev_equl = -1 Then
                    prev_equl = key_len
                ElseIf this_equl = -1 Then
                    this_equl = key_len
                    Exit For
                End If
            End If
        Next


        ' The loop ends at ul_len + 1 only if it never reached Exit For, that is, when fewer than
        ' two digits were found.
        If key_len = ul_len + 1 Then
            ErrorMessage = IDS_ERROR_10004
            m_lErrorNumber = 10004
            DecryptUL2 = False
            Exit Function
        End If

        '取出等号的位置
        lX = CLng(10 * (Asc(Mid$(strTempUL, prev_equl, 1)) - Asc("0")) + Asc(Mid$(strTempUL, this_equl, 1)) - Asc("0"))

        'strTempUL is key string, strKeyString is the UL string(1-Z)
        '取偏移代码
        lASCIILeft = CLng(Asc(Mid$(strTempUL, prev_equl + 1, 1)) - Asc("A")) 'Offset
        '删除偏移代码和等号
        strTempUL = Left$(strTempUL, prev_equl - 1) & Right$(strTempUL, Len(strTempUL) - this_equl)

        '求和
        For key_len = 1 To Len(strTempUL)
            lNum = lNum + Asc(Mid$(strTempUL, key_len, 1))
        Next
        ' The remaining characters' codes are summed modulo 26. The sum must equal the letter just
        ' after the first digit, counted from A, e.g. 'C' means 2. That span, from the first digit
        ' through the second, has already been cut out.
        lNum = lNum Mod 26

        '把偏移代码与求和后的数字对比看是否一至
        If lASCIILeft <> lNum Then
            ErrorMessage = IDS_ERROR_10004
            m_lErrorNumber = 10004
            DecryptUL2 = False
            Exit Function
        End If

        ' From here the caller's string holds the stripped text even if decoding later fails.
        strUL = strTempUL

        '// rotate the key string by lX positions
        next_base = CStr(Mid$(strKeyString, lX + 1, Len(strKeyString) - lX))
        ' The key string is rotated left by lX, the two-digit number formed from the first and
        ' second digits found, e.g. '1' and '7' give 17. The result starts at the 18th key
        ' character and moves the first 17 to the end.
        next_base = CStr(next_base & Mid$(strKeyString, 1, lX))

        s_offset = Len(strUL)
        a_offset = Len(next_base)

        '计算key-list要循环的次数,取最小的
        If s_offset < a_offset Then real_len = s_offset Else real_len = a_offset

        ' Only the overlapping length is decoded, as set just above from the shorter of the two
        ' strings.
        str_pos = 1

        Try


            ' The key is uppercased so each key character falls into the digit or A–Z value ranges
            ' below.
            next_base = UCase(next_base) '把密钥串变成大写
            '开始解码
            ' Decrypt the license string by substracting
            ' appropriate unique number.
            For lNum = 1 To real_len
                str_pos = 1
                ' The license character's index in "0-9A-Z" is found by a linear scan from the
                ' first position, so str_pos is 1-based (e.g. 'C' is 13).
                next_asc = Mid$(strBaseString, str_pos, 1)

                strASCIILeft = Mid$(strUL, lNum, 1)
                strASCIIRight = Mid$(next_base, lNum, 1)

                '顺序查找偏移量
                While next_asc <> strASCIILeft
                    str_pos = str_pos + 1
                    next_asc = Mid$(strBaseString, str_pos, 1)
                End While

                '密钥字符为数字
                If "0" <= strASCIIRight And strASCIIRight <= "9" Then
                    ' Digits give key values 0–9 and letters A–Z give 10–35, so each key character
                    ' is a base-36 digit.
                    equl_num = CLng(Asc(strASCIIRight) - Asc("0"))
                End If
                '密钥字符为字母
                If "A" <= strASCIIRight And strASCIIRight <= "Z" Then
                    equl_num = CLng(Asc(strASCIIRight) - Asc("A") + 10)
                End If


                '最后偏移后的值
                While equl_num <> 0
                    ' Stepping back equl_num places, wrapping from "0" (position 1) to "Z"
                    ' (position 36), subtracts the key value modulo 36. For example, 'C' with key
                    ' '5' gives '7', and '2' with key 'B' (11) wraps to 'R'.
                    If next_asc = "0" Then
                        str_pos = str_pos + 35
                        next_asc = Mid$(strBaseString, str_pos, 1)
                    Else
                        str_pos = str_pos - 1
                        next_asc = Mid$(strBaseString, str_pos, 1)
                    End If
                    equl_num = equl_num - 1
                End While

                '连接字符最终字符
                strUL = Left$(strUL, lNum - 1) & next_asc & Right$(strUL, Len(strUL) - lNum)

            Next

            '最后把特殊号替换掉
            strUL = Replace(strUL, "Z", ",")
            ' With the line above, the decoded Z and Y become the field separator "," and a dash,
            ' which is what AnalysisLicense2 splits on.
            strUL = Replace(strUL, "Y", "-")

            '转化最后所得的值
            '如果是数字减1位,如果是字母后退一位
            For lNum = 1 To Len(strUL)
                strASCIILeft = Mid$(strUL, lNum, 1)
                ' Every decoded digit is shifted down by one with '0' wrapping to '9', the reverse
                ' of MacUSN's shift; this applies to the whole string, numeric fields included.
                If "0" <= strASCIILeft And strASCIILeft <= "9" Then
                    strASCIILeft = Chr(Asc(strASCIILeft) - 1)
                    If strASCIILeft < "0" Then
                        strASCIILeft = "9"
                    End If
                End If
                ' Letters A–F are likewise shifted down with A wrapping to F; other letters pass
                ' through. For example, "1B0A" becomes "0A9F".
                If "A" <= strASCIILeft And strASCIILeft <= "F" Then
                    strASCIILeft = Chr(Asc(strASCIILeft) - 1)
                    If strASCIILeft < "A" Then
                        strASCIILeft = "F"
                    End If
                End If
                strUL = Left$(strUL, lNum - 1) & strASCIILeft & _
                        Right$(strUL, Len(strUL) - lNum)

            Next

        Catch ex As Exception
            ' Any exception during decoding reports 10003, as opposed to the 10004 format failures
            ' above.
            ErrorMessage = IDS_ERROR_10003
            m_lErrorNumber = 10003
            DecryptUL2 = False
        End Try


    End Function

    '----------------------------------------------------------
    ' Function: setDefaultValue
    ' Params  : strUSN  - return License certified unique serial number
    '           strExpireDate - return license expire date
    '           strTimeOutDate- return license timeout date
    '           lOnlineUsers - return number of online users
    '           lMaxProj- return number of max projects
    '           lMaxUser- return number of max users
    '           lAccessNumb- return number of user access db
    '           lMssqlNumb - return number of user access client db
    '           lExpireDay - return number of user operate database
    '           lToolPermit- return user operate database permission
    '           bIFTimeOut - return license has timeout
    '           bIFExpire - return license has expire
    ' Return  :  1
    ' Purpose :  set default value
    '----------------------------------------------------------
    Public Function setDefaultValue(ByRef strUSN As String, ByRef strExpireDate As String, ByRef strTimeOutDate As String, ByRef lOnlineUsers As Long, _
            ByRef lMaxProj As Long, ByRef lMaxUser As Long, ByRef lAccessNumb As Long, ByRef lMssqlNumb As Long, ByRef lExpireDay As Long, ByRef lToolPermit As Long, ByRef bIFTimeOut As Boolean, ByRef bIFExpire As Boolean) As Long
        ' Always returns 1; the outputs, not the return value, carry the fallback license.
        setDefaultValue = 1

        strUSN = ""
        strExpireDate = "XXXX-XX-XX"
        strTimeOutDate = "XXXX-XX-XX"

        lOnlineUsers = 5
        lMaxProj = 3
        lMaxUser = 4
        lAccessNumb = 1
        lMssqlNumb = 1
        lExpireDay = 30
        lToolPermit = 1

        ' Both flags are set, so on any failure the caller sees the license as timed out and
        ' expired, with dates shown as "XXXX-XX-XX".
        bIFTimeOut = True
        bIFExpire = True

    End Function

#End Region

#Region "获取唯一标试码，制定自己的序列号生成方法"

    '重写获取电脑序列号函数，增加唯一性
    Public Function MacUSN() As String
        Dim sc, sKey As String
        Dim I As Long
        Dim strTemp As String

        ' Queries WMI for every network adapter configuration; this needs System.Management and
        ' fails on hosts without WMI, which CheckUSN catches.
        Dim sClass As New Management.ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim sObject As Management.ManagementObject
        Dim sInstances As Management.ManagementObjectCollection = sClass.GetInstances
        Dim sMacAddress As String = ""
        For Each sObject In sInstances
            ' Every IP-enabled adapter overwrites the previous one, so the MAC address used is
            ' from the last one enumerated.
            If CBool(sObject("IPEnabled")) Then
                sMacAddress = UCase(Replace$(sObject("MacAddress").ToString, ":", ""))
            End If
        Next

        ' With no IP-enabled adapter the message is set but no error number, and the empty string
        ' is still returned and shifted to an empty serial.
        If "" = sMacAddress Then
            ErrorMessage = IDS_ERROR_10001
        End If

        strTemp = ""
        For I = 1 To Len(sMacAddress)
            sc = Mid$(sMacAddress, I, 1)
            ' Each digit moves up one with '9' wrapping to '0', and A–F move up with F wrapping to
            ' A, e.g. "0A9F" gives "1B0A". DecryptUL2 applies the reverse shift.
            If ("0" <= sc And sc <= "9") Then
                sc = Chr(Asc(sc) + 1)
                If Asc(sc) > Asc("9") Then sc = "0"
            End If
            If ("A" <= sc And sc <= "F") Then
                sc = Chr(Asc(sc) + 1)
                If Asc(sc) > Asc("F") Then sc = "A"
            End If
            strTemp = strTemp & sc
        Next I

        MacUSN = strTemp
    End Function


#End Region

End Class
