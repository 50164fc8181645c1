' Builds HTML and plain text for pages: a state icon whose tooltip shows lock and pause details,
' HTML-to-text and text-to-HTML conversion, fixed date-time formats, and localized strings. Every
' string shown to users comes through getRes, which sends the category and code to
' getResourceValue with either gLang() or a checked override language. The functions share no
' state, and each builds its result only from its arguments and resource lookups.
Partial Public Module utils

    Public Function getStateImgHtml(ByVal sInfoCode As Object, ByVal sState As Object, ByVal sLockUguid As Object, ByVal sLockTime As Object, ByVal sPauseState As Object, ByVal sPauseUguid As Object, ByVal sPauseTime As Object)
        Dim sReturn, sImgName, sImgText
        ' The icon name comes from the lowercased state code, so "A" gives "state_a.gif"; a lock
        ' or a pause later replaces it with close.gif.
        sImgName = "state_" & LCase(sState) & ".gif"
        sImgText = getRes("mytask_res", "ptMYTSK_STATE") & getRes("pub_res", "gsColonTip")
        If sState = "P" Then
            sImgText = sImgText & getRes("pub_res", "ptWORK_STATE1")
        Else
            ' State "P" takes its label from a fixed resource, and any other state is looked up
            ' through getCollInfo under sInfoCode.
            sImgText = sImgText & getCollInfo(sInfoCode, sState, "")
        End If
        ' Lock text is added before pause text, so a row that is both locked and paused shows both
        ' lines, in that order, after the state line.
        If sLockUguid <> "" Then
            sImgName = "close.gif"
            sImgText = sImgText & vbCrLf & getRes("ptest_res", "ptPPRM_NOEDITMGS1") & getUserValue(sLockUguid, "uname") & "<" & sLockTime & ">" & getRes("ptest_res", "ptPPRM_NOEDITMSG2")
        End If
        If sPauseState <> "" Then
            sImgName = "close.gif"
            sImgText = sImgText & vbCrLf & SFormat1(getRes("pub_res", "gs_PAUSING"), getUserValue(sPauseUguid, "uname") & "<" & sPauseTime & ">")
            sImgText = sImgText & vbCrLf & getRes("pub_res", "PauseState") & getRes("pub_res", "gsColonTip") & getCollInfo(sInfoCode, sPauseState, "")
        End If

        ' The tooltip passes through HtmlEncode before it goes into the double-quoted title
        ' attribute, because user names and times are joined into it.
        sReturn = "<img src='../images/" & sImgName & "' title=""" & HtmlEncode(sImgText) & """>"
        Return sReturn
    End Function
    Public Function ConvertHTML2Text(ByVal strText)
        'HTMLTAG转换成文本

        '例如将单纯包含HTMLTAG(无文本)的,变无内容
        '如将<br>变为回车符,将&nbsp;变为空格

        Dim sHtmlTag, sReturStr, iPos1, iPos2, sTagName, bIsBgnTag
        Dim bIsDel, iPos3
        ' Each name sits between semicolons, so the lookup below matches whole names only; "B"
        ' cannot match inside "BODY".
        sHtmlTag = ";BR;P;OL;LI;UL;FONT;B;STRONG;U;EM;I;!--;!DOCTYPE;A;" & _
                "ACRONYM;ADDRESS;APPLET;AREA;BASE;BASEFONT;BGSOUND;BIG;BLOCKQUOTE;BODY;" & _
                "BUTTON;CAPTION;CENTER;CITE;CODE;COL;COLGROUP;COMMENT;DD;DEL;DFN;DIR;DIV;DL;" & _
                "DT;EMBED;FIELDSET;FORM;FRAME;FRAMESET;HEAD;H1;H2;H3;H4;H5;H6;HR;HTML;IFRAME;" & _
                "IMG;INPUT;INS;ISINDEX;KBD;LABEL;LAYER;LAGEND;LINK;LISTING;MAP;MARQUEE;MENU;" & _
                "META;NOBR;NOFRAMES;NOSCRIPT;OBJECT;OPTION;PARAM;PLAINTEXT;PRE;Q;S;SAMP;SCRIPT;" & _
                "SELECT;SMALL;SPAN;STRIKE;STYLE;SUB;SUP;TABLE;TBODY;TD;TEXTAREA;TFOOT;TH;" & _
                "THEAD;TITLE;TR;TT;VAR;WBR;XMP;"

        Dim strTemp As Object
        strTemp = strText

        iPos1 = InStr(strTemp, "<")
        While iPos1 > 0
            iPos2 = InStr(iPos1 + 1, strTemp, ">")
            If iPos2 > 0 Then
                sTagName = Mid(strTemp, iPos1 + 1, iPos2 - iPos1 - 1)
                ' Line breaks inside a tag are turned into spaces first, so a name followed by a
                ' newline is still cut at the first space.
                sTagName = Replace(Replace(sTagName, Chr(13), " "), Chr(10), " ")
                iPos3 = InStr(sTagName, " ")

                If iPos3 > 0 Then
                    sTagName = Left(sTagName, iPos3 - 1)
                End If
                ' Self-closing forms reduce to the bare name: "br/" becomes "br", and "<br />" was
                ' already cut to "br" at the space.
                If Len(sTagName) > 1 And Right(sTagName, 1) = "/" Then
                    sTagName = Left(sTagName, Len(sTagName) - 1)
                End If

                If Left(sTagName, 1) = "/" Then
                    sTagName = Mid(sTagName, 2)
                    bIsBgnTag = False
                Else
                    bIsBgnTag = True
                End If

                If InStr(1, sHtmlTag, ";" & sTagName & ";", vbTextCompare) > 0 Then
                    bIsDel = True
                    If bIsBgnTag Then
                        ' For these opening tags, everything up to the '>' of the matching close
                        ' tag is removed too, so "a<script>x</script>b" gives "ab".
                        If InStr(1, ";APPLET;EMBED;FRAMESET;HEAD;NOFRAMES;NOSCRIPT;OBJECT;SCRIPT;STYLE;", ";" & sTagName & ";", vbTextCompare) > 0 Then
                            ' If no close tag follows, this default makes the whole rest of the
                            ' string be dropped.
                            iPos2 = Len(strTemp)
                            iPos3 = InStr(iPos1 + 1, strTemp, "</" & sTagName, vbTextCompare)
                            If iPos3 > 0 Then
                                iPos3 = InStr(iPos3 + 1, strTemp, ">")
                            End If
                            If iPos3 > 0 Then
                                iPos2 = iPos3
                            End If
                        End If
                    End If
                Else
                    bIsDel = False
                End If

                If bIsDel Then
                    sReturStr = sReturStr & Left(strTemp, iPos1 - 1)

                    ' Only BR leaves a line break behind, and other removed tags leave nothing, so
                    ' "x<p>y" gives "xy".
                    If LCase(sTagName) = "br" Then
                        sReturStr = sReturStr & vbCrLf
                    End If

                    strTemp = Mid(strTemp, iPos2 + 1)
                Else
                    ' An unknown or non-tag '<' is kept, and scanning resumes just after it, so
                    ' "1<2>3" stays unchanged.
                    sReturStr = sReturStr & Left(strTemp, iPos1)
                    strTemp = Mid(strTemp, iPos1 + 1)
                End If
            Else
                ' A '<' with no later '>' ends the scan, and the rest of the string is copied as
                ' it is.
                sReturStr = sReturStr & strTemp
                strTemp = ""
            End If

            iPos1 = InStr(strTemp, "<")
        End While

        sReturStr = sReturStr & strTemp

        ' Only &nbsp; is decoded, and only after the tags are gone. Other entities stay encoded.
        sReturStr = Replace(sReturStr, "&nbsp;", " ")

        ConvertHTML2Text = sReturStr
    End Function
    Public Function ConvertText2HTML(ByVal strText)
        ' Text that already holds <br> or <p>, in any case, is taken as HTML and returned as is;
        ' only CR+LF pairs become <BR>, and a lone LF is kept.
        If InStr(UCase(strText), "<BR>") > 0 Then
            ConvertText2HTML = strText
        ElseIf InStr(UCase(strText), "<P>") > 0 Then
            ConvertText2HTML = strText
        Else
            ConvertText2HTML = Replace(strText, Chr(13) & Chr(10), "<BR>")
        End If
    End Function
    Public Function ConvertText2HTML2(ByVal strText)
        ' Same logic as ConvertText2HTML, so the two give the same output for any input.
        If InStr(UCase(strText), "<BR>") > 0 Then
            ConvertText2HTML2 = strText
        ElseIf InStr(UCase(strText), "<P>") > 0 Then
            ConvertText2HTML2 = strText
        Else
            ConvertText2HTML2 = Replace(strText, Chr(13) & Chr(10), "<BR>")
        End If
    End Function
    Public Function FmtTime100(ByVal strTime)
        If IsDate(strTime) Then
            ' A value with a zero time part prints as a date only; month 3 and day 5 become "03"
            ' and "05" through Right("00" & n, 2).
            If Hour(strTime) = 0 And Minute(strTime) = 0 And Second(strTime) = 0 Then
                FmtTime100 = Year(strTime) & "-" & Right("00" & Month(strTime), 2) & "-" & (Right("00" & Day(strTime), 2))
            Else
                FmtTime100 = Year(strTime) & "-" & Right("00" & Month(strTime), 2) & "-" & (Right("00" & Day(strTime), 2)) & " " & Right("00" & Hour(strTime), 2) & ":" & Right("00" & Minute(strTime), 2) & ":" & Right("00" & Second(strTime), 2)
            End If
        Else
            ' Anything IsDate rejects, including an empty value, is returned unchanged.
            FmtTime100 = strTime
        End If
    End Function
    Public Function FmtTime300(strTime)
        If IsDate(strTime) Then
            ' Unlike FmtTime100, the time is always printed, even when it is all zeros.
            FmtTime300 = Year(strTime) & "-" & Right("00" & Month(strTime), 2) & "-" & (Right("00" & Day(strTime), 2)) & " " & Right("00" & Hour(strTime), 2) & ":" & Right("00" & Minute(strTime), 2) & ":" & Right("00" & Second(strTime), 2)
        Else
            FmtTime300 = strTime
        End If
    End Function
    Public Function FmtTime200(strTime)
        If IsDate(strTime) Then
            If Hour(strTime) = 0 And Minute(strTime) = 0 And Second(strTime) = 0 Then
                ' No zero padding here, so month 3 prints as "3", and the output is not
                ' fixed-width.
                FmtTime200 = Year(strTime) & "-" & Month(strTime) & "-" & Day(strTime)
            Else
                FmtTime200 = Year(strTime) & "-" & Month(strTime) & "-" & Day(strTime) & " " & Hour(strTime) & ":" & Minute(strTime) & ":" & Second(strTime)
            End If
        Else
            FmtTime200 = strTime
        End If
    End Function

    Public Function getRes(ByVal sCate, ByVal sCode)
        getRes = getResourceValue(sCate, gLang(), sCode)
    End Function
    Public Function getRes(ByVal sCate, ByVal sCode, ByVal sdeflang)
        ' Joining with "" turns a null override into an empty string, so both a missing language
        ' and one that checkLanguage rejects fall back to gLang().
        If sdeflang & "" <> "" Then
            If checkLanguage(sdeflang) Then
                getRes = getResourceValue(sCate, sdeflang, sCode)
            Else
                getRes = getResourceValue(sCate, gLang(), sCode)
            End If
        Else
            getRes = getResourceValue(sCate, gLang(), sCode)
        End If
    End Function
    Public Function LOCALCHARSET()
        LOCALCHARSET = getRes("pub_res", "LOCALCHARSET")
    End Function

    Public Function glUploadLimit() As Long
        ' The registry value is tested as a Boolean: when it is true the limit is 65535, otherwise
        ' 10485760.
        If getRegInfo("TimeOut") Then
            glUploadLimit = 65535
        Else
            glUploadLimit = 10485760
        End If
    End Function


End Module
