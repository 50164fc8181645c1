Imports System.Xml
Imports System.Web
Imports seldenix.common

''' <summary>
''' Answers XML posted by a client. OutPut loads the request, checks ucd and pwd against sys_user,
''' then dispatches on the action attribute. It either builds lookup and plan documents or saves
''' posted rows as tasks, requirements, test cases or defects. Responses grow in xDocResponse
''' through the xElmResponse cursor and the Create/Generate helpers; any exception replaces them
''' with one prmmessage before Finally writes the document out. A plan save collects old and new
''' guids, rejects duplicates, validates every row, deletes vanished tasks, then writes rows in
''' order. Fields such as uguid, pguid and SaveState carry request state from OutPut into those
''' helpers.
''' </summary>
Public Class excelplan
    Inherits System.Web.UI.Page
#Region "Global variable definition and initalization"
    ''' <summary>
    ''' Gguids of plan elements under oldplanlist, filled by the save branch. ProcessNode searches
    ''' it to choose update over insert, and the delete pass removes each entry that is absent from
    ''' arrPlanGuid.
    ''' </summary>
    Private arrOldPlanGuid() As String
    ''' <summary>
    ''' Gguids of rows under planlist in document order, including ones generated for blank rows.
    ''' The save branch checks them for duplicates before anything is written.
    ''' </summary>
    Private arrPlanGuid() As String
    ''' <summary>
    ''' The posted document is kept as a field because Getgguidp re-walks its plan elements to find
    ''' a row's parent. The save branch also writes generated gguid and Row attributes back into it.
    ''' </summary>
    Dim xDocRequest As New XmlDocument
    ''' <summary>
    ''' Written out by OutPut's Finally block; GenerateMessage empties and rebuilds it for both
    ''' errors and success messages.
    ''' </summary>
    Dim xDocResponse As New XmlDocument
    Dim xElmRequest As XmlElement
    ''' <summary>
    ''' Cursor element: each CreateElement call returns the new child, and the code climbs
    ''' ParentNode to add siblings, so where it points at any step decides where the next list
    ''' lands.
    ''' </summary>
    Dim xElmResponse As XmlElement
    ''' <summary>
    ''' Shared SQL buffer; UpdateNode, NewNode and DeleteTask each reset it to "" before building
    ''' their batch, so nothing carries over between calls.
    ''' </summary>
    Dim SqlTotal As String = ""
    ''' <summary>
    ''' uguid is set from ucd at the start of OutPut, and pguid from the projguid or pguid attribute
    ''' of the branch; helpers read both as the current user and project.
    ''' </summary>
    Dim uguid, pguid As String
    ''' <summary>
    ''' Uppercased selstate of a plan save, read by GetSortIDForUpdate to decide which following
    ''' rows count when placing a repositioned task.
    ''' </summary>
    Dim SaveState As String
    ''' <summary>
    ''' The planchangereason of a plan save, recorded with every task history entry that save
    ''' produces.
    ''' </summary>
    Dim sPlanchangereason As String
#End Region
    ''' <summary>
    ''' Handles one request end to end and returns Nothing; the real output is the document saved in
    ''' Finally, which runs after a Return or an exception alike.
    ''' </summary>
    Public Function OutPut(ByVal oRequest As HttpRequest) As Object
        Try
            Dim action As String
            Dim state As String
            ' With no resolver the load does not fetch external DTDs or entities that the posted
            ' XML might reference.
            xDocRequest.XmlResolver = Nothing
            xDocRequest.Load(oRequest.InputStream)
            xElmRequest = xDocRequest.DocumentElement
            ' The XML declaration goes in as a processing instruction before any root;
            ' GenerateMessage rebuilds it the same way after RemoveAll.
            Dim xProc As XmlProcessingInstruction = xDocResponse.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
            xDocResponse.AppendChild(xProc)
            Dim pwd As String = xElmRequest.GetAttribute("pwd")
            Dim ucd As String = xElmRequest.GetAttribute("ucd")
            Dim lang As String = xElmRequest.GetAttribute("lang")
            ' uguid is resolved from ucd before the password check so the USERLOGIN cookie can be
            ' set as soon as the check passes.
            uguid = GetUguidByUcd(ucd)
            '登陆信息存入cookie
            HttpContext.Current.Response.Cookies("USERLANG").Item("lang") = lang
            utils.setSessionInfo("USERLANG", "lang", lang)
            ' The posted pwd is passed through utils.DordatraEncode before comparing, so the
            ' column is matched against that encoded form; quotes in both values are doubled by
            ' SQLStrEnc.
            Dim sql As String = "select count(*) as count from sys_user where ucd='" & SQLStrEnc(ucd) & "' and pwd='" & SQLStrEnc(utils.DordatraEncode(pwd)) & "'"
            ' A count of zero or less rejects the request with LoginError; the Catch turns it into
            ' a prmmessage response and no action runs.
            If db.getSQLCount2("", sql) <= 0 Then
                Throw New seldenix.business.SeldenixException("LoginError", 999, "", utils.getRes("excelplan_res", "LOGINERROR"), 0, 0)
            End If
            ' Only after a successful login do the USERLOGIN cookie and session receive uguid.
            HttpContext.Current.Response.Cookies("USERLOGIN").Item("guid") = uguid
            utils.setSessionInfo("USERLOGIN", "guid", uguid)
            '取得操作行为
            action = xElmRequest.GetAttribute("action")
            ' Action names are compared lowercased, so "LoadProjectList" and "loadprojectlist"
            ' both match; an unknown action matches no case and no root element is added.
            Select Case LCase(action)
                Case "loadprojectlist"
                    ' The request must carry libversion exactly "4.7U"; any other value, including
                    ' a missing attribute, fails with VersionError, whose message is formatted
                    ' with that required value.
                    If xElmRequest.GetAttribute("libversion") <> "4.7U" Then
                        Throw New SeldenixException("VersionError", 999, "", utils.SFormat1(utils.getRes("excelplan_res", "VersionError"), "4.7U"), 0, 0)
                    End If
                    ' Response shape: a LoadProjList root whose children are projectlist,
                    ' Selstatelist, the lookup lists and userinfo.
                    xElmResponse = CreateRootElement(xDocResponse, "LoadProjList")
                    xElmResponse = CreateElement(xDocResponse, xElmResponse, "projectlist")
                    Dim rstProj As Object = utils.getUProjList(uguid)
                    Dim IF_ADD As Boolean
                    Dim rstTmpProj As Object
                    Dim sqlTmpProj As String
                    rstTmpProj = CreateObject("ADODB.Recordset")
                    IF_ADD = False
                    ' Each entry of getUProjList is read as (project gguid, flag). A project is
                    ' listed only when its isvalid is "Y" and the entry's second item, uppercased,
                    ' is "Y".
                    For Each arrProj As Object In rstProj
                        '状态为未实施的项目不可选择 
                        If (utils.getProjValue(arrProj(0).ToString, "isvalid") = "Y") And (UCase(arrProj(1).ToString) = "Y") Then
                            ' The first project is created under projectlist and later ones as its
                            ' siblings through ParentNode; IF_ADD records that the cursor has
                            ' moved down onto a project element.
                            If Not IF_ADD Then
                                xElmResponse = CreateElement(xDocResponse, xElmResponse, "project")
                            Else
                                xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "project")
                            End If
                            ' Fetches the project's name and its admin's ucd and uname by joining
                            ' sys_project.padmin to sys_user.gguid; the guid comes from
                            ' getUProjList, not from the request.
                            sqlTmpProj = "select p.gguid as pguid ,p.pname,u.ucd,u.uname from sys_project p, sys_user u where p.padmin = u.gguid and p.gguid = '" + arrProj(0).ToString + "'"
                            db.OpenDbRst("", sqlTmpProj, rstTmpProj, False)
                            If Not rstTmpProj.BOF Then
                                CreateAttr(xDocResponse, xElmResponse, "pguid", rstTmpProj.Fields("pguid").value.ToString())
                                CreateAttr(xDocResponse, xElmResponse, "pname", rstTmpProj.Fields("pname").value.ToString())
                                CreateAttr(xDocResponse, xElmResponse, "padminucd", rstTmpProj.Fields("ucd").value.ToString())
                                CreateAttr(xDocResponse, xElmResponse, "padminuname", rstTmpProj.Fields("uname").value.ToString())
                                ' ptaskperm reports whether uguid holds task_tadmin on this
                                ' project, the same permission VerifyManValid accepts from a
                                ' non-admin saving a plan.
                                CreateAttr(xDocResponse, xElmResponse, "ptaskperm", utils.IIF(utils.getUPerm(uguid, rstTmpProj.Fields("pguid").value.ToString(), "task_tadmin"), "Y", "N"))
                                IF_ADD = True
                            End If
                        End If
                    Next
                    ' Climbs back to LoadProjList. From a project element that takes two
                    ' ParentNode steps, and from projectlist (nothing added) one, so Selstatelist
                    ' always lands under the root.
                    If IF_ADD Then
                        xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode.ParentNode, "Selstatelist")
                    Else
                        xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "Selstatelist")
                    End If
                    '状态列表(id只能为2个英文，下同)
                    xElmResponse = CreateElement(xDocResponse, xElmResponse, "Selstate")
                    ' Three fixed filter entries come first, with sguid "", "NP" and "YX"; these
                    ' are the same selstate codes that excelplan_load and GetSortIDForUpdate
                    ' branch on.
                    CreateAttr(xDocResponse, xElmResponse, "sname", utils.getRes("plan_res", "ptAllState"))
                    CreateAttr(xDocResponse, xElmResponse, "sguid", "")
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "Selstate")
                    CreateAttr(xDocResponse, xElmResponse, "sname", utils.getRes("plan_res", "ptActiveState"))
                    CreateAttr(xDocResponse, xElmResponse, "sguid", "NP")
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "Selstate")
                    CreateAttr(xDocResponse, xElmResponse, "sname", utils.getRes("plan_res", "ptDeactiveState"))
                    CreateAttr(xDocResponse, xElmResponse, "sguid", "YX")
                    ' The task state collection follows without a placeholder (bLine False).
                    ' GenerateXmlFromArray gets the parent by value, so xElmResponse still points
                    ' at the last fixed Selstate afterwards.
                    GenerateXmlFromArray(xDocResponse, xElmResponse.ParentNode, utils.getCollList("pTASKSTATE", ""), "Selstate", "sguid|sname", False)
                    'error prm_errtype
                    If IF_ADD Then
                        xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode.ParentNode, "prm_errtype_list")
                    Else
                        xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "prm_errtype_list")
                    End If
                    ' From here each lookup list is added beside the previous one via ParentNode
                    ' and starts with a "--------" placeholder whose gguid is empty.
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("prm_errtype", ""), "prm_errtype", "gguid|name", True)
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "prm_reqtype_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("prm_reqtype", ""), "prm_reqtype", "gguid|name", True)
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "prm_testtype_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("prm_testtype", ""), "prm_testtype", "gguid|name", True)
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "prm_language_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("prm_language", ""), "prm_language", "gguid|name", True)
                    ' The element names for pREAPPEAR are lowercased to preappear_list and
                    ' preappear, while the collection key passed to getCollList keeps its mixed
                    ' case.
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, LCase("pREAPPEAR_list"))
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("pREAPPEAR", ""), LCase("pREAPPEAR"), "gguid|name", True)
                    '项目阶段
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "projphase_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("PROJPHASE", ""), "projphase", "gguid|name", True)
                    '优先级
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "priority_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("PRIORITY", ""), "priority", "gguid|name", True)
                    '严重程度信息
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "severity_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("SEVERITY", ""), "severity", "gguid|name", True)
                    '用户信息
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "userinfo")
                    xElmResponse = CreateElement(xDocResponse, xElmResponse, "user")
                    CreateAttr(xDocResponse, xElmResponse, "uguid", uguid)
                    ' Item 3 of the getUserInfo result is taken as the user's display name.
                    Dim uname As String = utils.getUserInfo(uguid)(3)
                    CreateAttr(xDocResponse, xElmResponse, "uname", uname)
                    CreateAttr(xDocResponse, xElmResponse, "ucd", ucd)
                    ' Return leaves the Select, but Finally still writes xDocResponse and ends the
                    ' response.
                    Return Nothing
                Case "excelplan_load"
                    Dim i As Integer
                    ' projguid names the project, and selstate filters the plan rows, with ""
                    ' meaning all tasks.
                    pguid = xElmRequest.GetAttribute("projguid")
                    state = xElmRequest.GetAttribute("selstate")
                    '生成xml文档
                    xElmResponse = CreateRootElement(xDocResponse, "LoadPlanList")
                    '任务计划列表信息
                    xElmResponse = CreateElement(xDocResponse, xElmResponse, "PlanList")
                    ' Cases: "" returns every task of the project. "NP" returns tasks that are
                    ' parentguid in prm_task_relation for at least one child in state N or P, and
                    ' "YX" does the same for Y or X. Any other value, uppercased, matches children
                    ' in exactly that state. Every form sorts by sortid.
                    Select Case UCase(state)
                        Case ""
                            sql = "select * from prm_task where pguid='" + SQLStrEnc(pguid) + "' order by sortid"
                        Case "NP"
                            sql = "select * from prm_task where pguid='" + SQLStrEnc(pguid) + "' " _
                            + " and gguid in (select prm_task_relation.parentguid " _
                            + " from prm_task as parent,prm_task as child,prm_task_relation " _
                            + " where prm_task_relation.pguid = '" + SQLStrEnc(pguid) + "' " _
                            + " and prm_task_relation.parentguid = parent.gguid and " _
                            + " prm_task_relation.childguid = child.gguid and " _
                            + " (child.state='N' or child.state='P' )) order by sortid "
                        Case "YX"
                            sql = "select * from prm_task where pguid='" + SQLStrEnc(pguid) + "' " _
                            + " and gguid in (select prm_task_relation.parentguid " _
                            + " from prm_task as parent,prm_task as child,prm_task_relation " _
                            + " where prm_task_relation.pguid = '" + SQLStrEnc(pguid) + "' " _
                            + " and prm_task_relation.parentguid = parent.gguid and " _
                            + " prm_task_relation.childguid = child.gguid and " _
                            + " (child.state='Y' or child.state='X' )) order by sortid "
                        Case Else
                            sql = "select * from prm_task where pguid='" + SQLStrEnc(pguid) + "' " _
                            + " and gguid in (select prm_task_relation.parentguid " _
                            + " from prm_task as parent,prm_task as child,prm_task_relation " _
                            + " where prm_task_relation.pguid = '" + SQLStrEnc(pguid) + "' " _
                            + " and prm_task_relation.parentguid = parent.gguid and " _
                            + " prm_task_relation.childguid = child.gguid and " _
                            + " (child.state='" + SQLStrEnc(UCase(state)) + "')) order by sortid "
                    End Select
                    ' The loop below runs RecordCount times, creating one plan per row and
                    ' advancing with MoveNext.
                    Dim rst As Object = CreateObject("ADODB.RecordSet")
                    rst.CursorLocation = 3
                    rst.Open(sql, db.getDbDsn(), 1, 1)
                    ' The first plan goes under PlanList and the rest are its siblings. State,
                    ' task type, phase, calendar, priority and severity pass through getCollInfo,
                    ' people are shown by uname, and the version by its pvname.
                    For i = 0 To CInt(rst.RecordCount - 1)
                        If i = 0 Then
                            xElmResponse = CreateElement(xDocResponse, xElmResponse, "plan")
                        Else
                            xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "plan")
                        End If
                        CreateAttr(xDocResponse, xElmResponse, "gguid", rst("gguid").value.ToString() + "")
                        CreateAttr(xDocResponse, xElmResponse, "tlevel", rst("tlevel").value.ToString() + "")
                        CreateAttr(xDocResponse, xElmResponse, "startdate", rst("startdate").value.ToString() + "")
                        CreateAttr(xDocResponse, xElmResponse, "finishdate", rst("finishdate").value.ToString() + "")
                        ' duration and progress are converted for display by GetDurationValue and
                        ' GetProgressValue rather than copied raw.
                        CreateAttr(xDocResponse, xElmResponse, "duration", GetDurationValue(rst))
                        CreateAttr(xDocResponse, xElmResponse, "progress", GetProgressValue(rst))
                        CreateAttr(xDocResponse, xElmResponse, "taskmemo", rst("taskmemo").value.ToString() + "")
                        CreateAttr(xDocResponse, xElmResponse, "name", rst("name").value.ToString() + "")
                        CreateAttr(xDocResponse, xElmResponse, "testucd", utils.getUserValue(rst("testuguid").value.ToString() + "", "uname"))
                        CreateAttr(xDocResponse, xElmResponse, "checkercd", utils.getUserValue(rst("checkuguid").value.ToString() + "", "uname"))
                        CreateAttr(xDocResponse, xElmResponse, "mastercd", utils.getUserValue(rst("masteruguid").value.ToString() + "", "uname"))
                        CreateAttr(xDocResponse, xElmResponse, "state", utils.getCollInfo("pTASKSTATE", rst("state").value.ToString() + "", ""))
                        ' iftrace becomes the localized yes text only for exactly "Y"; any other
                        ' stored value, including empty, shows the no text.
                        CreateAttr(xDocResponse, xElmResponse, "iftrace", utils.IIF(rst("iftrace").value.ToString() + "" = "Y", utils.getRes("plan_res", "ptChineseYes"), utils.getRes("plan_res", "ptChineseNo")))
                        CreateAttr(xDocResponse, xElmResponse, "pvname", utils.getProjVerValue(pguid, rst("vguid").value.ToString() + "", "pvname"))
                        CreateAttr(xDocResponse, xElmResponse, "tasktp", utils.getCollInfo("pTASKTP", rst("tasktp").value.ToString() + "", ""))
                        CreateAttr(xDocResponse, xElmResponse, "taskphase", utils.getCollInfo("PROJPHASE", rst("taskphase").value.ToString() + "", ""))
                        CreateAttr(xDocResponse, xElmResponse, "caltype", utils.getCollInfo("CALTYPE", rst("caltype").value.ToString() + "", ""))
                        CreateAttr(xDocResponse, xElmResponse, "priority", utils.getCollInfo("PRIORITY", rst("priority").value.ToString() + "", ""))
                        CreateAttr(xDocResponse, xElmResponse, "severity", utils.getCollInfo("SEVERITY", rst("severity").value.ToString() + "", ""))
                        rst.MoveNext()
                    Next
                    '项目成员列表
                    If rst.RecordCount = 0 Then
                        xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "masteruserlist")
                    Else
                        xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode.ParentNode, "masteruserlist")
                    End If
                    ' The master user list holds only admins and active members (bAll False); the
                    ' test user list starts with an all-members entry whose uguid is empty.
                    GeneratePMenXml(xDocResponse, xElmResponse, "masteruser", False, pguid)
                    '测试人员列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "testuserlist")
                    GeneratePMenXml(xDocResponse, xElmResponse, "testuser", True, pguid)
                    '版本列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "versionlist")
                    ' These lists name their attributes code|name, whereas the loadprojectlist
                    ' lists use gguid|name.
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getPVerList(pguid), "version", "code|name", True)
                    '任务类型列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "tasktypelist")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("pTASKTP", ""), "tasktype", "code|name", True)
                    '阶段列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "phaselist")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("PROJPHASE", ""), "phase", "code|name", True)
                    '日历设置列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "calendartypelist")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("CALTYPE", ""), "calendartype", "code|name", True)
                    '状态列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "statelist")
                    ' Unlike the other lists here, the state list is built without the placeholder
                    ' entry.
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("pTASKSTATE", ""), "state", "code|name", False)
                    '是否写入周报列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "tracelist")
                    ' tracelist holds exactly two entries, Y and N, the values UpdateNode and
                    ' NewNode write to iftrace.
                    GenerateXmlFromBoolean(xDocResponse, xElmResponse, "trace", "code|name")
                    '优先级列表信息
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "prioritylist")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("PRIORITY", ""), "priority", "code|name", True)
                    '严重程度列表信息
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "severitylist")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getCollList("SEVERITY", ""), "severity", "code|name", True)
                    Return Nothing
                ' Every row is validated (duplicates first, then ProcessNode with Check True)
                ' before DeleteTask or any write runs, so a rejected row stops the save before any
                ' row changes. Each ExecSQLCmd call commits its own transaction, so an error
                ' during the write pass leaves earlier rows saved.
                Case "excelplan_save"
                    pguid = xElmRequest.GetAttribute("projguid")
                    state = xElmRequest.GetAttribute("selstate")
                    sPlanchangereason = xElmRequest.GetAttribute("planchangereason")
                    Dim nodeList1 As XmlElement
                    Dim nodeList2 As XmlElement
                    Dim Planlist As XmlElement
                    Dim Oldlength As Integer = 0
                    Dim length As Integer = 0
                    Dim iLoop As Integer = 0
                    Dim n As Integer
                    ' Kept uppercased in SaveState so GetSortIDForUpdate, reached through
                    ' UpdateNode, sees the filter this save was posted with.
                    SaveState = UCase(state)
                    ' The project must not be marked isvalid "N", and the user must be its padmin
                    ' or hold task_tadmin; either failure throws SaveError before the arrays are
                    ' built.
                    VerifyProjectValid(pguid)
                    VerifyManValid(pguid, uguid)
                    ' Array sizes come from ChildNodes.Count of every oldplanlist and planlist
                    ' element, and the counters are then reset to serve as fill indexes. With no
                    ' children, ReDim to -1 yields empty arrays, UBound is -1 and the later loops
                    ' do nothing.
                    For Each nodeList1 In xDocRequest.GetElementsByTagName("oldplanlist")
                        Oldlength = Oldlength + nodeList1.ChildNodes.Count
                    Next
                    For Each nodeList2 In xDocRequest.GetElementsByTagName("planlist")
                        length = length + nodeList2.ChildNodes.Count
                    Next
                    ReDim arrOldPlanGuid(Oldlength - 1)
                    ReDim arrPlanGuid(length - 1)
                    Oldlength = 0
                    length = 0
                    '验证待保留任务的计划号是否有重复
                    For Each Planlist In xDocRequest.GetElementsByTagName("plan")
                        ' Only plan elements directly under planlist or oldplanlist are collected.
                        ' A blank gguid gets a new one from utils.GetGGUID, written into the
                        ' request so ProcessNode and Getgguidp later see the same value.
                        If LCase(Planlist.ParentNode.Name) = "planlist" Then
                            If Planlist.Attributes("gguid").Value = "" Then
                                Planlist.SetAttribute("gguid", utils.GetGGUID())
                            End If
                            arrPlanGuid(length) = Planlist.Attributes("gguid").Value
                            length = length + 1
                            ' Row is the 1-based position among planlist rows; errors thrown from
                            ' UpdateNode and NewNode report it as the error row.
                            CreateAttr(xDocRequest, Planlist, "Row", length)
                        End If
                        If LCase(Planlist.ParentNode.Name) = "oldplanlist" Then
                            arrOldPlanGuid(Oldlength) = Planlist.Attributes("gguid").Value
                            Oldlength = Oldlength + 1
                        End If
                    Next
                    ' Pairwise comparison over all new gguids. The first repeated pair throws
                    ' UpdateError with the guid as source and n, the later entry's zero-based
                    ' index, as the row; for rows A, B, A the throw carries A and 2.
                    For iLoop = 0 To UBound(arrPlanGuid)
                        For n = iLoop + 1 To UBound(arrPlanGuid)
                            If arrPlanGuid(iLoop) = arrPlanGuid(n) Then
                                Throw New SeldenixException("UpdateError", 999, arrPlanGuid(iLoop), utils.getRes("excelplan_res", "PlanGguidRepeat"), n, 0)
                            End If
                        Next
                    Next
                    ' Validation pass: with Check True, UpdateNode and NewNode only normalise and
                    ' check each row, with no database writes.
                    For Each Planlist In xDocRequest.GetElementsByTagName("plan")
                        If LCase(Planlist.ParentNode.Name) = "planlist" Then
                            ProcessNode(Planlist, True)
                        End If
                    Next
                    ' Backward walk over the old guids. An old guid found among the new ones jumps
                    ' to old1 and is kept; any other goes to DeleteTask, which throws and stops
                    ' the save if the task still has children, works or daily content.
                    For Oldlength = UBound(arrOldPlanGuid) To 0 Step -1
                        For length = 0 To UBound(arrPlanGuid)
                            If arrOldPlanGuid(Oldlength) = arrPlanGuid(length) Then
                                GoTo old1
                            End If
                        Next
                        DeleteTask(pguid, arrOldPlanGuid(Oldlength))
old1:
                    Next
                    ' Write pass in document order, after the deletes. Each row's parent is found
                    ' earlier in planlist, so it has already been inserted or updated when its
                    ' children are written.
                    For Each Planlist In xDocRequest.GetElementsByTagName("plan")
                        If LCase(Planlist.ParentNode.Name) = "planlist" Then
                            ProcessNode(Planlist, False)
                        End If
                    Next
                    ' Success replaces xDocResponse with a prmmessage of type UpdateSuccess;
                    ' GenerateMessage discards whatever the cursor held.
                    GenerateMessage(xDocResponse, xElmResponse, "UpdateSuccess", 999, "", utils.getRes("excelplan_res", "SaveSuccess"), 0, 0)
                    Return Nothing
                ' The three load actions share one response: version_list and module_list with
                ' placeholders, then a perm element whose add flag depends on the permission tied
                ' to the action.
                Case "loadrequest", "loadtestcase", "loaddefect"
                    pguid = xElmRequest.GetAttribute("pguid")
                    xElmResponse = CreateRootElement(xDocResponse, LCase(action))
                    xElmResponse = CreateElement(xDocResponse, xElmResponse, "version_list")
                    GenerateXmlFromArray(xDocResponse, xElmResponse, utils.getPVerList(pguid), "version", "gguid|name", True)
                    '建立模块列表
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "module_list")
                    GenerateModXml(xDocResponse, xElmResponse, utils.getPModTree(pguid), True)
                    xElmResponse = CreateElement(xDocResponse, xElmResponse.ParentNode, "userperm")
                    xElmResponse = CreateElement(xDocResponse, xElmResponse, "perm")
                    Dim perm As String
                    ' The Case above admits only these three actions, so one branch here always
                    ' assigns perm.
                    Select Case LCase(action)
                        Case "loadrequest"
                            perm = "reqr_radmin"
                        Case "loadtestcase"
                            perm = "chkr_cadmin"
                        Case "loaddefect"
                            perm = "bugr_badmin"
                    End Select
                    CreateAttr(xDocResponse, xElmResponse, "add", utils.IIF(utils.getUPerm(uguid, pguid, perm), "Y", "N"))
                    ' confirm is always "Y", whatever the user's permissions.
                    CreateAttr(xDocResponse, xElmResponse, "confirm", "Y")
                ' Requires reqr_radmin in the project, with no padmin shortcut as in
                ' excelplan_save. Each request directly under request_list is numbered and
                ' inserted in its own transaction, so a failing row leaves earlier rows stored.
                Case "request_save"
                    Dim rCount As Integer
                    Dim Requestlist As XmlElement
                    pguid = xElmRequest.GetAttribute("projguid")
                    VerifyProjectValid(pguid)
                    If utils.getUPerm(uguid, pguid, "reqr_radmin") = False Then
                        Throw New seldenix.business.SeldenixException("SaveError", 999, pguid, utils.getRes("excelplan_res", "ManInvalid"), 0, 0)
                    End If
                    rCount = 0
                    For Each Requestlist In xDocRequest.GetElementsByTagName("request")
                        If LCase(Requestlist.ParentNode.Name) = "request_list" Then
                            rCount = rCount + 1
                            CreateAttr(xDocRequest, Requestlist, "Row", rCount)
                            ProcessRequestNode(Requestlist)
                        End If
                    Next
                    GenerateMessage(xDocResponse, xElmResponse, "UpdateSuccess", 999, "", utils.getRes("excelplan_res", "SaveSuccess"), 0, 0)
                    Return Nothing
                ' Same flow for testcase rows under testcase_list, requiring chkr_cadmin and
                ' inserting through ProcessCheckNode.
                Case "testcase_save"
                    Dim rCount As Integer
                    Dim Requestlist As XmlElement
                    pguid = xElmRequest.GetAttribute("projguid")
                    VerifyProjectValid(pguid)
                    If utils.getUPerm(uguid, pguid, "chkr_cadmin") = False Then
                        Throw New seldenix.business.SeldenixException("SaveError", 999, pguid, utils.getRes("excelplan_res", "ManInvalid"), 0, 0)
                    End If
                    rCount = 0
                    For Each Requestlist In xDocRequest.GetElementsByTagName("testcase")
                        If LCase(Requestlist.ParentNode.Name) = "testcase_list" Then
                            rCount = rCount + 1
                            CreateAttr(xDocRequest, Requestlist, "Row", rCount)
                            ProcessCheckNode(Requestlist)
                        End If
                    Next
                    GenerateMessage(xDocResponse, xElmResponse, "UpdateSuccess", 999, "", utils.getRes("excelplan_res", "SaveSuccess"), 0, 0)
                    Return Nothing
                ' Same flow for defect rows under defect_list, requiring bugr_badmin. There is no
                ' Return here, so control leaves through End Select into Finally.
                Case "defect_save"
                    Dim rCount As Integer
                    Dim Requestlist As XmlElement
                    pguid = xElmRequest.GetAttribute("projguid")
                    VerifyProjectValid(pguid)
                    If utils.getUPerm(uguid, pguid, "bugr_badmin") = False Then
                        Throw New seldenix.business.SeldenixException("SaveError", 999, pguid, utils.getRes("excelplan_res", "ManInvalid"), 0, 0)
                    End If
                    rCount = 0
                    For Each Requestlist In xDocRequest.GetElementsByTagName("defect")
                        If LCase(Requestlist.ParentNode.Name) = "defect_list" Then
                            rCount = rCount + 1
                            CreateAttr(xDocRequest, Requestlist, "Row", rCount)
                            ProcessBugNode(Requestlist)
                        End If
                    Next
                    GenerateMessage(xDocResponse, xElmResponse, "UpdateSuccess", 999, "", utils.getRes("excelplan_res", "SaveSuccess"), 0, 0)
            End Select
        Catch err As SeldenixException
            ' Business errors keep their own type, number, source, description, row and col, so a
            ' row error carries the Row value set during the save.
            GenerateMessage(xDocResponse, xElmResponse, err.ErrType, err.ErrNumber, err.ErrSource, err.ErrDescription, err.ErrRow, err.ErrCol)
        Catch err As System.Exception
            ' Any other exception is reported as SystemError number 1000 with its source and
            ' message, with row and col 0.
            GenerateMessage(xDocResponse, xElmResponse, "SystemError", 1000, err.Source, err.Message, 0, 0)
        Finally
            ' Clearing output and headers drops anything written earlier, so the body is only the
            ' saved XML document; Response.End then stops the request.
            HttpContext.Current.Response.Clear()
            HttpContext.Current.Response.ClearContent()
            HttpContext.Current.Response.ClearHeaders()
            xDocResponse.Save(HttpContext.Current.Response.OutputStream)
            HttpContext.Current.Response.End()
        End Try
    End Function
    ''' <summary>
    ''' 创建节点
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <param name="xmlElm"></param>
    ''' <param name="eName"></param>
    ''' <param name="eValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateElement(ByVal xmlDoc As XmlDocument, ByVal xmlElm As XmlElement, ByVal eName As String, Optional ByVal eValue As String = "") As XmlElement
        ' Builds an element named eName whose text is eValue (empty by default), appends it as the
        ' last child of xmlElm and returns it so callers can move the cursor down.
        Dim oElement As XmlElement
        oElement = xmlDoc.CreateElement(eName)
        oElement.InnerText = eValue
        xmlElm.AppendChild(oElement)
        Return oElement
    End Function
    ''' <summary>
    ''' 创建属性
    ''' </summary>
    ''' <param name="xmldoc"></param>
    ''' <param name="xmlElm"></param>
    ''' <param name="aName"></param>
    ''' <param name="aValue"></param>
    ''' <remarks></remarks>
    Private Sub CreateAttr(ByVal xmldoc As XmlDocument, ByVal xmlElm As XmlElement, ByVal aName As String, ByVal aValue As String)
        ' SetAttributeNode replaces an existing attribute of the same name, so setting "Row" twice
        ' leaves one value.
        Dim oAttribute As XmlAttribute
        oAttribute = xmldoc.CreateAttribute(aName)
        oAttribute.Value = aValue
        xmlElm.SetAttributeNode(oAttribute)
    End Sub
    ''' <summary>
    ''' 创建根节点
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <param name="eName"></param>
    ''' <param name="eValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateRootElement(ByVal xmlDoc As XmlDocument, ByVal eName As String, Optional ByVal eValue As String = "") As XmlElement
        ' Appends directly to the document. XmlDocument accepts only one document element, which
        ' is why GenerateMessage calls RemoveAll before creating its own root.
        Dim oElement As XmlElement
        oElement = xmlDoc.CreateElement(eName)
        oElement.InnerText = eValue
        xmlDoc.AppendChild(oElement)
        Return oElement
    End Function
    ''' <summary>
    ''' 将数据集中的内容转化为xml
    ''' </summary>
    ''' <param name="xDoc"></param>
    ''' <param name="xElm"></param>
    ''' <param name="sSQL"></param>
    ''' <param name="eName"></param>
    ''' <remarks></remarks>
    Private Sub GenerateXmlFromSQL(ByVal xDoc As XmlDocument, ByVal xElm As XmlElement, ByVal sSQL As String, ByVal eName As String)
        ' Turns each row of sSQL into an eName element carrying every field as an attribute named
        ' after its column. The first element goes under xElm and later ones beside it, using the
        ' same cursor pattern as elsewhere.
        Dim iCount, iField As Integer
        Dim rst As Object = CreateObject("ADODB.RecordSet")
        rst.CursorLocation = 3
        rst.Open(sSQL, db.getDbDsn(), 1, 1)
        For iCount = 0 To CInt(rst.RecordCount - 1)
            If iCount = 0 Then
                xElm = CreateElement(xDoc, xElm, eName)
            Else
                xElm = CreateElement(xDoc, xElm.ParentNode, eName)
            End If
            For iField = 0 To CInt(rst.Fields.Count - 1)
                CreateAttr(xDoc, xElm, rst.Fields(iField).Name.ToString() + "", rst.Fields(iField).Value.ToString() + "")
            Next
            rst.MoveNext()
        Next
        rst = Nothing
    End Sub
    ''' <summary>
    ''' NameList holds two attribute names split on "|", and each item of aValueList is read as a
    ''' pair (0) and (1). Example: NameList "code|name", bLine True and one item ("P1","Top") give
    ''' an element with code "" and name "--------", then one with code "P1" and name "Top". i tells
    ''' whether the next element is the first child or a sibling.
    ''' </summary>
    Private Sub GenerateXmlFromArray(ByVal xDoc As XmlDocument, ByVal xElm As XmlElement, ByVal aValueList As Object, ByVal eName As String, ByVal NameList As String, Optional ByVal bLine As Boolean = False)
        Dim arrName() As String
        Dim i As Integer = 0
        Dim arrValue As Object
        arrName = Split(NameList, "|", , CompareMethod.Binary)
        ' The placeholder counts as the first element, so incrementing i makes every real item its
        ' sibling.
        If bLine Then
            xElm = CreateElement(xDoc, xElm, eName)
            CreateAttr(xDoc, xElm, arrName(0), "")
            CreateAttr(xDoc, xElm, arrName(1), "--------")
            i = i + 1
        End If
        ' With an empty list and bLine False nothing is added. xElm is a by-value copy, so moving
        ' it never shifts the caller's cursor.
        For Each arrValue In aValueList
            If i = 0 Then
                xElm = CreateElement(xDoc, xElm, eName)
            Else
                xElm = CreateElement(xDoc, xElm.ParentNode, eName)
            End If
            CreateAttr(xDoc, xElm, arrName(0), arrValue(0))
            CreateAttr(xDoc, xElm, arrName(1), arrValue(1))
            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as GenerateXmlFromArray with fixed attribute names. Each module item gives
    ''' gguid from item 2 and name from item 4, HTML-encoded and prefixed with what
    ''' utils.PModLeftSpace returns for item 0.
    ''' </summary>
    Private Sub GenerateModXml(ByVal xDoc As XmlDocument, ByVal xElm As XmlElement, ByVal aValueList As Object, ByVal bLine As Boolean)
        Dim arrModule As Object
        Dim i As Integer = 0
        Dim modName As String
        If bLine Then
            xElm = CreateElement(xDoc, xElm, "module")
            CreateAttr(xDoc, xElm, "gguid", "")
            CreateAttr(xDoc, xElm, "name", "--------")
            i = i + 1
        End If
        For Each arrModule In aValueList
            If i = 0 Then
                xElm = CreateElement(xDoc, xElm, "module")
            Else
                xElm = CreateElement(xDoc, xElm.ParentNode, "module")
            End If
            modName = utils.PModLeftSpace(arrModule(0)) & utils.HtmlEncode(arrModule(4))
            CreateAttr(xDoc, xElm, "gguid", arrModule(2))
            CreateAttr(xDoc, xElm, "name", modName)
            i = i + 1
        Next
    End Sub
    ''' <summary>
    ''' 将布尔类型表转化为xml
    ''' </summary>
    ''' <param name="xDoc"></param>
    ''' <param name="xElm"></param>
    ''' <param name="eName"></param>
    ''' <param name="NameList"></param>
    ''' <remarks></remarks>
    Private Sub GenerateXmlFromBoolean(ByVal xDoc As XmlDocument, ByVal xElm As XmlElement, ByVal eName As String, ByVal NameList As String)
        ' Emits two eName entries under xElm: code Y with the localized yes text and code N with
        ' the no text, the labels excelplan_load also uses for iftrace.
        Dim arrName() As String
        arrName = Split(NameList, "|", , CompareMethod.Binary)
        xElm = CreateElement(xDoc, xElm, eName)
        CreateAttr(xDoc, xElm, arrName(0), "Y")
        CreateAttr(xDoc, xElm, arrName(1), utils.getRes("plan_res", "ptChineseYes"))
        xElm = CreateElement(xDoc, xElm.ParentNode, eName)
        CreateAttr(xDoc, xElm, arrName(0), "N")
        CreateAttr(xDoc, xElm, arrName(1), utils.getRes("plan_res", "ptChineseNo"))
    End Sub
    ''' <summary>
    ''' 生成信息xml
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <param name="xmlElm"></param>
    ''' <param name="ErrType"></param>
    ''' <param name="ErrNumber"></param>
    ''' <param name="ErrSource"></param>
    ''' <param name="ErrDescription"></param>
    ''' <param name="ErrRow"></param>
    ''' <param name="ErrCol"></param>
    ''' <remarks></remarks>
    Private Sub GenerateMessage(ByVal xmlDoc As XmlDocument, ByVal xmlElm As XmlElement, _
    ByVal ErrType As String, ByVal ErrNumber As Integer, ByVal ErrSource As String, ByVal ErrDescription As String, Optional ByVal ErrRow As Integer = 0, Optional ByVal ErrCol As Integer = 0)
        ' RemoveAll drops the declaration and any partial response, so an error raised halfway
        ' through a load leaves no half-built list behind.
        xmlDoc.RemoveAll()
        Dim xProc As XmlProcessingInstruction = xmlDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xmlDoc.AppendChild(xProc)
        ' Message shape: a prmmessage root with type, number, row and col attributes, and source
        ' and description child elements holding the texts.
        xmlElm = CreateRootElement(xmlDoc, "prmmessage")
        CreateAttr(xmlDoc, xmlElm, "type", ErrType)
        CreateAttr(xmlDoc, xmlElm, "number", ErrNumber.ToString)
        CreateAttr(xmlDoc, xmlElm, "row", ErrRow.ToString)
        CreateAttr(xmlDoc, xmlElm, "col", ErrCol.ToString)
        ' CreateElement returns the source element, so ParentNode is used to place description
        ' beside it under prmmessage.
        xmlElm = CreateElement(xmlDoc, xmlElm, "source", ErrSource)
        xmlElm = CreateElement(xmlDoc, xmlElm.ParentNode, "description", ErrDescription)
    End Sub
#Region "专用函数"
    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before single quotes are doubled; it's
    ''' becomes it''s, so the value stays inside a quoted SQL literal.
    ''' </summary>
    Private Function SQLStrEnc(ByVal sValue As Object) As String
        Return Replace(sValue & "", "'", "''")
    End Function
    ''' <summary>
    ''' Returns the gguid from the current row of the recordset opened for the given ucd.
    ''' </summary>
    Private Function GetUguidByUcd(ByVal Ucd As String) As String
        Dim sSQL As String
        Dim rstTmp As Object
        sSQL = "select gguid from sys_user where ucd='" + SQLStrEnc(Ucd) + "'"
        rstTmp = CreateObject("ADODB.Recordset")
        db.OpenDbRst("", sSQL, rstTmp, False)
        GetUguidByUcd = rstTmp("gguid").value.ToString()
    End Function
    ''' <summary>
    ''' An empty pduration counts as 0 and an empty pdurationfmt as 1, the format the save writes;
    ''' the pair goes to WorkTimeConvert with target 2. A numeric result is rounded to two places
    ''' before SFormatNumber. A task saved with worktime 1.5 holds pduration 90 in format 1.
    ''' </summary>
    Private Function GetDurationValue(ByVal objRst) As String
        Dim intValue As Object
        Dim intFmt As Object
        Dim strValue As Object
        If objRst("pduration").Value.ToString() + "" = "" Then
            intValue = 0
        Else
            intValue = CLng(objRst("pduration").Value.ToString() + "")
        End If
        If objRst("pdurationfmt").Value.ToString() + "" = "" Then
            intFmt = 1
        Else
            intFmt = CLng(objRst("pdurationfmt").Value.ToString() + "")
        End If
        strValue = utils.WorkTimeConvert(intValue, intFmt, 2)
        If IsNumeric(strValue) Then
            strValue = Math.Round(strValue, 2)
        End If
        GetDurationValue = utils.SFormatNumber(strValue)
    End Function
    ''' <summary>
    ''' Stored progress is divided by 100, so 75 becomes 0.75; an empty or whitespace-only value
    ''' passes through unchanged, and a non-numeric one makes CDbl throw.
    ''' </summary>
    Private Function GetProgressValue(ByVal objRst) As String
        Dim strValue As Object
        strValue = objRst("progress").Value.ToString()
        If Trim(strValue & "") <> "" Then
            strValue = CDbl(strValue) / 100
        End If
        GetProgressValue = strValue
    End Function
    ''' <summary>
    ''' Walks every system user and emits one eName element for each who is the project's padmin or
    ''' tadmin, or appears in getPMemList with flag "Y". bAll puts an all-members entry with empty
    ''' uguid first. Attributes take uguid from user item 0, ucd from item 1 and uname from item 2,
    ''' each HTML-encoded.
    ''' </summary>
    Private Sub GeneratePMenXml(ByVal xDoc As XmlDocument, ByVal xElm As XmlElement, ByVal eName As String, ByVal bAll As Boolean, ByVal Pguid As String)
        Dim i As Integer = 0
        Dim rstUser As Object
        Dim rstMem As Object
        Dim sMemUcd As String
        If bAll Then
            xElm = CreateElement(xDoc, xElm, eName)
            CreateAttr(xDoc, xElm, "uguid", "")
            CreateAttr(xDoc, xElm, "ucd", "")
            CreateAttr(xDoc, xElm, "uname", utils.getRes("plan_res", "ptAllProjPerson"))
            i = i + 1
        End If
        rstMem = utils.getPMemList(Pguid)
        rstUser = utils.getUserList()
        Dim arrMem As Object
        Dim arrUser As Object
        For Each arrUser In rstUser
            sMemUcd = arrUser(0)
            ' The admin match is tested first and skips the member scan, so an admin who is also a
            ' member appears once. i only moves from 0 to 1, after which every element is added
            ' beside the first.
            If utils.getProjValue(Pguid, "padmin") = sMemUcd Or utils.getProjValue(Pguid, "tadmin") = sMemUcd Then
                If i = 0 Then
                    xElm = CreateElement(xDoc, xElm, eName)
                    i = i + 1
                Else
                    xElm = CreateElement(xDoc, xElm.ParentNode, eName)
                End If
                '将人员信息写入
                CreateAttr(xDoc, xElm, "uguid", utils.HtmlEncode(sMemUcd))
                CreateAttr(xDoc, xElm, "ucd", utils.HtmlEncode(arrUser(1)))
                CreateAttr(xDoc, xElm, "uname", utils.HtmlEncode(arrUser(2)))
            Else
                ' A member whose flag is anything other than "Y" (case-insensitive) is left out.
                For Each arrMem In rstMem
                    If arrMem(0) = sMemUcd Then
                        If UCase(arrMem(1)) = "Y" Then
                            If i = 0 Then
                                xElm = CreateElement(xDoc, xElm, eName)
                                i = i + 1
                            Else
                                xElm = CreateElement(xDoc, xElm.ParentNode, eName)
                            End If
                            '将人员信息写入
                            CreateAttr(xDoc, xElm, "uguid", utils.HtmlEncode(sMemUcd))
                            CreateAttr(xDoc, xElm, "ucd", utils.HtmlEncode(arrUser(1)))
                            CreateAttr(xDoc, xElm, "uname", utils.HtmlEncode(arrUser(2)))
                        End If
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Linear search of arrOldPlanGuid. A gguid in the old list is an existing task and goes to
    ''' UpdateNode; anything else, including gguids generated during this save, goes to NewNode.
    ''' Check passes through unchanged.
    ''' </summary>
    Private Sub ProcessNode(ByVal xNode As XmlElement, ByVal Check As Boolean)
        Dim iLoop As Integer = 0
        For iLoop = 0 To UBound(arrOldPlanGuid) Step 1
            If arrOldPlanGuid(iLoop) = xNode.Attributes("gguid").Value Then
                UpdateNode(xNode, Check)
                Exit Sub
            End If
        Next
        NewNode(xNode, Check)
    End Sub
    ''' <summary>
    ''' Applies one planlist row to an existing prm_task row. With Check True it only normalises
    ''' tasktp and checks the row against the stored task. With Check False it computes the parent
    ''' and sortid, writes either the full row (ifupdate "Y") or only placement fields, refreshes
    ''' relations and the parent schedule, and may send a plan message.
    ''' </summary>
    Private Sub UpdateNode(ByVal xNode As XmlElement, ByVal Check As Boolean)
        Dim tGGUID As String
        Dim tParentGguid As String
        Dim worktime, state As String
        Dim endtime, starttime As Date
        Dim checkercd, testercd, mastercd As String
        Dim taskpriority, tasktp, taskseverity, issubproj, taskname, version As String
        Dim iflevel As Integer
        Dim sortid As String
        Dim phase, caltype, iftrace As String
        Dim memo, progress As String
        Dim sPreGuid As String
        Dim arrCAT As Object
        Dim sTHGUID As Object
        Dim sSpanDate As Object
        tGGUID = xNode.Attributes("gguid").Value
        ' Attribute values convert implicitly: level to Integer, starttime and endtime to Date. A
        ' missing attribute makes Attributes(...) Nothing, and the .Value access then throws.
        iflevel = xNode.Attributes("level").Value
        starttime = xNode.Attributes("starttime").Value
        endtime = xNode.Attributes("endtime").Value
        worktime = xNode.Attributes("worktime").Value
        progress = xNode.Attributes("progress").Value
        memo = xNode.Attributes("taskmemo").Value
        taskname = xNode.Attributes("taskname").Value
        testercd = xNode.Attributes("testuguid").Value
        mastercd = xNode.Attributes("masteruguid").Value
        checkercd = xNode.Attributes("checkuguid").Value
        state = xNode.Attributes("state").Value
        iftrace = xNode.Attributes("iftrace").Value
        version = xNode.Attributes("vguid").Value
        phase = xNode.Attributes("taskphase").Value
        tasktp = xNode.Attributes("tasktp").Value
        caltype = xNode.Attributes("caltype").Value
        ' An empty calendar type falls back to CAL_DEFAULT before it is validated or written.
        If caltype = "" Then
            caltype = "CAL_DEFAULT"
        End If
        taskpriority = xNode.Attributes("priority").Value
        taskseverity = xNode.Attributes("severity").Value
        issubproj = xNode.Attributes("isdirectory").Value
        Dim otask As New seldenix.business.TaskPage
        '未实施状态不允许修改开始时间、结束时间
        Select Case UCase(issubproj)
            Case "Y"
                tasktp = ""
            Case "N"
                If tasktp = "" Then
                    tasktp = "OTHER"
                    If testercd = "" Then
                        Throw New seldenix.business.SeldenixException("UpdateError", 999, tGGUID, utils.getRes("excelplan_res", "NeedTester"), xNode.Attributes("Row").Value, 0)
                    End If
                End If
            Case ""
                If GetTaskTP(tGGUID) = "" Then
                    tasktp = ""
                Else
                    If tasktp = "" Then
                        tasktp = "OTHER"
                        If testercd = "" Then
                            Throw New seldenix.business.SeldenixException("UpdateError", 999, tGGUID, utils.getRes("excelplan_res", "NeedTester"), xNode.Attributes("Row").Value, 0)
                        End If
                    End If
                End If
        End Select
        ' Check pass: a non-empty isdirectory must be a change CheckTaskType allows, and a
        ' directory row may change level only if CheckLevelChange agrees. Directory rows then
        ' return; other rows simply fall out of the If.
        If Check = True Then
            If Not issubproj = "" Then
                If Not CheckTaskType(tGGUID, issubproj) Then
                    Throw New seldenix.business.SeldenixException("UpdateError", 999, tGGUID, utils.getRes("excelplan_res", "NOTALLOWEDITTASKTP"), xNode.Attributes("Row").Value, 0)
                End If
            End If
            If issubproj = "Y" Then
                If Not CheckLevelChange(tGGUID, iflevel) Then
                    Throw New seldenix.business.SeldenixException("UpdateError", 999, tGGUID, utils.getRes("excelplan_res", "NOTALLOWEDITTASKLEVEL"), xNode.Attributes("Row").Value, 0)
                End If
                Exit Sub
            End If
        Else
            ' Write pass: the parent is the nearest earlier planlist row one level up. The sortid
            ' is placed after the preceding sibling node's task, or at the start when the row is
            ' first, through GetSortIDForUpdate.
            tParentGguid = Getgguidp(tGGUID, iflevel)
            If xNode.PreviousSibling Is Nothing Then
                sPreGuid = ""
            Else
                sPreGuid = xNode.PreviousSibling.Attributes("gguid").Value
            End If
            sortid = GetSortIDForUpdate(pguid, sPreGuid, iflevel)
            '更新SQL
            SqlTotal = ""
            If xNode.Attributes("ifupdate").Value = "Y" Then  '如果本行信息发生过更改则更新prm_task表
                ' Worked numbers: worktime 1.26 hours gives 75.6 minutes for
                ' CalculateAverageWorkTime, while the history entry and pduration use the value
                ' rounded to one decimal, 1.3 × 60 = 78. The sSpanDate variable handed to this
                ' call is what later lands in pspandate, and arrCAT lands in ptaskoverload.
                arrCAT = utils.CalculateAverageWorkTime(CDbl(worktime) * 60, starttime, endtime, caltype, sSpanDate)
                '记录任务劳动量变更历史
                sTHGUID = otask.AddTaskHistory(pguid, tGGUID, "EXCELEDIT", testercd, Math.Round(CDbl(worktime), 1) * 60, starttime, endtime, sSpanDate, progress, state, "old", "old", sPlanchangereason, "")
                ' An empty progress is stored as 0, and CDbl puts the number into the SQL
                ' unquoted.
                If CStr(progress & "") = "" Then progress = 0
                '由于web的excel控件没有对时间进行完整的format，比如“2009-1-1”,xml上传之后为“2009/1/1 0:00:00”，当值是“2009-1-10”之类的时候xml处理系统自动把xlm内的字符串转化为了ISO格式  "2009-01-10T00:00:00.000"，写入数据库的时候oledb会自动把ISO格式写入默认的  “2009-1-10”格式
                SqlTotal = SqlTotal & "update prm_task set gguidp ='" & SQLStrEnc(tParentGguid) & _
                       "',tasktp ='" & SQLStrEnc(tasktp) & _
                        "',sortid ='" & sortid & _
                        "',taskphase =" & utils.SqlEncodeUnicode(phase) & _
                        ",name =" & utils.SqlEncodeUnicode(taskname) & _
                        ",vguid='" & SQLStrEnc(version) & _
                        "',masteruguid='" & SQLStrEnc(mastercd) & _
                        "',testuguid='" & SQLStrEnc(testercd) & _
                        "',checkuguid='" & SQLStrEnc(checkercd) & _
                        "',caltype=" & utils.SqlEncodeUnicode(caltype) & _
                        ",startdate=" & utils.SDateTimeEnc(starttime) & _
                        ",finishdate=" & utils.SDateTimeEnc(endtime) & _
                        ",pstartdate=" & utils.SDateTimeEnc(starttime) & _
                        ",pfinishdate=" & utils.SDateTimeEnc(endtime) & _
                        ",state='" & SQLStrEnc(state) & _
                        "',taskmemo=" & utils.SqlEncodeUnicode(memo) & _
                        ",progress=" & CDbl(progress) & _
                        ",mtime=" & utils.SDateTimeEnc(utils.GetNowTime()) & _
                        ",pduration=" & Math.Round(CDbl(worktime), 1) & "*60,pdurationfmt=1" & "," & _
                        "iftrace='" & SQLStrEnc(iftrace) & _
                        "',priority=" & utils.SqlEncodeUnicode(taskpriority) & ",severity=" & utils.SqlEncodeUnicode(taskseverity) & ",tlevel=" & iflevel & ",pspandate=" & sSpanDate & ",ptaskoverload=" & arrCAT & " where gguid='" & SQLStrEnc(tGGUID) & "' and pguid='" & SQLStrEnc(pguid) & "'" & vbCrLf
            Else    '如果相关信息木有改过则更新tlevel
                ' When ifupdate is not "Y" only gguidp, tasktp, sortid and tlevel change, so a
                ' moved or re-indented row is repositioned without touching dates, people or work.
                SqlTotal = SqlTotal & "update prm_task set gguidp ='" & SQLStrEnc(tParentGguid) & "',tasktp ='" & SQLStrEnc(tasktp) & "',sortid ='" & sortid & "',tlevel=" & iflevel & " where gguid='" & SQLStrEnc(tGGUID) & "' and pguid='" & SQLStrEnc(pguid) & "'" & vbCrLf
            End If
            ' The update commits on its own before DeleteRelationAndInsertSelf and
            ' updateParentSchedule run for this task and its parent.
            ExecSQLCmd(SqlTotal)
            otask.DeleteRelationAndInsertSelf(pguid, tGGUID)
            otask.updateParentSchedule(pguid, tParentGguid, starttime, endtime, tGGUID)
            ' sTHGUID is only assigned when ifupdate is "Y", hence the same guard here. A message
            ' is sent only for the WORKTIME, WORKUGUID or STATE results of AddTaskHistory, with
            ' False here where NewNode passes True.
            If xNode.Attributes("ifupdate").Value = "Y" Then
                If sTHGUID = "WORKTIME" Or sTHGUID = "WORKUGUID" Or sTHGUID = "STATE" Then
                    otask.SendPlanMsg(pguid, tGGUID, uguid, False)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts one planlist row as a new prm_task. With Check True it only applies the tasktp
    ''' default and the tester rule. Otherwise it inserts the task, then updates real work time,
    ''' relations and the parent schedule, and may send a plan message.
    ''' </summary>
    Private Sub NewNode(ByVal xNode As XmlElement, ByVal Check As Boolean)
        Dim tGGUID As String
        Dim tParentGguid As String
        Dim worktime, state As String
        Dim endtime, starttime As Date
        Dim checkercd, testercd, mastercd As String
        Dim taskpriority, tasktp, taskseverity, issubproj, taskname, version As String

        Dim iflevel As Integer
        Dim phase, caltype, iftrace As String
        Dim memo, progress As String
        Dim arrCAT As Object

        Dim sTHGUID As Object
        Dim sSpanDate As Object
        tGGUID = xNode.Attributes("gguid").Value
        iflevel = xNode.Attributes("level").Value
        starttime = xNode.Attributes("starttime").Value
        endtime = xNode.Attributes("endtime").Value
        worktime = xNode.Attributes("worktime").Value
        progress = xNode.Attributes("progress").Value
        memo = xNode.Attributes("taskmemo").Value
        taskname = xNode.Attributes("taskname").Value
        testercd = xNode.Attributes("testuguid").Value
        mastercd = xNode.Attributes("masteruguid").Value
        checkercd = xNode.Attributes("checkuguid").Value
        state = xNode.Attributes("state").Value
        iftrace = xNode.Attributes("iftrace").Value
        version = xNode.Attributes("vguid").Value
        phase = xNode.Attributes("taskphase").Value
        tasktp = xNode.Attributes("tasktp").Value
        caltype = xNode.Attributes("caltype").Value
        If caltype = "" Then
            caltype = "CAL_DEFAULT"
        End If
        taskpriority = xNode.Attributes("priority").Value
        taskseverity = xNode.Attributes("severity").Value
        issubproj = xNode.Attributes("isdirectory").Value
        ' Unlike UpdateNode, an empty isdirectory is treated like "N" since there is no stored
        ' task to consult: an empty tasktp becomes OTHER and then needs a tester.
        Select Case UCase(issubproj)
            Case "Y"
                tasktp = ""
            Case "N", ""
                If tasktp = "" Then
                    tasktp = "OTHER"
                    If testercd = "" Then
                        Throw New seldenix.business.SeldenixException("UpdateError", 999, tGGUID, utils.getRes("excelplan_res", "NeedTester"), xNode.Attributes("Row").Value, 0)
                    End If
                End If
        End Select
        If Check = True Then
            Exit Sub
        Else
            ' The parent is found as in UpdateNode, but sortid comes from Getsortid for that
            ' parent rather than from the previous sibling.
            tParentGguid = Getgguidp(tGGUID, iflevel)
            '更新SQL
            Dim otask As New seldenix.business.TaskPage
            SqlTotal = ""
            ' Here history, average work time and pduration all use worktime unrounded, so 1.26
            ' hours is 75.6 minutes in each.
            arrCAT = utils.CalculateAverageWorkTime(CDbl(worktime) * 60, starttime, endtime, caltype, sSpanDate)
            sTHGUID = otask.AddTaskHistory(pguid, tGGUID, "EXCELEDIT", testercd, CDbl(worktime) * 60, starttime, endtime, sSpanDate, progress, state, "old", "old", sPlanchangereason, "")
            If CStr(progress & "") = "" Then progress = 0
            ' Column values worth noting: uguid is the saving user, btime and mtime are both now,
            ' pdurationfmt is 1, pspandatefmt 3, and worktime and worktime2 start at 0.
            SqlTotal = SqlTotal & "insert into prm_task(gguid,gguidp,taskphase, tasktp,name,pguid,vguid," & _
                "masteruguid,testuguid,checkuguid,caltype, startdate, finishdate,pstartdate,pfinishdate," & _
                "state,taskmemo,uguid, progress, sortid,btime,mtime,tlevel,pduration,pdurationfmt," & _
                "iftrace,priority,severity,pspandate,pspandatefmt,ptaskoverload,worktime,worktime2) " & _
                "values ('" & SQLStrEnc(tGGUID) & _
                        "','" & SQLStrEnc(tParentGguid) & _
                        "'," & utils.SqlEncodeUnicode(phase) & _
                        "," & utils.SqlEncodeUnicode(tasktp) & _
                        "," & utils.SqlEncodeUnicode(taskname) & _
                        ",'" & SQLStrEnc(pguid) & _
                "','" & SQLStrEnc(version) & _
                "','" & SQLStrEnc(mastercd) & "','" & SQLStrEnc(testercd) & _
                "','" & SQLStrEnc(checkercd) & _
                        "'," & utils.SqlEncodeUnicode(caltype) & _
                        "," & utils.SDateTimeEnc(starttime) & _
                        "," & utils.SDateTimeEnc(endtime) & _
                        "," & utils.SDateTimeEnc(starttime) & _
                        "," & utils.SDateTimeEnc(endtime) & _
                        ",'" & SQLStrEnc(state) & _
                        "'," & utils.SqlEncodeUnicode(memo) & _
                        ",'" & uguid & _
                        "'," & CDbl(progress) & _
                        "," & Getsortid(pguid, tParentGguid) & _
                        "," & utils.SDateTimeEnc(utils.GetNowTime()) & _
                        "," & utils.SDateTimeEnc(utils.GetNowTime()) & _
                         "," & iflevel & _
                         "," & CDbl(worktime) & _
                         "*60,1," & _
                        "'" & SQLStrEnc(iftrace) & "'," & utils.SqlEncodeUnicode(taskpriority) & _
                        "," & utils.SqlEncodeUnicode(taskseverity) _
                         & "," & sSpanDate & ",3," & arrCAT & ",0,0)" & vbCrLf
            ExecSQLCmd(SqlTotal)
            ' The insert has already committed, so a failure in any of these TaskPage calls leaves
            ' the new row in place.
            otask.UpdateTaskRealWorkTime(tGGUID)
            otask.DeleteRelationAndInsertSelf(pguid, tGGUID)
            otask.updateParentSchedule(pguid, tParentGguid, starttime, endtime, tGGUID)
            ' The True flag marks a newly inserted task; UpdateNode passes False for the same
            ' message.
            If sTHGUID = "WORKTIME" Or sTHGUID = "WORKUGUID" Or sTHGUID = "STATE" Then
                otask.SendPlanMsg(pguid, tGGUID, uguid, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refuses to delete a task that still has child tasks, prm_works rows or daily_taskcontent
    ''' rows, throwing UpdateError with the task guid and row 0. Otherwise it removes the task's
    ''' relation rows, as parent or child, and then the task row.
    ''' </summary>
    Private Sub DeleteTask(ByVal pguid, ByVal tguid)
        Dim sql As String
        Dim iCount As Integer
        Dim sErr As String
        'check child,work,taskcontent for irrational data.

        sql = "select count(*) from prm_task where gguidp='" & SQLStrEnc(tguid) & "'"
        iCount = db.getSQLCount2("", sql)
        If iCount > 0 Then
            sErr = utils.getRes("plan_res", "ptTaskDelAlertTask")
            Throw New seldenix.business.SeldenixException("UpdateError", 999, tguid, sErr, 0, 0)
        End If

        sql = "select count(*) from prm_works where tguid='" & SQLStrEnc(tguid) & "'"
        iCount = db.getSQLCount2("", sql)
        If iCount > 0 Then
            sErr = utils.getRes("plan_res", "ptTaskDelAlertWork")
            Throw New seldenix.business.SeldenixException("UpdateError", 999, tguid, sErr, 0, 0)
        End If

        sql = "select count(gguid) from daily_taskcontent where tguid='" & SQLStrEnc(tguid) & "'"
        iCount = db.getSQLCount2("", sql)
        If iCount <> 0 Then
            sErr = utils.getRes("plan_res", "ptTaskDelAlertDaily")
            Throw New seldenix.business.SeldenixException("UpdateError", 999, tguid, sErr, 0, 0)
        End If

        ' Relations are deleted first, and both deletes share one ExecSQLCmd call, so they commit
        ' or roll back together.
        SqlTotal = ""
        SqlTotal = SqlTotal + "delete from prm_task_relation where pguid='" & SQLStrEnc(pguid) & "' and (parentguid='" & SQLStrEnc(tguid) & "' or childguid='" & SQLStrEnc(tguid) & "')" & vbCrLf
        SqlTotal = SqlTotal & "delete from prm_task where gguid='" & SQLStrEnc(tguid) & "' and pguid='" & SQLStrEnc(pguid) & "'" & vbCrLf
        ExecSQLCmd(SqlTotal)
    End Sub

    ''' <summary>
    ''' Compares the stored tasktp with the requested isdirectory. Accepted: stored empty with "Y";
    ''' stored non-empty with ""; stored empty with "N" when no task has it as gguidp; stored
    ''' non-empty with "Y" when no daily_taskcontent rows reference it. Every other combination
    ''' returns False, and the comparisons are case-sensitive.
    ''' </summary>
    Private Function CheckTaskType(ByVal gguid As String, ByVal TaskType As String) As Boolean
        Dim sql As String
        Dim iCount As Integer
        Dim rstTmp As Object
        sql = ""
        sql = "select tasktp from prm_task where gguid='" + SQLStrEnc(gguid) + "'"
        rstTmp = CreateObject("ADODB.Recordset")
        db.OpenDbRst("", sql, rstTmp, False)
        '项目级任务信息禁止修改.
        If rstTmp("tasktp").value.ToString + "" = "" And TaskType = "Y" Then
            Return True
        End If
        If rstTmp("tasktp").value.ToString + "" <> "" And TaskType = "" Then
            Return True
        End If
        If rstTmp("tasktp").value.ToString + "" = "" And TaskType = "N" Then
            sql = "select count(*) as count from prm_task where gguidp='" + SQLStrEnc(gguid) + "'"
            iCount = db.getSQLCount2("", sql)
            If iCount <= 0 Then '说明下面已经没有子任务了
                Return True
            End If
        End If
        If rstTmp("tasktp").value.ToString + "" <> "" And TaskType = "Y" Then
            sql = "select count(*) as count from daily_taskcontent where tguid='" + SQLStrEnc(gguid) + "'"
            iCount = db.getSQLCount2("", sql)
            If iCount <= 0 Then '说明下面没有填过workplan
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Finds a row's parent by document order. Level 1 returns "". Otherwise it remembers the last
    ''' planlist row at level − 1 and returns it on reaching tguid. For rows A(1), B(2), C(3), D(2),
    ''' the parent of C is B and of D is A. With no earlier row one level up the result is "", and a
    ''' tguid not in planlist yields Nothing.
    ''' </summary>
    Private Function Getgguidp(ByVal tguid As String, ByVal tLevel As Integer) As String
        Dim sPreguid As String
        Dim xL As XmlElement
        sPreguid = ""
        If tLevel = 1 Then
            Return ""
        End If
        For Each xL In xDocRequest.GetElementsByTagName("plan")
            If LCase(xL.ParentNode.Name) = "planlist" Then
                ' Levels are compared as numbers, so "2" and "2.0" both count as level 2.
                If CDbl(xL.Attributes("level").Value) = tLevel - 1 Then
                    sPreguid = xL.Attributes("gguid").Value
                End If
                If xL.Attributes("gguid").Value = tguid Then
                    Return sPreguid
                End If
            End If
        Next xL
        Return Nothing
    End Function
    ''' <summary>
    ''' Delegates to TaskPage.getSonSortID for the given parent; only NewNode uses it.
    ''' </summary>
    Private Function Getsortid(ByVal projectguid As String, ByVal tguidp As String) As String
        Dim oTask As New seldenix.business.TaskPage
        Return oTask.getSonSortID(projectguid, tguidp)
    End Function

    ''' <summary>
    ''' Runs one batch, possibly several statements joined by vbCrLf, in its own transaction on a
    ''' new connection. ADO writes the affected-record count into the function's return variable
    ''' through Execute's second argument. On error it rolls back and rethrows as ExecSQLError with
    ''' the original source and message.
    ''' </summary>
    Private Function ExecSQLCmd(ByVal sSql As String) As Integer
        Dim con As Object
        con = CreateObject("ADODB.Connection")
        Try
            con.Open(db.getDbDsn())
            con.BeginTrans()
            con.Execute(sSql, ExecSQLCmd)
            con.CommitTrans()
            ' Exit Function still passes through Finally, so the connection is closed after a
            ' commit as well.
            Exit Function
        Catch err As Exception
            con.RollbackTrans()
            ExecSQLCmd = 0
            Throw New SeldenixException("ExecSQLError", 999, err.Source, err.Message, 0, 0)
        Finally
            con.Close()
            con = Nothing
        End Try
    End Function
    ''' <summary>
    ''' A directory row may keep its stored tlevel freely; changing it is allowed only when no task
    ''' names it as gguidp. Levels compare as strings, so a stored 2 matches Level 2.
    ''' </summary>
    Private Function CheckLevelChange(ByVal gguid As String, ByVal Level As Integer) As Boolean
        Dim sql As String
        Dim iCount As Integer
        Dim rstTmp As Object
        sql = "select tlevel from prm_task where gguid='" + SQLStrEnc(gguid) + "'"
        rstTmp = CreateObject("ADODB.Recordset")
        db.OpenDbRst("", sql, rstTmp, False)
        If rstTmp("tlevel").value.ToString + "" = Level.ToString Then
            Return True
        End If
        sql = "select count(*) as count from prm_task where gguidp='" + SQLStrEnc(gguid) + "'"
        iCount = db.getSQLCount2("", sql)
        If iCount <= 0 Then '说明下面已经没有子任务了
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the stored tasktp, "" when empty; UpdateNode uses it to decide whether a row with a
    ''' blank isdirectory is a directory.
    ''' </summary>
    Private Function GetTaskTP(ByVal gguid As String) As String
        Dim sql As String
        Dim rstTmp As Object
        sql = "select tasktp from prm_task where gguid='" + SQLStrEnc(gguid) + "'"
        rstTmp = CreateObject("ADODB.Recordset")
        db.OpenDbRst("", sql, rstTmp, False)
        Return rstTmp("tasktp").value.ToString + ""
    End Function
    '根据要插入任务的前一个兄弟任务得到sortid。
    Public Function GetSortIDForUpdate(ByVal pguid As String, ByVal sBrotherTGuid As String, ByVal MyLevel As Integer) As String
        Dim sBrother_SortID As String, rLoop As Integer, rst As Object, sSQL As String, i As Integer
        Dim sNextID_Original As String

        Dim iMe As Integer
        ' With no preceding row iMe stays 0 and the result is "1". Otherwise the loop counts
        ' following rows, in sortid order, that share MyLevel and pass the SaveState test. ""
        ' stops at once, "NP" continues over states Y or X, "YX" over N or P, and any other value
        ' over rows in that state. Example: brother sortid 10, filter NP, two same-level rows in
        ' state Y, then one in N: rLoop 2, iMe 13, result "14".
        If sBrotherTGuid = "" Then
            iMe = 0
        Else
            '获得新插入任务的前一个兄弟的SORTID
            sSQL = "select sortid from prm_task where gguid = '" + SQLStrEnc(sBrotherTGuid) + "' and pguid='" + SQLStrEnc(pguid) + "'"
            ' The brother's sortid is read through getSQLCount2 and placed unquoted into the next
            ' query, so it is handled as a number.
            sBrother_SortID = db.getSQLCount2("", sSQL)

            sNextID_Original = (CDbl(sBrother_SortID) + 1)

            '开始整理，用作更新的原始数据
            sSQL = "Select sortid,tlevel,state From prm_task Where sortid > " & sBrother_SortID & " And pguid='" + SQLStrEnc(pguid) + "' order by sortid"    '只有同一个项目中的任务才需要变动
            rst = CreateObject("ADODB.Recordset")
            db.OpenDbRst("", sSQL, rst, False)
            rLoop = 0
            For i = 0 To rst.RecordCount - 1
                If rst.Fields("tlevel").Value <> MyLevel Then Exit For  '同层次任务结密，不是要移动的任务类型。退出

                Select Case UCase(SaveState)
                    Case ""
                        Exit For
                    Case "NP"
                        If (CStr(rst.Fields("state").Value) = "Y" Or CStr(rst.Fields("state").Value) = "X") = False Then Exit For '计划里面的非计划任务不需要移动
                    Case "YX"
                        If (CStr(rst.Fields("state").Value) = "N" Or CStr(rst.Fields("state").Value) = "P") = False Then Exit For  '计划里面的计划任务不需要移动
                    Case Else
                        If (CStr(rst.Fields("state").Value) <> SaveState) Then Exit For '非本状态任务不需要移动
                End Select
                rst.MoveNext()
                rLoop = rLoop + 1
            Next i

            iMe = sNextID_Original + rLoop
        End If

        ' String + Integer adds numerically here, so "13" + 1 yields 14, returned as "14" rather
        ' than a concatenation.
        Return CType(iMe, String) + 1

    End Function
    ''' <summary>
    ''' Only an isvalid of exactly "N" blocks the save; any other stored value passes.
    ''' </summary>
    Private Sub VerifyProjectValid(ByVal pguid As String)
        Dim rstTmp As Object
        Dim sql As String
        sql = "Select isvalid From sys_project Where gguid = '" & SQLStrEnc(pguid) & "'"
        rstTmp = CreateObject("ADODB.Recordset")
        db.OpenDbRst("", sql, rstTmp, False)
        If rstTmp.Fields("isvalid").value.ToString + "" = "N" Then
            '不合法的项目ID.
            Throw New seldenix.business.SeldenixException("SaveError", 999, pguid, utils.getRes("excelplan_res", "PrjInvalid"), 0, 0)
        End If
    End Sub
    ''' <summary>
    ''' The project's padmin passes outright; anyone else needs task_tadmin, or SaveError ManInvalid
    ''' is thrown.
    ''' </summary>
    Private Sub VerifyManValid(ByVal pguid As String, ByVal uguid As String)
        Dim sql As String
        Dim iCount As Integer
        sql = "Select count(*) From sys_project Where gguid = '" & SQLStrEnc(pguid) & "' And padmin = '" & SQLStrEnc(uguid) & "'"
        iCount = db.getSQLCount2("", sql)
        If iCount <= 0 Then
            '不是PM或系统管理员，不能修改。
            If utils.getUPerm(uguid, pguid, "task_tadmin") = False Then
                Throw New seldenix.business.SeldenixException("SaveError", 999, pguid, utils.getRes("excelplan_res", "ManInvalid"), 0, 0)
            End If
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Inserts one requirement row. reqrcd must be bracketed on both ends or on neither, and
    ''' one-sided brackets throw reqrcdError with the row. "[x]" is stripped to x ("[]" gives "1")
    ''' and passed to utils.GetBSID; a blank code goes to GetBSID with "1"; any other text is stored
    ''' as typed. "[5]" calls GetBSID(pguid, "reqr", "5"), "A-7" is kept, and "[5" is rejected.
    ''' </summary>
    Private Sub ProcessRequestNode(ByVal xNode As XmlElement)
        Dim reqrcd, reqrtp, projphase, priority, severity, version, testenv, mguid, reqroutline, reqrdesigndesc, reqrexpectation As String
        reqrcd = xNode.Attributes("reqrcd").Value
        If (Left(reqrcd, 1) = "[" And Not Right(reqrcd, 1) = "]") Or (Not Left(reqrcd, 1) = "[" And Right(reqrcd, 1) = "]") Then
            Throw New seldenix.business.SeldenixException("InsertError", 999, "", utils.getRes("excelplan_res", "reqrcdError"), xNode.Attributes("Row").Value, 0)
        End If
        If Left(reqrcd, 1) = "[" And Right(reqrcd, 1) = "]" Then
            reqrcd = Left(reqrcd, Len(reqrcd) - 1)
            reqrcd = Right(reqrcd, Len(reqrcd) - 1)
            If reqrcd = "" Then reqrcd = "1"
            reqrcd = utils.GetBSID(pguid, "reqr", reqrcd).ToString()
        End If
        If Trim(reqrcd) = "" Then
            reqrcd = "1"
            reqrcd = utils.GetBSID(pguid, "reqr", reqrcd).ToString()
        End If
        projphase = xNode.Attributes("projphase").Value
        reqrtp = xNode.Attributes("reqrtp").Value
        priority = xNode.Attributes("priority").Value
        severity = xNode.Attributes("severity").Value
        version = xNode.Attributes("version").Value
        testenv = xNode.Attributes("reqrenv").Value
        mguid = xNode.Attributes("module").Value
        reqroutline = xNode.Attributes("reqroutline").Value
        reqrdesigndesc = xNode.Attributes("reqrdesigndesc").Value
        reqrexpectation = xNode.Attributes("reqrexpectation").Value
        Dim rowcount As Integer
        ' The Row value also offsets btime from now in seconds, so Row 3 gets now + 3 s.
        rowcount = CInt(xNode.Attributes("Row").Value.ToString())
        Dim gguid, sSQL As String
        ' A fresh gguid is generated for each row; of the text fields only reqrdesigndesc passes
        ' through utils.DordatraEncode before storage.
        gguid = utils.GetGGUID().ToString
        sSQL = "insert reqr(gguid,uguid,reqrcd,projphase,reqrtp,priority,severity,vguid,reqrenv,mguid," & _
                    "reqroutline,reqrdesigndesc,reqrexpectation,pguid,btime) " & _
                    "values('" + gguid + "','" + uguid + _
                    "'," & utils.SqlEncodeUnicode(reqrcd) & "," & utils.SqlEncodeUnicode(projphase) & "," & utils.SqlEncodeUnicode(reqrtp) & _
                    "," & utils.SqlEncodeUnicode(priority) & "," & utils.SqlEncodeUnicode(severity) & "," & utils.SqlEncodeUnicode(version) & _
                    "," & utils.SqlEncodeUnicode(testenv) & "," & utils.SqlEncodeUnicode(mguid) & "," & utils.SqlEncodeUnicode(reqroutline) & "," & utils.SqlEncodeUnicode(utils.DordatraEncode(reqrdesigndesc)) & _
                    "," & utils.SqlEncodeUnicode(reqrexpectation) & ",'" & SQLStrEnc(pguid) & "'," & utils.SDateTimeEnc(System.DateTime.Now.AddSeconds(rowcount)) & ")" '时间顺续，否则可能出现依赖关系中顺序反序的情况
        ' The insert commits before logging and the workflow call, so a failure in either leaves
        ' the inserted row in place.
        ExecSQLCmd(sSQL)

        Dim acti As New RequirementForm
        Dim wks As New seldenix.common.WorkflowPage
        Call utils.WriteLog2("REQR", acti.ptLOG_CADD(), 3, gguid)
        ' The record goes to WKSChangeStateForExcelInput with SUBMIT and "R__N"; the test case and
        ' defect handlers pass "C__N" and "B__N".
        wks.WKSChangeStateForExcelInput("reqr", pguid, gguid, "", "SUBMIT", "R__N", "Y", reqroutline, "")
    End Sub
    ''' <summary>
    ''' Same code rules as ProcessRequestNode, using chkr and chkrcdError. chkrtp is stored in
    ''' column testtp, and chkrtestdesc goes through DordatraEncode.
    ''' </summary>
    Private Sub ProcessCheckNode(ByVal xNode As XmlElement)
        Dim chkrcd, chkrtp, projphase, priority, severity, version, testenv, mguid, chkroutline, chkrtestdesc, chkrexpectation As String
        chkrcd = xNode.Attributes("chkrcd").Value
        If (Left(chkrcd, 1) = "[" And Not Right(chkrcd, 1) = "]") Or (Not Left(chkrcd, 1) = "[" And Right(chkrcd, 1) = "]") Then
            Throw New seldenix.business.SeldenixException("InsertError", 999, "", utils.getRes("excelplan_res", "chkrcdError"), xNode.Attributes("Row").Value, 0)
        End If
        If Left(chkrcd, 1) = "[" And Right(chkrcd, 1) = "]" Then
            chkrcd = Left(chkrcd, Len(chkrcd) - 1)
            chkrcd = Right(chkrcd, Len(chkrcd) - 1)
            If chkrcd = "" Then chkrcd = "1"
            chkrcd = utils.GetBSID(pguid, "chkr", chkrcd).ToString()
        End If
        If Trim(chkrcd) = "" Then
            chkrcd = "1"
            chkrcd = utils.GetBSID(pguid, "chkr", chkrcd).ToString()
        End If
        projphase = xNode.Attributes("projphase").Value
        chkrtp = xNode.Attributes("chkrtp").Value
        priority = xNode.Attributes("priority").Value
        severity = xNode.Attributes("severity").Value
        version = xNode.Attributes("version").Value
        testenv = xNode.Attributes("testenv").Value
        mguid = xNode.Attributes("module").Value
        chkroutline = xNode.Attributes("chkroutline").Value
        chkrtestdesc = xNode.Attributes("chkrtestdesc").Value
        chkrexpectation = xNode.Attributes("chkrexpectation").Value
        Dim rowcount As Integer
        rowcount = CInt(xNode.Attributes("Row").Value.ToString())
        Dim gguid, sSQL As String
        gguid = utils.GetGGUID().ToString
        sSQL = "insert chkr(gguid,uguid,chkrcd,projphase,testtp,priority,severity,vguid,testenv,mguid," & _
                    "chkroutline,chkrtestdesc,chkrexpectation,pguid,btime) " & _
                    "values('" + gguid + "','" + uguid + _
                    "'," & utils.SqlEncodeUnicode(chkrcd) & "," & utils.SqlEncodeUnicode(projphase) & "," & utils.SqlEncodeUnicode(chkrtp) & _
                    "," & utils.SqlEncodeUnicode(priority) & "," & utils.SqlEncodeUnicode(severity) & "," & utils.SqlEncodeUnicode(version) & _
                    "," & utils.SqlEncodeUnicode(testenv) & "," & utils.SqlEncodeUnicode(mguid) & "," & utils.SqlEncodeUnicode(chkroutline) & "," & utils.SqlEncodeUnicode(utils.DordatraEncode(chkrtestdesc)) & _
                    "," & utils.SqlEncodeUnicode(chkrexpectation) & ",'" & SQLStrEnc(pguid) & "'," & utils.SDateTimeEnc(System.DateTime.Now.AddSeconds(rowcount)) & ")" '时间顺续，否则可能出现依赖关系中顺序反序的情况
        ExecSQLCmd(sSQL)

        Dim acti As New CheckFormSetup
        Dim wks As New seldenix.common.WorkflowPage
        ' The log entry is written under "REQR" as in the requirement handler, with CheckFormSetup
        ' supplying the log text.
        Call utils.WriteLog2("REQR", acti.ptLOG_CADD(), 3, gguid)
        wks.WKSChangeStateForExcelInput("chkr", pguid, gguid, "", "SUBMIT", "C__N", "Y", chkroutline, "")
    End Sub
    ''' <summary>
    ''' Same code rules as ProcessRequestNode, using bugr and bugcdError. reappear is stored in
    ''' column reshow, willdate goes in as text through SqlEncodeUnicode, and bugrdesc goes through
    ''' DordatraEncode.
    ''' </summary>
    Private Sub ProcessBugNode(ByVal xNode As XmlElement)
        Dim bugrcd, bugrtp, projphase, priority, severity, mguid, bugroutline, bugrdesc As String
        bugrcd = xNode.Attributes("bugrcd").Value
        If (Left(bugrcd, 1) = "[" And Not Right(bugrcd, 1) = "]") Or (Not Left(bugrcd, 1) = "[" And Right(bugrcd, 1) = "]") Then
            Throw New seldenix.business.SeldenixException("InsertError", 999, "", utils.getRes("excelplan_res", "bugcdError"), xNode.Attributes("Row").Value, 0)
        End If
        If Left(bugrcd, 1) = "[" And Right(bugrcd, 1) = "]" Then
            bugrcd = Left(bugrcd, Len(bugrcd) - 1)
            bugrcd = Right(bugrcd, Len(bugrcd) - 1)
            If bugrcd = "" Then bugrcd = "1"
            bugrcd = utils.GetBSID(pguid, "bugr", bugrcd).ToString()
        End If
        If Trim(bugrcd) = "" Then
            bugrcd = "1"
            bugrcd = utils.GetBSID(pguid, "bugr", bugrcd).ToString()
        End If
        projphase = xNode.Attributes("projphase").Value
        bugrtp = xNode.Attributes("bugrtp").Value
        priority = xNode.Attributes("priority").Value
        severity = xNode.Attributes("severity").Value
        Dim version, softenv, hardenv As String
        version = xNode.Attributes("version").Value
        softenv = xNode.Attributes("softenv").Value
        hardenv = xNode.Attributes("hardenv").Value
        Dim testlanguage, reappear, willdate As String
        testlanguage = xNode.Attributes("testlanguage").Value
        reappear = xNode.Attributes("reappear").Value
        willdate = xNode.Attributes("willdate").Value
        mguid = xNode.Attributes("module").Value
        bugroutline = xNode.Attributes("bugroutline").Value
        bugrdesc = xNode.Attributes("bugrdesc").Value
        Dim rowcount As Integer
        rowcount = CInt(xNode.Attributes("Row").Value.ToString())
        Dim gguid, sSQL As String
        gguid = utils.GetGGUID().ToString
        sSQL = "insert bugr(gguid,uguid,bugrcd,projphase,bugrtp,priority,severity,vguid,softenv,hardenv,testlanguage,reshow,willdate,mguid," & _
                    "bugroutline,bugrdesc,pguid,btime) " & _
                    "values('" + gguid + "','" + uguid + _
                    "'," & utils.SqlEncodeUnicode(bugrcd) & "," & utils.SqlEncodeUnicode(projphase) & "," & utils.SqlEncodeUnicode(bugrtp) & _
                    "," & utils.SqlEncodeUnicode(priority) & "," & utils.SqlEncodeUnicode(severity) & "," & utils.SqlEncodeUnicode(version) & _
                    "," & utils.SqlEncodeUnicode(softenv) & "," & utils.SqlEncodeUnicode(hardenv) & "," & utils.SqlEncodeUnicode(testlanguage) & "," & utils.SqlEncodeUnicode(reappear) & _
                    "," & utils.SqlEncodeUnicode(willdate) & "," & utils.SqlEncodeUnicode(mguid) & "," & utils.SqlEncodeUnicode(bugroutline) & "," & utils.SqlEncodeUnicode(utils.DordatraEncode(bugrdesc)) & _
                    ",'" & SQLStrEnc(pguid) & "'," & utils.SDateTimeEnc(System.DateTime.Now.AddSeconds(rowcount)) & ")" '时间顺续，否则可能出现依赖关系中顺序反序的情况
        ExecSQLCmd(sSQL)

        Dim acti As New bugr
        Dim wks As New seldenix.common.WorkflowPage
        ' The log entry is again written under "REQR", here with bugr supplying the log text,
        ' before the SUBMIT call with "B__N".
        Call utils.WriteLog2("REQR", acti.ptLOG_CADD(), 3, gguid)
        wks.WKSChangeStateForExcelInput("bugr", pguid, gguid, "", "SUBMIT", "B__N", "Y", bugroutline, "")
    End Sub

End Class
