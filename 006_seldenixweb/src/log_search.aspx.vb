' Serves a search page over the system log. It first checks login and the sys_logbrow permission,
' then reads operator, log type and optional date bounds from the posted form. Only when the query
' string carries submit=Y does it build the filter through the shared GridPage object, whose WHERE
' and ORDER BY text feed first a record count and then a log query joined to user names. The rows
' are bound to a five-column grid, and getTdFieldValue formats the log time and log type columns
' by reading the current row from that same GridPage recordset.
Imports seldenix.common.utils
Imports seldenix.common.list
Imports seldenix.common.db

Public Class log_search
    Inherits System.Web.UI.Page

    Protected strSql
    Protected objRst
    Protected strmsg,strop,stroptype,stropdate,strtemp
    Protected stropu,strflagB,strflagE,strBdate,strEdate
    Protected strWhere,strOrderBy,mlngTotalRds
    ''' <summary>
    ''' Shared by Page_Load and getTdFieldValue; the latter reads goWGRecordSet from it, so it only
    ''' has a row once WGBindRecordSet has run.
    ''' </summary>
    Protected objList As New seldenix.common.GridPage
	
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
    
        ' The login and permission checks run before any form input is read.
        LoginCheck()
        NoPermEnd("","sys_logbrow")
        ' Appending "" turns a missing form field (Nothing) into an empty string, so the later
        ' comparisons with "" and "1" work.
        stropu=request.Form("lstopu")& ""
        stroptype=request.Form("lstoptype") & ""
        strflagB=request.form("chkBdate") & ""
        strflagE=request.form("chkEdate") & ""
        strBdate=request.form("txtdtbegin") & ""
        strEdate=request.form("txtdtend")& ""
        ' Blank dates fall back to getnowdate(), so both bounds always hold a value.
        if strBdate="" then strBdate=getnowdate()
        if strEdate="" then strEdate=getnowdate()
        ' The end date is moved one day later and reformatted, so an end date of the 10th becomes
        ' the 11th; this shift happens even when chkEdate is not set, but the value is only used
        ' when it is.
        strEdate=FmtTime(DateAdd("d",1,strEdate))
        
        if Request.QueryString("submit") & "" ="Y" then
            objList.WGInit()
            objList.WGParamParse()
            ' Four search slots match the at most four WGAddSearch calls below; each date bound is
            ' added only when its checkbox posted "1".
            objList.WGResetSearchArray(4)
            objList.WGAddSearch("sys_log.uguid","text",stropu,"")
            objList.WGAddSearch("sys_log.logtp","ntext",stroptype,"")
            if strflagB="1" then objList.WGAddSearch("sys_log.logtime","mindate",strBdate,"")
            if strflagE="1" then objList.WGAddSearch("sys_log.logtime","maxdate",strEdate,"")
            ' Cleared first so WGBuildSearchSQL starts from an empty condition.
            strWhere=""
            strWhere=objList.WGBuildSearchSQL(strWhere)
            strOrderBy=objList.WGBuildOrderBySQL("sys_log.logtime desc","sys_log.logtime desc")

            '获取记录总数
            strSql="select count(gguid) from sys_log "
            ' The count and the row query use the same WHERE text, so the total passed to the grid
            ' matches the rows shown.
            if strWhere<>"" then
                strSql=strSql & " where " & strWhere
            end if
            if Request.QueryString("submit") & "" ="Y" then
                mlngTotalRds=getSQLCount2("",strSql)
            else
                mlngTotalRds=0
            end if
            '获取记录集
            strSql="select sys_user.uname, sys_user.gguid ,sys_user.ucd ,sys_log.gguid ,  sys_log.logtime , sys_log.uguid , sys_log.uip , sys_log.logtp , sys_log.description ,sys_log.objguid from (sys_log left join sys_user on sys_log.uguid=sys_user.gguid)"
            if strWhere<>"" then
                strSql=strSql & " where " & strWhere
            end if
            if strOrderBy<>"" then
                strSql=strSql & " order by " & strOrderBy
            end if
            
            ' A nonzero return is treated as failure: a localized database error is written and
            ' the response ends before any grid is built.
            if OpenDbRst("",strSql,objRst,false) <> 0 then
                Response.Write(getRes("pub_res","gsDataBaseError"))
                response.end
            end if

            ' Five slots match the five columns added; only logtime and logtp carry "callb", the
            ' two keys getTdFieldValue formats.
            objList.WGResetColumnArray(5)
            objList.WGAddColumn("uname","","sys_user.uname",getRes("sysconfig_res","strhandlers"),"13%","center","noWrap")
            objList.WGAddColumn("logtime","callb","sys_log.logtime",getRes("sysconfig_res","strlogtime"),"12%","center","noWrap")
            objList.WGAddColumn("uip","","sys_log.uip",getRes("sysconfig_res","strclient"),"10%","left","")
            objList.WGAddColumn("logtp","callb","sys_log.logtp",getRes("sysconfig_res","strlogtype"),"10%","center","noWrap")
            objList.WGAddColumn("description","","sys_log.description",getRes("sysconfig_res","strlogdesc"),"26%","center","noWrap")

            ' The row total from the count query and the page itself are passed along with the
            ' recordset.
            objList.WGBindRecordSet(objRst,"objRst","frmlog","../",mlngTotalRds,Me)

            objRst = Nothing
            ' When WGExport returns true, the response is ended so no further page output follows.
            if objList.WGExport(false) then response.end
        end if
    End Sub
    
    ''' <summary>
    ''' aField(0) holds the column key; the function name doubles as the result variable, so any key
    ''' other than logtime or logtp yields "".
    ''' </summary>
    function getTdFieldValue(aField)
        dim t_str as string, t_val
        t_val = aField(0)
        select case t_val
        case "logtime"
            ' The result is still empty here, so the concatenation just gives the formatted log
            ' time of the current row.
            getTdFieldValue = getTdFieldValue & FmtTime100(objList.goWGRecordSet("logtime").Value.ToString())
        case "logtp"
            t_str = objList.goWGRecordSet("logtp").Value.ToString() & ""
            ' Each known log type code maps to a localized resource string; an empty code gives
            ' "", while an unlisted code leaves the result unset.
            if t_str="CRMMANAGE" then
                getTdFieldValue = getRes("menu_res","cust_list")
            elseif t_str="DRPT" then  
                getTdFieldValue = getRes("menu_res","pdaily_left")
            elseif t_str="TASK" then 
                getTdFieldValue = getRes("plan_res","ptPlanManagement")
            elseif t_str = "LOGIN" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_LOGINS")
            elseif t_str = "LOGOUT" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_LOGOUTS")
            elseif t_str = "NTLOGIN" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_NTLOGINS")
            elseif t_str = "FINDPWD" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_FINDPWDS")
            elseif t_str = "REQR" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_REQRS")
            elseif t_str = "CHKR" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_CHKRS")
            elseif t_str = "UPLOAD" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_UPLOADS")
            elseif t_str = "BUGR" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_BUGRS")
            elseif t_str = "PERSONAL" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_PERSONALS")
            elseif t_str = "USERMANAGE" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_SYSUSERS")
            elseif t_str = "LOGMANAGE" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_LOGMANAGES")
            elseif t_str = "SYSETTING" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_SYSSETTINGS")
            elseif t_str = "PROJMANAGE" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_PROJMANAGES")
            elseif t_str = "VERMANAGE" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_VERMANAGES")
            elseif t_str = "MODMANAGE" then 
                getTdFieldValue = getRes("sysconfig_res","LOGTP_MODMANAGES")
            elseif t_str = "" then
                getTdFieldValue = ""
            end if 

            ' Every log type result, matched or not, passes through dealEmptyStr before it is
            ' returned.
            getTdFieldValue = dealEmptyStr(getTdFieldValue)
        case else
            getTdFieldValue = ""
        end select
    end function
End Class
