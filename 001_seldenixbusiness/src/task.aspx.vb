' Builds, for a project and a user, the list of checks, bugs or requirements waiting on that user,
' chosen by a request code. GetTaskList picks one SQL query per code, runs it through the shared
' database helper and copies each row into the shared ten-slot buffer aValue. It then stores a
' clone of that buffer per row. Rows from the joined work queries and from the single-table
' queries have different column layouts, so the loop maps both onto one ten-slot shape.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HTMLControls

Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    Public sGuidListString As String
    ''' <summary>
    ''' Per-row buffer of ten values, slots 0 to 9, refilled for every record and cloned into the
    ''' result. Its contents after a call are those of the last row read.
    ''' </summary>
    Public aValue(9) As Object
    Public gCountTR As Integer = 0
    Protected objList As New seldenix.common.GridPage
    ''@desc 获取需要处理的任务列表
    ''@param pguid ――项目GUID,变量类型[string];条件(包含‘’)
    ''@param uguid ――用户GUID,变量类型[string];条件(不包含‘’)
    ''@param funtp ――请求类型：
    '''@sub_1 C_NOPASS ――需要自己做的任务，待检查的
    '''@sub_1 C_CONF ――需要自己确认的任务，待检查
    '''@sub_1 C_TEST ――指派给自己的任务，待测试
    '''@sub_1 C_TCONF ――需要自己安排人检查的任务，待检查
    '''@sub_1 B_NOPASS ――需要自己做的任务，待修正缺陷的
    '''@sub_1 B_CHECK ――指派给自己检查，待检查的
    '''@sub_1 B_CONF ――需要自己确认的任务，待修正
    '''@sub_1 B_DEBUG ――需要自己安排对缺陷进行调试的，待调试
    '''@sub_1 B_TCONF ――需要自己安排人检查的任务，待检查
    '''@sub_1 R_NOPASS  ――需要自己做的任务，待修正缺陷的
    '''@sub_1 R_NEEDANALY  ――指派给自己分析的？，待分析
    '''@sub_1 R_NEEDAPPROVE  ――指派给自己审批的？，待分析
    '''@sub_1 R_NEEDREPLY  ――需要自己安排对缺陷进行调试的，待调试
    '''@sub_1 R_NEEDDESIGN  ――指派给自己安排对缺陷进行调试的？，待调试
    '''@sub_1 R_CONF ――需要自己确认的任务，待修正
    '''@sub_1 R_ANALY  ――需要自己安排分析的，待分析
    '''@sub_1 R_ACONF  ――安排人检查的任务，待检查
    ''@return 任务GUID列表
    ''@date 2007-1-24
    Public Function GetTaskList(ByVal Pguid, ByVal Uguid, ByVal Funtp)
        On Error GoTo Err_
        Dim GuidListArray() As Object
        Dim Rs, sSql As Object

        ' An empty project GUID falls back to the value from getLastPCd, so callers may omit it.
        If Pguid = "" Then Pguid = seldenix.common.utils.getLastPCd
        ' Appending "" turns a Nothing argument into an empty string before Replace. Doubling
        ' single quotes keeps the value inside the quoted SQL literals built below.
        Pguid = Replace(Pguid & "", "'", "''")
        Uguid = Replace(Uguid & "", "'", "''")
        Dim nItem, rtValue As Object
        ' Each code selects a state letter and the user column to match. Plain codes read one
        ' table (chkr, bugr or reqr). Codes ending in TEST, DEBUG, ANALY, TCONF, DCONF or ACONF
        ' join prm_works to prm_task and the record table. For example, C_TEST takes works in
        ' state P or W whose task names the user as testuguid. C_TCONF takes works in state N
        ' whose task names the user as checkuguid.
        Select Case Funtp
            Case "C_NOPASS"
                sSql = "select state,gguid,chkrcd,chkroutline,vguid,btime,checkuguid,attachfiles0 from chkr where state='W' and uguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "C_CONF"
                ' The CONF and NEEDAPPROVE queries filter on project and state only, so Uguid is
                ' not used. The user column returned for CONF is the record's uguid.
                sSql = "select state,gguid,chkrcd,chkroutline,vguid,btime,uguid,attachfiles0 from chkr where state='N' and pguid='" & Pguid & "' order by btime desc"
            Case "C_TEST"
                ' In the join queries the task must be in state P or Y. w.tasktp is compared with
                ' the output of SqlEncodeUnicode for the record type, so CHKR, BUGRR, BUGRT and
                ' REQR separate the three kinds of work.
                sSql = "select w.state as state,w.mainguid as cguid,chkr.chkrcd as chkrcd,chkr.chkroutline as chkroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,chkr.checkuguid,w.gguid,w.tguid,chkr.attachfiles0 as attachfiles0 from  prm_works w,chkr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("CHKR") & " and w.tguid =t.gguid and (w.state='P' or w.state='W') and t.pguid='" & Pguid & "' and w.mainguid = chkr.gguid  and t.testuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by chkr.btime desc"
            Case "C_TCONF"
                sSql = "select w.state as state,w.mainguid as cguid,chkr.chkrcd as chkrcd,chkr.chkroutline as chkroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,t.testuguid,w.gguid,w.tguid,chkr.attachfiles0 as attachfiles0 from  prm_works w,chkr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("CHKR") & " and w.tguid =t.gguid and (w.state='N') and t.pguid='" & Pguid & "' and w.mainguid = chkr.gguid  and t.checkuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by chkr.btime desc"
            Case "B_NOPASS"
                sSql = "select state,gguid,bugrcd,bugroutline,vguid,btime,checkuguid,attachfiles0 from bugr where state='W' and uguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "B_CHECK"
                sSql = "select state,gguid,bugrcd,bugroutline,vguid,btime,checkuguid,attachfiles0 from bugr where state='C' and workuguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "B_CONF"
                sSql = "select state,gguid,bugrcd,bugroutline,vguid,btime,uguid,attachfiles0 from bugr where state='N' and pguid='" & Pguid & "' order by btime desc"
            Case "B_DEBUG"
                sSql = "select w.state as state,w.mainguid as cguid,bugr.bugrcd,bugr.bugroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,t.checkuguid,w.gguid,w.tguid ,bugr.attachfiles0 as attachfiles0 from  prm_works w,bugr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("BUGRR") & " and w.tguid =t.gguid and (w.state='P' or w.state='W') and t.pguid='" & Pguid & "' and w.mainguid = bugr.gguid  and t.testuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by bugr.btime desc"
            Case "B_DCONF"
                sSql = "select w.state as state,w.mainguid as cguid,bugr.bugrcd,bugr.bugroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,t.testuguid ,w.gguid,w.tguid,bugr.attachfiles0 as attachfiles0 from  prm_works w,bugr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("BUGRR") & " and w.tguid =t.gguid and (w.state='N') and t.pguid='" & Pguid & "' and w.mainguid = bugr.gguid  and t.checkuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by bugr.btime desc"
            Case "B_TEST"
                sSql = "select w.state as state,w.mainguid as cguid,bugr.bugrcd,bugr.bugroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,t.checkuguid,w.gguid,w.tguid,bugr.attachfiles0 as attachfiles0 from  prm_works w,bugr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("BUGRT") & " and w.tguid =t.gguid and (w.state='P' or w.state='W') and t.pguid='" & Pguid & "' and w.mainguid = bugr.gguid  and t.testuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by bugr.btime desc"
            Case "B_TCONF"
                sSql = "select w.state as state,w.mainguid as cguid,bugr.bugrcd,bugr.bugroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,t.testuguid,w.gguid,w.tguid,bugr.attachfiles0 as attachfiles0 from  prm_works w,bugr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("BUGRT") & " and w.tguid =t.gguid and (w.state='N') and t.pguid='" & Pguid & "' and w.mainguid = bugr.gguid  and t.checkuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by bugr.btime desc"
            Case "R_NOPASS"
                sSql = "select state,gguid,reqrcd,reqroutline,vguid,btime,checkuguid,attachfiles0 from reqr where state='W' and uguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "R_NEEDANALY"
                sSql = "select state,gguid,reqrcd,reqroutline,vguid,btime,checkuguid,attachfiles0 from reqr where state='L' and analyuguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "R_NEEDAPPROVE"
                sSql = "select state,gguid,reqrcd,reqroutline,vguid,btime,checkuguid,attachfiles0 from reqr where state='G' and pguid='" & Pguid & "' order by btime desc"
            Case "R_NEEDREPLY"
                sSql = "select state,gguid,reqrcd,reqroutline,vguid,btime,checkuguid,attachfiles0 from reqr where state='F' and uguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "R_NEEDDESIGN"
                sSql = "select state,gguid,reqrcd,reqroutline,vguid,btime,checkuguid,attachfiles0 from reqr where state='S' and designuguid='" & Uguid & "' and pguid='" & Pguid & "' order by btime desc"
            Case "R_CONF"
                sSql = "select state,gguid,reqrcd,reqroutline,vguid,btime,uguid,attachfiles0 from reqr where state='N' and pguid='" & Pguid & "' order by btime desc"
            Case "R_ANALY"
                sSql = "select w.state as state,w.mainguid as cguid,reqr.reqrcd,reqr.reqroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,reqr.checkuguid,w.gguid,w.tguid,reqr.attachfiles0 as attachfiles0 from  prm_works w,reqr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("REQR") & " and w.tguid =t.gguid and (w.state='P' or w.state='W') and t.pguid='" & Pguid & "' and w.mainguid = reqr.gguid  and t.testuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by reqr.btime desc"
            Case "R_ACONF"
                sSql = "select w.state as state,w.mainguid as cguid,reqr.reqrcd,reqr.reqroutline,t.vguid as vguid,t.pfinishdate as pfinishdate,t.testuguid,w.gguid,w.tguid,reqr.attachfiles0 as attachfiles0 from  prm_works w,reqr,prm_task t  where  w.tasktp=" & seldenix.common.utils.SqlEncodeUnicode("REQR") & " and w.tguid =t.gguid and (w.state='N') and t.pguid='" & Pguid & "' and w.mainguid = reqr.gguid  and t.checkuguid='" & Uguid & "' and (t.state='P' or t.state='Y') order by reqr.btime desc"
        End Select

        ' An unmatched Funtp leaves sSql empty, so the query is skipped and the unassigned array,
        ' Nothing, is returned.
        If sSql <> "" Then
            rtValue = ""
            ' The loop below reads Rs, so this call must leave the opened recordset in it.
            seldenix.common.Database.OpenDbRst(rtValue, sSql, Rs, False)

            ' The array gets one slot per row from RecordCount. A result of zero rows gives an
            ' empty array, not Nothing.
            ReDim GuidListArray(Rs.RecordCount - 1)
            nItem = 0
            Do While Not Rs.Eof
                ' Slots 0 to 6 take the first seven columns. Slot 5 is btime for single-table
                ' queries and pfinishdate for join queries. Slot 6 is whichever user column that
                ' query selected.
                aValue(0) = Rs.Fields(0).Value.ToString() '任务GUID数组
                aValue(1) = Rs.Fields(1).Value.ToString() '子任务（工作CGUID）
                aValue(2) = Rs.Fields(2).Value.ToString() '子任务编号
                aValue(3) = Rs.Fields(3).Value.ToString() '子任务标题
                aValue(4) = Rs.Fields(4).Value.ToString() '任务计划提交版本
                aValue(5) = Rs.Fields(5).Value.ToString() '任务计划完成时间
                aValue(6) = Rs.Fields(6).Value.ToString() '用户
                Select Case Funtp
                    ' These eight codes are exactly the join queries, which return ten columns.
                    ' Columns 7 and 8 are the work's gguid and tguid, and column 9 is
                    ' attachfiles0.
                    Case "R_ANALY", "R_ACONF", "B_TCONF", "B_TEST", "B_DCONF", "B_DEBUG", "C_TCONF", "C_TEST"
                        aValue(7) = Rs.fields(7).value.ToString() '最好是对应的处理人
                        aValue(8) = Rs.fields(8).value.ToString() '工作GUID
                        aValue(9) = Rs.fields(9).value.ToString() '是否有附件0――否，1――有
                    ' Single-table queries return only eight columns, with attachfiles0 at index
                    ' 7. For example, a B_NOPASS row gives empty slots 7 and 8 and puts its
                    ' attachment flag in slot 9, so every entry keeps the flag in the same slot.
                    Case Else
                        aValue(7) = "" '最好是对应的处理人
                        aValue(8) = "" '工作GUID
                        aValue(9) = Rs.fields(7).value.ToString() '是否有附件0――否，1――有
                End Select

                ' Clone makes a shallow copy of the buffer. Without it every element would point
                ' to aValue and show only the last row's values.
                GuidListArray(nItem) = aValue.Clone
                nItem = nItem + 1
                Rs.MoveNext()
            Loop
            ' Only the local reference is dropped here. The recordset is read forward once and not
            ' reused.
            Rs = Nothing
        End If
        '----------------------------------------------------
        GetTaskList = GuidListArray
        Exit Function

' The handler is empty and simply ends the function. On an error the return value stays Nothing
' and no error is raised to the caller.
Err_:

    End Function
End Class
