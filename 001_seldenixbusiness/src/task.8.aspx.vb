' Works out date limits and pending-item counts for the task page by reading task and project
' records through Database.OpenDbRst and the list and permission helpers in utils. GetParentDate
' finds the date range that bounds a task, taken from the task itself, its parent task or its
' project, and hands it back through ByRef arguments as year-month-day text. GetToDoNum and
' GetProjectToDoNum walk a list of projects or members and a fixed set of status codes, ask
' GetTaskList for each pair and add up the sizes of the arrays it returns.
Imports seldenix.common

Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    Public Function GetParentDate(ByVal sPguid, ByVal sTGuid, ByRef sDateFrom, ByRef sDateTo, ByRef sOverType)
        ' Today's date is the fallback for both ends if no lookup below fills them.
        sDateFrom = Date.Now.Date
        sDateTo = Date.Now.Date
        Dim tParentTGuid, tT
        Dim rsParent, sqlParent
        ' Single quotes in both keys are doubled so the values sit inside the SQL string literals.
        sqlParent = "select pstartdate,pfinishdate,gguidp,tasktp from prm_task where pguid='" & Replace(sPguid & "", "'", "''") & "' and gguid='" & Replace(sTGuid & "", "'", "''") & "'"
        Call Database.OpenDbRst("", sqlParent, rsParent, False)
        If Not rsParent.Eof Then
            sDateFrom = rsParent("pstartdate").Value & ""
            sDateTo = rsParent("pfinishdate").Value & ""
            tParentTGuid = rsParent("gguidp").Value & ""
            tT = rsParent("tasktp").Value & ""
            sOverType = "PARENT"
            ' A blank tasktp keeps the dates of the task row itself. Otherwise a non-empty gguidp
            ' switches to the parent task's dates, and an empty one to the project's dates.
            If tT <> "" Then
                If tParentTGuid <> "" Then        'task


                    ' The recordset variable is cleared before being reused for the next query.
                    rsParent = Nothing
                    sqlParent = "select pstartdate,pfinishdate,gguidp,tasktp from prm_task where pguid='" & Replace(sPguid & "", "'", "''") & "' and gguid='" & Replace(tParentTGuid & "", "'", "''") & "'"
                    Call Database.OpenDbRst("", sqlParent, rsParent, False)
                    If Not rsParent.Eof Then
                        sDateFrom = rsParent("pstartdate").Value & ""
                        sDateTo = rsParent("pfinishdate").Value & ""
                        sOverType = "PARENT"
                    End If
                Else
                    rsParent = Nothing
                    sqlParent = "select starttime,endtime from sys_project where gguid='" & Replace(sPguid & "", "'", "''") & "'"
                    Call Database.OpenDbRst("", sqlParent, rsParent, False)
                    If Not rsParent.Eof Then
                        sDateFrom = rsParent("starttime").Value & ""
                        sDateTo = rsParent("endtime").Value & ""
                        sOverType = "PROJECT"
                    End If
                End If
            End If
        Else
            ' No task row matched, so the project's start and end times are used and sOverType
            ' becomes PROJECT. If the project row is also missing, sOverType is never assigned.
            rsParent = Nothing
            sqlParent = "select starttime,endtime from sys_project where gguid='" & Replace(sPguid & "", "'", "''") & "'"
            Call Database.OpenDbRst("", sqlParent, rsParent, False)
            If Not rsParent.Eof Then
                sDateFrom = rsParent("starttime").Value & ""
                sDateTo = rsParent("endtime").Value & ""
                sOverType = "PROJECT"
            End If
        End If

        ' A found row can still hold NULL dates; these become empty strings above and fall back to
        ' today here.
        If sDateFrom & "" = "" Then sDateFrom = Date.Now.Date
        If sDateTo & "" = "" Then sDateTo = Date.Now.Date
        ' Formats without zero padding, so month 3 and day 5 end as "-3-5".
        sDateFrom = Year(sDateFrom) & "-" & Month(sDateFrom) & "-" & Day(sDateFrom)
        sDateTo = Year(sDateTo) & "-" & Month(sDateTo) & "-" & Day(sDateTo)
        rsParent = Nothing

    End Function

    '根据用户GUID 获取所有待办任务行数
    Public Function GetToDoNum(ByVal sUGuid As String) As Long
        ' Totals the pending items of one user across every project that getUProjList returns with
        ' "Y" in its second slot.
        Dim sPlist
        Dim TmpNum As Long
        TmpNum = 0
        Dim aPList
        Dim tPM
        Dim bOK As Boolean
        ' Status codes checked one by one; the C_, B_ and R_ groups are each sent to GetTaskList
        ' as a plain status string.
        Dim aStatus As String() = {"C_NOPASS", "C_CONF", "C_TEST", "C_TCONF", "B_NOPASS", "B_CHECK", "B_CONF", "B_DEBUG", "B_DCONF", "B_TEST", "B_TCONF", "R_NOPASS", "R_NEEDANALY", "R_NEEDAPPROVE", "R_NEEDREPLY", "R_NEEDDESIGN", "R_CONF", "R_ANALY", "R_ACONF"}
        Dim tSta As String
        sPlist = utils.getUProjList(sUGuid)
        If IsArray(sPlist) Then
            For Each aPList In sPlist
                If (aPList(1) & "") = "Y" Then
                    For Each tSta In aStatus

                        bOK = True
                        'check permission
                        If tSta = "C_CONF" And Not utils.getUPerm(sUGuid, aPList(0), "chkr_cconfirm") Then
                            bOK = False
                        End If
                        If tSta = "B_CONF" And Not utils.getUPerm(sUGuid, aPList(0), "bugr_bconfirm") Then
                            bOK = False
                        End If
                        If tSta = "R_NEEDAPPROVE" And Not utils.getUPerm(sUGuid, aPList(0), "reqr_rapproval") Then
                            bOK = False
                        End If
                        If tSta = "R_CONF" And Not utils.getUPerm(sUGuid, aPList(0), "reqr_rconfirm") Then
                            bOK = False
                        End If
                        If bOK Then
                            tPM = GetTaskList(aPList(0), sUGuid, tSta)
                            If IsArray(tPM) Then
                                ' GetTaskList's array is zero-based, so UBound 2 adds three items.
                                ' A result that is not an array adds nothing.
                                TmpNum = TmpNum + UBound(tPM) + 1
                            End If
                        End If
                    Next
                End If
            Next
        End If

        Return TmpNum
    End Function

    '获取项目待办行数
    Public Function GetProjectToDoNum(ByVal sPGuid As String) As Long
        ' Totals pending items for one project across its members, using the same status list as
        ' GetToDoNum.
        Dim TmpNum As Long = 0

        Dim aStatus As String() = {"C_NOPASS", "C_CONF", "C_TEST", "C_TCONF", "B_NOPASS", "B_CHECK", "B_CONF", "B_DEBUG", "B_DCONF", "B_TEST", "B_TCONF", "R_NOPASS", "R_NEEDANALY", "R_NEEDAPPROVE", "R_NEEDREPLY", "R_NEEDDESIGN", "R_CONF", "R_ANALY", "R_ACONF"}
        ' These flags are kept across all members, so each of the four gated statuses is counted
        ' for at most one member: the first in getPMemList order who holds the permission.
        Dim haveCconfirm As Boolean = False
        Dim haveBconfirm As Boolean = False
        Dim haveUSse As Boolean = False
        Dim haveRconfirm As Boolean = False
        Dim sPList, tMem As Object
        Dim tPM
        Dim tSta As String
        Dim bUse As Boolean = True
        sPList = utils.getPMemList(sPGuid)
        If IsArray(sPList) Then
            For Each tMem In sPList
                ' Only members whose second slot is "Y" are counted.
                If (tMem(1) & "") = "Y" Then
                    For Each tSta In aStatus
                        bUse = True
                        If tSta = "C_CONF" Then
                            If Not utils.getUPerm(tMem(0), sPGuid, "chkr_cconfirm") Then
                                bUse = False
                            Else
                                If Not haveCconfirm Then
                                    haveCconfirm = True
                                Else
                                    ' A later member with the same permission is skipped for this
                                    ' status. For example, if two members both hold chkr_cconfirm,
                                    ' only the first one's C_CONF list adds to the total.
                                    bUse = False
                                End If
                            End If

                        End If

                        If tSta = "B_CONF" Then
                            If Not utils.getUPerm(tMem(0), sPGuid, "bugr_bconfirm") Then
                                bUse = False
                            Else
                                If Not haveBconfirm Then
                                    haveBconfirm = True
                                Else
                                    bUse = False
                                End If
                            End If
                        End If

                        If tSta = "R_NEEDAPPROVE" Then
                            If Not utils.getUPerm(tMem(0), sPGuid, "reqr_rapproval") Then
                                bUse = False
                            Else
                                If Not haveUSse Then
                                    haveUSse = True
                                Else
                                    bUse = False
                                End If
                            End If
                        End If

                        If tSta = "R_CONF" Then
                            If tSta = "R_CONF" And Not utils.getUPerm(tMem(0), sPGuid, "reqr_rconfirm") Then
                                bUse = False
                            Else
                                If Not haveRconfirm Then
                                    haveRconfirm = True
                                Else
                                    bUse = False
                                End If
                            End If
                        End If

                        If bUse Then
                            ' The arguments go in project-then-user order, the same order
                            ' GetToDoNum passes them.
                            tPM = GetTaskList(sPGuid, tMem(0), tSta)
                            If IsArray(tPM) Then
                                TmpNum = TmpNum + UBound(tPM) + 1
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' Returns 0 when getPMemList gives no array or no member is flagged "Y".
        Return TmpNum
    End Function
End Class
