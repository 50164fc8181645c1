' Builds HTML fragments for a paged, sortable list page and composes the SQL that picks checked
' daily entries for a report. GetPageGuid writes the pager cells and DspSort writes a sortable
' column header. Both emit links to the client-side functions gotopage and selectsort, so the page
' using them must define those functions and Jump_onclick. MakeMonRptSql fills a default
' current-month range back into its ByRef date arguments. ExecuteSearch runs a built query and
' ends the response if it fails.
Imports seldenix.common
Imports System.Web

Partial Public Class daily
    ''' <summary>
    ''' Returns two table cells. The first holds the page summary. The second holds first, previous,
    ''' next and last links plus a jump box. For example, with iCurPage 3 of 5 pages it links to
    ''' gotopage(1), gotopage(2), gotopage(4) and gotopage(5).
    ''' </summary>
    Public Function GetPageGuid(ByVal mlngTotalRds, ByVal mlngTotalPgs, ByVal iCurPage)
        Dim strPageGuid
        strPageGuid = "<td height=20 align=left>"
        strPageGuid = strPageGuid & utils.getRes("pub_res", "gsPAGES") & "</td>" & vbCrLf
        strPageGuid = strPageGuid & vbTab & "<td  height=16 align=right>"
        '输出分页信息
        strPageGuid = utils.SFormat(strPageGuid, mlngTotalRds, iCurPage, mlngTotalPgs)
        '页码链接..第一页
        If iCurPage <= 1 Then
            strPageGuid = strPageGuid & utils.getRes("pub_res", "gsLNK_FSTPAGE")
        ElseIf iCurPage > 1 Then
            strPageGuid = strPageGuid & "<a  href='javascript:gotopage(1);'>" & utils.getRes("pub_res", "gsLNK_FSTPAGE") & "</a>"
        End If
        strPageGuid = strPageGuid & "&nbsp;"
        '页码链接..上一页
        If iCurPage <= 1 Then
            strPageGuid = strPageGuid & utils.getRes("pub_res", "gsLNK_PREPAGE")
        ElseIf iCurPage > 1 Then
            strPageGuid = strPageGuid & "<a  href='javascript:gotopage(" & (iCurPage - 1) & ");'>" & utils.getRes("pub_res", "gsLNK_PREPAGE") & "</a>"
        End If
        strPageGuid = strPageGuid & "&nbsp;"
        '页码链接..下一页
        If iCurPage >= mlngTotalPgs Then
            strPageGuid = strPageGuid & utils.getRes("pub_res", "gsLNK_NXTPAGE")
        Else
            strPageGuid = strPageGuid & "<a  href='javascript:gotopage(" & (iCurPage + 1) & ");'>" & utils.getRes("pub_res", "gsLNK_NXTPAGE") & "</a>"
        End If
        strPageGuid = strPageGuid & "&nbsp;"
        '页码链接..最后一页
        If iCurPage >= mlngTotalPgs Then
            strPageGuid = strPageGuid & utils.getRes("pub_res", "gsLNK_LSTPAGE")
        Else
            strPageGuid = strPageGuid & "<a  href='javascript: gotopage(" & mlngTotalPgs & ");'>" & utils.getRes("pub_res", "gsLNK_LSTPAGE") & "</a>"
        End If
        strPageGuid = strPageGuid & "&nbsp;&nbsp;"

        ' The jump box starts at the current page and takes at most three characters. Because
        ' onclick returns Jump_onclick's result, a false result stops the image input from
        ' submitting.
        strPageGuid = strPageGuid & utils.getRes("pub_res", "gsGO_PAGE") & "<input type=text class=input id=""cpg"" name=""cpg"" style='width:20px' maxlength=3 value=" & iCurPage & " >" & utils.getRes("pub_res", "gsPAGE") & "<input type='image' src=""../images/go.gif""  onclick=""return Jump_onclick();"" id='image'1 name='image'1>"
        strPageGuid = strPageGuid & "</TD>"
        GetPageGuid = strPageGuid
    End Function
    ''' <summary>
    ''' The sign of sOrderBy encodes direction for column i. If it equals i, the header shows an up
    ''' arrow and links to -i. If it equals -i, it shows a down arrow and links to i. Otherwise it
    ''' shows no arrow and links to -i. For example, with i 2 and sOrderBy 2 the link calls
    ''' selectsort('-2').
    ''' </summary>
    Public Function DspSort(ByVal sOrderBy, ByVal strTbtitle, ByVal i)
        Dim sUpImg, sDnImg, strHtml
        sUpImg = "<span style='font-family:Marlett;'>5</span>"
        sDnImg = "<span style='font-family:Marlett;'>6</span>"
        ' CInt throws if a present value is not numeric.
        If Not sOrderBy Is Nothing Then
            sOrderBy = CInt(sOrderBy)
        End If
        If sOrderBy = i Then
            strHtml = strHtml & "<a href=javascript:selectsort('" & -i & "');>"
            strHtml = strHtml & strTbtitle
            strHtml = strHtml & sUpImg
        ElseIf sOrderBy = -i Then
            strHtml = strHtml & "<a href=javascript:selectsort('" & i & "');>"
            strHtml = strHtml & strTbtitle
            strHtml = strHtml & sDnImg
        Else
            strHtml = strHtml & "<a href=javascript:selectsort('" & -i & "');>"
            strHtml = strHtml & strTbtitle
        End If
        strHtml = strHtml & "</a>"
        DspSort = strHtml
    End Function
    '*****************************************************
    '功能:根据查询条件，组合sql语句
    '参数:	strUguid:用户guid,
    '       strPguid:项目guid
    '		strStartDate:查询开始时间
    '		strFinishDate:查询截止时间
    '		strSql:待执行的sql语句
    Public Function MakeMonRptSql(ByVal strUguid, ByVal strPguid, ByRef strStartDate, ByRef strFinishDate, ByRef strSql) As Integer
        Dim rsProjResp, iLoop, strPguidList

        '根据用户和项目过滤
        If (strUguid = "" Or strUguid Is Nothing) And (strPguid = "" Or strPguid Is Nothing) Then
            If utils.getPerm("", "sys_paddnew") Then
                strUguid = "all"
                strSql = "select gguid from daily_taskcontent where checkstate = 'Y' "
            Else
                strSql = "select gguid from daily_taskcontent where checkstate = 'Y' and uguid = '" & utils.getLoginInfo("gguid") & "'"
            End If
        Else
            If strUguid = "all" Then
                strSql = "select gguid from daily_taskcontent where checkstate = 'Y' "
            Else
                strSql = "select gguid from daily_taskcontent where checkstate = 'Y' and uguid = " & utils.SqlEncode(strUguid)
            End If
            If strUguid = "all" Then
                strSql = "select gguid from daily_taskcontent where checkstate = 'Y' "
            End If
            If strPguid <> "" And strPguid Is Nothing = False Then
                strSql = strSql & " and pguid = " & utils.SqlEncode(strPguid)
            End If
            '如果设置了只看自己项目的日报，则看自己负责的所有的项目list，过滤掉不是自己的工程的日报
            If utils.getConfigInfo("sys_viewotherproject") <> "Y" Then
                rsProjResp = utils.getAllUProjList(utils.getLoginInfo("gguid"), "", True)
                strPguidList = Split(rsProjResp, ",")
                If IsArray(strPguidList) Then
                    If UBound(strPguidList, 1) >= 0 Then
                        strSql = strSql & " and ("
                        For iLoop = 0 To UBound(strPguidList, 1)
                            If (iLoop <> 0) Then
                                strSql = strSql & " or "
                            End If
                            strSql = strSql & " pguid=" & utils.SqlEncode(strPguidList(iLoop))
                        Next
                        strSql = strSql & " )"
                    End If
                End If
            End If
        End If
        '查询某段时间的数据
        If Not (IsDate(strStartDate)) Or Not (IsDate(strFinishDate)) Then
            strStartDate = Year(Date.Now().Date) & "-" & Month(Date.Now().Date) & "-1"
            strFinishDate = DateAdd("d", -1, DateAdd("m", 1, CDate(strStartDate)))
        End If
        strSql = strSql & " and inputdate >= " & utils.SDateTimeEnc(strStartDate)
        strSql = strSql & " and inputdate <= " & utils.SDateTimeEnc(strFinishDate)
        MakeMonRptSql = 0
    End Function
    ''' <summary>
    ''' Fields 3 and 4 of each category row are parallel comma lists of codes and descriptions. If
    ''' their counts differ, the function returns -1 and leaves the outputs unset. lStrLen gets one
    ''' slot per row plus a final slot holding the total: rows of 2 and 3 codes give {2, 3, 5}.
    ''' </summary>
    Public Function GetWorkCate(ByRef arrWCCode, ByRef arrWCDesc, ByRef lStrLen)
        Dim rsWCategory, iLoop, arrTmp
        Dim arrCode, arrDesc, arrLen
        rsWCategory = utils.getWorkCateList()
        Dim iUbound
        iUbound = UBound(rsWCategory, 1)
        ReDim arrCode(iUbound)
        ReDim arrDesc(iUbound)
        ReDim arrLen(iUbound + 1)
        iLoop = 0
        ' iLoop follows the enumeration order, so each row's arrays line up with its index.
        For Each arrTmp In rsWCategory
            arrCode(iLoop) = Split(arrTmp(3) & "", ",")
            arrDesc(iLoop) = Split(arrTmp(4) & "", ",")
            If UBound(arrCode(iLoop), 1) <> UBound(arrDesc(iLoop), 1) Then
                GetWorkCate = -1
                Exit Function
            End If
            arrLen(iLoop) = UBound(arrCode(iLoop), 1) + 1
            If arrLen(iLoop) = 0 Then
                arrLen(iUbound + 1) = arrLen(iUbound + 1) + 1
            Else
                arrLen(iUbound + 1) = arrLen(iUbound + 1) + arrLen(iLoop)
            End If
            iLoop = iLoop + 1
        Next
        arrWCCode = arrCode
        arrWCDesc = arrDesc
        lStrLen = arrLen
        GetWorkCate = 0
    End Function


    Public Function ExecuteSearch(ByVal strSql, ByRef objRst)
        Dim strMsg
        strMsg = ""
        ' OpenDbRst fills objRst by reference. A nonzero result writes the localized error and
        ' ends the response, so later code does not run.
        If Database.OpenDbRst(strMsg, strSql, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
    End Function

End Class
