' Builds a project trend report made of bar charts. getTotalTaskTreeHtmlTrend chooses which
' project ids to show: either the single page-level mPguid, or every project from getProjList that
' passes an ownership or permission test and then IsValidProject. It passes those ids to
' GetProjectOutTrend. That function splits the range from sDtstart to sDtend into date buckets
' with GetProjectDateArray, fills five chart objects with one label per project and one data slot
' per project and bucket, and writes them to the response. sDtstart, sDtend, iMaxBarCount and
' objVML1 to objVML5 are page state these functions read.
Imports System.Data.SqlClient

Imports seldenix.common
Imports db2000.xdb
Imports seldenix.xdoc
Imports System.Web
Imports System.Web.UI

Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Web.SessionState
Imports System.Math
Imports Microsoft.Office.Interop

Imports Microsoft.Office.Core

Imports System.Runtime.InteropServices
Partial Class prm_task_history_report
    Inherits System.Web.UI.Page

    '带有时间趋势的项目搜索取得总任务书
    Function getTotalTaskTreeHtmlTrend(ByVal uguid, ByVal sUserList, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByVal oselected)
        Dim projlist
        Dim projitem
        Dim p
        Dim arrProjList() As Object
        Dim Count
        Count = 0
        Dim item
        Dim bIsValid
        Dim AllProjlist
        ' With no fixed project id, every project from getProjList is tested. Otherwise only
        ' mPguid is considered, and it still has to pass IsValidProject.
        If mPguid & "" = "" Then
            oselected = False
            AllProjlist = getUProjList(uguid) ''' 用户有权限操作的项目
            projlist = getProjList()
            For Each projitem In projlist
                p = projitem(0)
                ' bIsValid starts False for each project. It becomes True when column 4 equals
                ' uguid, or when column 6 is "Y" and the user holds sys_paddnew or appears in the
                ' authorized list. Projects matching neither branch are skipped.
                bIsValid = False
                ''''''''''''''''''''''''''''''''''''
                ''''''权限优先,直接添加进来'''''''
                ''''''''''''''''''''''''''''''''''''

                If projitem(4) = uguid Then
                    bIsValid = True

                ElseIf projitem(6) = "Y" Then
                    '项目不是自己任意新建的项目才用以下判断
                    '没有新建权限则如下判断
                    '判断是自发工程
                    '比较用户是否有项目编辑权限
                    '没有就是无权限,下个循环

                    '自己任意新建项目有权限进行任意操作
                    If getUPerm(uguid, "", "sys_paddnew") Then
                        bIsValid = True
                    Else

                    '在授权用户中一个一个比较
                    For Each item In AllProjlist
                        ' AllProjlist rows carry the project id in column 0 and a flag in column
                        ' 1. When bonlyvalid is set, a matching row grants access only if its flag
                        ' is "Y" in any letter case.
                        If item(0) & "" = p Then
                            If Not (bonlyvalid) _
                            Or (bonlyvalid And (UCase(item(1)) = "Y")) Then
                                bIsValid = True
                            End If
                        End If
                    Next
                    End If
                End If

                ' Accepted ids are appended by growing the array one slot at a time. If none pass,
                ' arrProjList stays Nothing, IsArray fails in GetProjectOutTrend and no chart is
                ' written.
                If bIsValid And IsValidProject(sUserList, p) Then
                    ReDim Preserve arrProjList(Count)
                    arrProjList(Count) = p
                    Count = Count + 1
                End If


            Next

        Else
            '直接设定的工程
            If IsValidProject(sUserList, mPguid) Then
                ReDim Preserve arrProjList(Count)
                arrProjList(Count) = mPguid
                Count = Count + 1
            End If
        End If

        '链接到带时间趋势的绘图
        GetProjectOutTrend(arrProjList)
    End Function

    Function GetProjectOutTrend(ByVal arrProjList)
        Dim sSQL As String


        Dim oDiffDate
        Dim oDiffStartDate

        Dim oDiffActdur

        Dim oValue
        Dim oWorkTime

        Dim objProj
        Dim objDiffDate
        Dim arrDateList

        Dim sDate
        Dim iXAxisNumber
        Dim iYAxisNumber
        Dim idx
        Dim idx2
        Dim strBar

        sSQL = ""

        ' Each entry is a two-element array of bucket start and bucket end dates. Only the end
        ' date is used below.
        arrDateList = GetProjectDateArray(sDtstart, sDtend)

        ' Both lists must exist; otherwise the function writes nothing to the response.
        If (IsArray(arrDateList) And IsArray(arrProjList)) Then
            '初始化虚拟展示层
            '值域定义
            objVML1.gsVMLNormalLegnd = getRes("plan_res", "planchangetimes")
            objVML1.gsVMLXcoordinateText = getRes("plan_res", "planchangetimes")
            objVML1.gsVMLYcoordinateText = getRes("plan_res", "ptProjName")
            objVML1.gsVMLNormalColor = "#eeaa11"
            objVML1.gbVMLShowBarText = True

            '值域定义
            objVML2.gsVMLNormalLegnd = getRes("plan_res", "ptPlanEndDT")
            objVML2.gsVMLXcoordinateText = getRes("plan_res", "ptPlanEndDT")
            objVML2.gsVMLYcoordinateText = getRes("plan_res", "ptProjName")
            objVML2.gsVMLNormalColor = "#98C1F6"
            objVML2.gbVMLShowBarText = True

            '值域定义
            objVML3.gsVMLNormalLegnd = getRes("infolist_res", "DATESTYLE_DSNORMAL")
            objVML3.gsVMLXcoordinateText = getRes("infolist_res", "DATESTYLE_DSNORMAL")
            objVML3.gsVMLYcoordinateText = getRes("plan_res", "ptProjName")
            objVML3.gsVMLNormalColor = "#9999FF"
            objVML3.gbVMLShowBarText = True

            '值域定义
            objVML4.gsVMLNormalLegnd = getRes("plan_res", "ptPlanDur")
            objVML4.gsVMLXcoordinateText = getRes("plan_res", "ptPlanDur")
            objVML4.gsVMLYcoordinateText = getRes("plan_res", "ptProjName")
            objVML4.gsVMLNormalColor = "#33CCCC"
            objVML4.gbVMLShowBarText = True

            '值域定义(任务实际工作时间)
            objVML5.gsVMLNormalLegnd = getRes("pman_res", "msWork_WorkTime")
            objVML5.gsVMLXcoordinateText = getRes("pman_res", "msWork_WorkTime")
            objVML5.gsVMLYcoordinateText = getRes("plan_res", "ptProjName")
            objVML5.gsVMLNormalColor = "#DDA0DD"
            objVML5.gbVMLShowBarText = True

            '标题定义
            iYAxisNumber = UBound(arrProjList)
            ' One label per project and one data slot per project per bucket. With 3 projects and
            ' 4 buckets, iYAxisNumber is 2 and iXAxisNumber is 4*3-1 = 11, giving 12 slots.
            iXAxisNumber = (UBound(arrDateList) + 1) * (iYAxisNumber + 1) - 1


            ReDim objVML1.garrVMLLabel(iYAxisNumber)
            ReDim objVML2.garrVMLLabel(iYAxisNumber)
            ReDim objVML3.garrVMLLabel(iYAxisNumber)
            ReDim objVML4.garrVMLLabel(iYAxisNumber)
            ReDim objVML5.garrVMLLabel(iYAxisNumber)

            '数据区域
            ReDim objVML1.garrVMLData(iXAxisNumber)
            ReDim objVML1.garrVMLBarLabel(iXAxisNumber)
            ReDim objVML2.garrVMLData(iXAxisNumber)
            ReDim objVML2.garrVMLBarLabel(iXAxisNumber)
            ReDim objVML3.garrVMLData(iXAxisNumber)
            ReDim objVML3.garrVMLBarLabel(iXAxisNumber)
            ReDim objVML4.garrVMLData(iXAxisNumber)
            ReDim objVML4.garrVMLBarLabel(iXAxisNumber)
            ReDim objVML5.garrVMLData(iXAxisNumber)
            ReDim objVML5.garrVMLBarLabel(iXAxisNumber)


            ' idx indexes project labels. idx2 runs over all data slots and is never reset between
            ' projects.
            idx = 0
            idx2 = 0
            '项目标题
            For Each objProj In arrProjList
                '项目标题
                strBar = getProjValue(objProj, "pname")

                objVML1.garrVMLLabel(idx) = strBar
                objVML2.garrVMLLabel(idx) = strBar
                objVML3.garrVMLLabel(idx) = strBar
                objVML4.garrVMLLabel(idx) = strBar
                objVML5.garrVMLLabel(idx) = strBar
                idx = idx + 1

                '填充表N个项目数据
                For Each objDiffDate In arrDateList
                    '取值
                    GetProjectDiffValue(objProj, sDtstart, objDiffDate(1), oDiffDate, oDiffStartDate, oDiffActdur, oValue, oWorkTime)
                    '时间段内工作数量
                    sDate = FmtTimeVML(sDtstart) & " ~ " & FmtTimeVML(objDiffDate(1))


                    ' Slots are filled project by project, so project k and bucket j land at
                    ' k*bucketCount + j, in the same order as garrVMLLabel. Each bucket is
                    ' measured from sDtstart to that bucket's end date, so every bar shows a
                    ' running value up to that date rather than the bucket alone.
                    objVML1.garrVMLData(idx2) = oValue
                    objVML1.garrVMLBarLabel(idx2) = sDate

                    objVML2.garrVMLData(idx2) = oDiffDate
                    objVML2.garrVMLBarLabel(idx2) = sDate

                    objVML3.garrVMLData(idx2) = oDiffStartDate
                    objVML3.garrVMLBarLabel(idx2) = sDate

                    objVML4.garrVMLData(idx2) = oDiffActdur
                    objVML4.garrVMLBarLabel(idx2) = sDate

                    objVML5.garrVMLData(idx2) = oWorkTime
                    objVML5.garrVMLBarLabel(idx2) = sDate

                    idx2 = idx2 + 1
                Next
            Next


            ' Charts are written in the order 1, 4, 5, 2, 3, each centered and followed by a line
            ' break.
            Response.Write("<center>")
            objVML1.VMLWriteBarChart()
            Response.Write("</center><br>")

            Response.Write("<center>")
            objVML4.VMLWriteBarChart()
            Response.Write("</center><br>")

            Response.Write("<center>")
            objVML5.VMLWriteBarChart()
            Response.Write("</center><br>")

            Response.Write("<center>")
            objVML2.VMLWriteBarChart()
            Response.Write("</center><br>")

            Response.Write("<center>")
            objVML3.VMLWriteBarChart()
            Response.Write("</center><br>")
        End If
    End Function

    Function GetProjectDateArray(ByVal sDateStart, ByVal sDateEnd)
        Dim arrDate(1)
        Dim arrDateList() As Object
        Dim i, iDiffg
        Dim iDay
        Dim sDate

        ' iDay is the day difference. The range covers iDay + 1 calendar days, which are split
        ' into buckets of sDate days each.
        iDay = DateDiff(DateInterval.Day, CDate(sDateStart), CDate(sDateEnd))
        ' Below the bar limit every day gets its own bucket, with a step of 1.
        If iDay < iMaxBarCount Then
            iDiffg = iDay + 1
            sDate = 1
        Else
            ' The step rounds iDay / iMaxBarCount, and a leftover partial bucket adds one more.
            ' For example, with iMaxBarCount of 10 and iDay of 25, the step is CLng(3.0) = 3 and
            ' 26 \ 3 = 8. The remainder is 2, so there are 9 buckets.
            sDate = CLng(iDay / iMaxBarCount + 0.5)
            iDiffg = CLng((iDay + 1) \ sDate)
            If ((iDay + 1) Mod sDate <> 0) Then
                iDiffg = iDiffg + 1
            End If
        End If
        ReDim arrDateList(iDiffg - 1)
        ' Every bucket except the last covers exactly sDate days: bucket i runs from start +
        ' i*sDate to start + (i+1)*sDate - 1.
        For i = 0 To iDiffg - 2

            arrDate(0) = DateAdd(DateInterval.Day, i * sDate, sDateStart)
            arrDate(1) = DateAdd(DateInterval.Day, (i + 1) * sDate - 1, sDateStart)

            ' arrDate is reused on every pass, so each entry must be a copy. Without Clone every
            ' entry would point to the same array and hold the last dates written.
            arrDateList(i) = arrDate.Clone
        Next

        ' After the loop i equals iDiffg - 1, or 0 when there is a single bucket. The last bucket
        ' ends at sDtend and takes the remainder; in the example above it runs from start + 24 to
        ' start + 25.
        arrDate(0) = DateAdd(DateInterval.Day, i * sDate, sDateStart)
        arrDate(1) = CDate(sDtend)
        arrDateList(i) = arrDate.Clone

        GetProjectDateArray = arrDateList
    End Function

End Class
