Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common

Public Class pver_list
     Inherits System.Web.UI.Page



    ''' <summary>
    ''' Page-wide state shared by Page_Load and getTdFieldValue. msPGuid is the project id from the
    ''' query string and is reused for permission checks and row links. sGuidListString collects a
    ''' comma-separated list of version gguid values, adding one each time a pvname cell is rendered
    ''' as a link.
    ''' </summary>
    Protected msPGuid, sKeyWord, strSQL, strWhere, strOrderBy, mlngTotalRds, objRst, sGuidListString
     ''' <summary>
     ''' Grid helper created with the page. Page_Load sets up its search, columns and binding.
     ''' getTdFieldValue reads the current row through its goWGRecordSet member and the output mode
     ''' through its gsWGShowType member.
     ''' </summary>
     Protected olist As new GridPage
        
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub
   
            
    
        '该方法由 Web 窗体设计器所要求
        'Do not modify it using the code editor.
        '
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: check access, apply any requested move, build the filter,
    ''' count the rows, query them, define the columns, bind, and then export. The move comes before
    ''' the query, so the list shows the swapped sortid order in the same request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        
        utils.WriteAspHeader()
        utils.LoginCheck()

        ' Appending "" turns a missing query value into an empty string, so the comparisons and
        ' the Replace below always have a string to work with.
        msPGuid = Request.QueryString("pguid") & ""
        sKeyWord = Request.QueryString("kwd") & ""
        
        ' Access is granted by any one of three global permissions. If none of those is held, any
        ' one of three permissions on this project will do. NoPermEnd is reached only when all six
        ' checks fail.
        if not ( utils.getPerm("","g_pcheck") or utils.getPerm("","sys_pbrow") or utils.getPerm("","sys_padmin")) then
            if not (utils.getPerm(msPGuid,"padmin") or utils.getPerm(msPGuid,"tadmin") or utils.getPerm(msPGuid,"proj_ver_admin"))  then 
                utils.NoPermEnd(msPGuid,"proj_ver_admin")
            end if
        end if
        
        ' Moving needs padmin or proj_ver_admin on the project, which is narrower than viewing: a
        ' tadmin holder can see the list but gets no move. Any other type value, or missing
        ' permission, skips the move without any message.
        if request.QueryString("type")="up" and (utils.getPerm(msPGuid,"padmin") or utils.getPerm(msPGuid,"proj_ver_admin")) then
            movevent(request.QueryString("pguid"),Request.QueryString("vguid"),"up")
            
        elseif request.QueryString("type")="down" and (utils.getPerm(msPGuid,"padmin") or utils.getPerm(msPGuid,"proj_ver_admin")) then
            movevent(request.QueryString("pguid"),Request.QueryString("vguid"),"down")
        end if

        olist.WGInit()
        olist.WGParamParse()
        
        ' One search slot, used by the keyword filter on pvname.
        olist.WGResetSearchArray(1)
        olist.WGAddSearch("pvname", "nkeyword" , sKeyWord, "")
        
        strWhere = ""
        strWhere = olist.WGBuildSearchSQL( strWhere)
        
        ' The project filter is always appended after any search clause. A pguid of a'b becomes
        ' pguid= 'a''b': doubling the quote keeps the value inside the literal.
        if strWhere <> "" then
            strWhere = strWhere & " and "
        end if
        strWhere = strWhere & " pguid= '" & CStr(msPGuid).Replace("'", "''") & "'"   
        
        
        strOrderBy = olist.WGBuildOrderBySQL("sortid",  "")
        
        ' 获取记录总数 
        
        strSQL = "select count(gguid) from sys_pver "
        ' The project filter above makes strWhere non-empty, so this branch always runs. The count
        ' uses the same filter as the row query, so the total passed to WGBindRecordSet matches
        ' the rows listed.
        if strWhere <> "" then
            strSQL = strSql & " where " & strWhere
            
        end if
            
        mlngTotalRds = db.getSQLCount2("",strSQL)
        
        ' 获取记录集 
        strSQL = "select gguid,pvname, prevguid,pvmasteruguid,planstartdate,planfinishdate,pvstate,isvalid,attachfiles0,pver_estimate_size,planprojworktime,pver_iscontrol from sys_pver"
        
        if strWhere <> "" then
            strSQL = strSql & " where " & strWhere
            
        end if
        if strOrderBy <> "" then
            strSQL = strSQL & " order by " & strOrderBy
        end if

        ' Any non-zero return from OpenDbRst is treated as failure: an error text is written and
        ' the response ends before any column setup.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 then
            response.write(utils.getRes("pub_res","gsDataBaseError"))
            response.end
        end if
        
        'Call the smartNav.WGResetColumnArray to add column info
        '( total column count )
        olist.WGResetColumnArray(13)
        
        'Call the smartNav.WGAddColumn to add each column info
        '( FieldName, Type, FieldFormat, TitleName,
        ' Width, Align, Wrap )

            olist.WGAddColumn("pvname","callb","",utils.getRes("pman_res","pmEdition")&utils.getRes("pman_res","pmname"),"12%","center","noWrap")
            ' The columns typed callb are the field names handled by the cases in getTdFieldValue.
            ' pver_estimate_size and attachfiles0 have an empty type, and pvstate and isvalid use
            ' info lookups.
            olist.WGAddColumn("prevguid","callb","",utils.getRes("pman_res","proj_prev_ver"),"12%","center","noWrap")
            olist.WGAddColumn("pvmasteruguid","callb","",utils.getRes("pman_res","proj_ver_master"),"12%","center","noWrap")
            olist.WGAddColumn("pver_estimate_size","","",utils.getRes("pman_res","pmOld_confirm_size"),"10%","center","noWrap")
            olist.WGAddColumn("planprojworktime","callb","",utils.getRes("pman_res","pmOld_confirm_effort"),"10%","center","noWrap")
            olist.WGAddColumn("planstartdate","callb","",utils.getRes("pman_res","plan_start_time"),"12%","center","noWrap")
            olist.WGAddColumn("planfinishdate","callb","",utils.getRes("pman_res","pmEstimate_finishdate"),"12%","center","noWrap")
            olist.WGAddColumn("pver_iscontrol","callb","",utils.getRes("pman_res","pmIscontrol"),"12%","center","noWrap")
            olist.WGAddColumn("pvstate","info:pverstate","",utils.getRes("pman_res","proj_ver_state"),"12%","center","noWrap")
            olist.WGAddColumn("isvalid","info:valid","",utils.getRes("sysconfig_res","strproj_valid"),"12%","center","noWrap")
            olist.WGAddColumn("up","callb","",utils.getRes("pman_res","pm_up"),"7%","center","noWrap")
            olist.WGAddColumn("down","callb","",utils.getRes("pman_res","pm_down"),"7%","center","noWrap")
            olist.WGAddColumn("attachfiles0","","attachfiles0",utils.getRes("pman_res","attach_file_count"),"12%","center","noWrap")
        
        'Call the smartNav.WGBindRecordSet to create page to display
        olist.WGBindRecordSet(objRst, "objRst","frmSearch", "../", mlngTotalRds, Me)
     
        objRst = Nothing
        
        ' When WGExport returns true, the response is ended so that nothing else is written after
        ' the export output.
        if olist.WGExport( false ) then
            Response.end
        end if

        
    end sub
      
     ''' <summary>
     ''' aField(0) holds the column name, and the value is read from the current row of
     ''' olist.goWGRecordSet. Any name without a case, such as pver_estimate_size, returns an empty
     ''' string.
     ''' </summary>
     public function getTdFieldValue(aField)
        dim sTmpHTMLCode, sFieldName
        
        dim sTmpStr
        
        sFieldName = aField(0)
        
        select case sFieldName
        case "planstartdate"
            sTmpHTMLCode =  utils.FmtTime100(olist.goWGRecordSet(sFieldName).Value.ToString) 
        case "planfinishdate"
            sTmpHTMLCode =  utils.FmtTime100(olist.goWGRecordSet(sFieldName).Value.ToString)
        case "pvname"
            ' Any non-empty show type gets the raw name. Only normal HTML display encodes it,
            ' wraps it in a detail link, and adds the row's gguid to sGuidListString.
            if olist.gsWGShowType <> "" then
                sTmpHTMLCode = olist.goWGRecordSet(sFieldName).Value.ToString
            else    
                sTmpStr = HttpUtility.HtmlEncode(olist.goWGRecordSet(sFieldName).Value.ToString)
                ' An empty name becomes &nbsp;, so the link still has content to click.
                if sTmpStr & "" = "" then
                    sTmpStr = "&nbsp;"
                end if
                sTmpHTMLCode =  "<a href=""javascript:showdetailvguid('" & _
                            olist.goWGRecordSet("gguid").Value.ToString() _
                            & "');"" >" & sTmpStr & "</a>"
                if sGuidListString <> "" then
                    sGuidListString = sGuidListString & ","
                end if
                sGuidListString = sGuidListString & olist.goWGRecordSet("gguid").Value.ToString & ""
           end if
           
        case "prevguid"
           ' The previous-version gguid is turned into that version's name. The name is
           ' HTML-encoded unless the show type is CSV.
           sTmpHTMLCode =  utils.getProjVerValue( msPGuid, _
                olist.goWGRecordSet(sFieldName).Value.ToString, _
                "pvname")
           if olist.gsWGShowType <> "CSV" then sTmpHTMLCode = HttpUtility.HtmlEncode(sTmpHTMLCode & "")
        case "pvmasteruguid"
            sTmpHTMLCode =  utils.getUserValue( olist.goWGRecordSet( "pvmasteruguid").Value.ToString, _
                "uname")
        case "up"
            if olist.gsWGShowType <> "" then
                sTmpHTMLCode =  ""
            else 
                ' Grey text is shown when FindVerDir finds no row above (the first version) or the
                ' user lacks padmin and proj_ver_admin. Otherwise the link reloads this page with
                ' type=up, and Page_Load passes that to movevent. Any non-empty show type returns
                ' an empty cell.
                if (FindVerDir(msPGuid,olist.goWGRecordSet("gguid").Value.ToString,"up") ="" ) or not( utils.getPerm(msPGuid,"padmin") or utils.getPerm(msPGuid,"proj_ver_admin"))  then
                    sTmpHTMLCode = sTmpHTMLCode & vbTab & "<font color=gray>" & utils.getRes("pman_res","pm_up")& "</font>" & vbcrlf
                else
                    sTmpHTMLCode =  sTmpHTMLCode  & vbTab & "<a href=""pver_list.aspx?" & _
                    utils.getLastPCdUrl() & "&type=up&pguid=" & msPGuid & "&vguid=" & _
                    olist.goWGRecordSet("gguid").Value.ToString & """>" & _
                    utils.getRes("pman_res","pm_up")& "</a>" & vbcrlf
                  
                  end if
             end if
        case "down" 
            if olist.gsWGShowType <> "" then
                sTmpHTMLCode =  ""
            else    
                ' Same rule as the up cell, but checking for a following version. The last version
                ' in the list always gets grey text.
                if (FindVerDir(msPGuid,olist.goWGRecordSet("gguid").Value.ToString,"down") ="" ) or not (utils.getPerm(msPGuid,"padmin") or utils.getPerm(msPGuid,"proj_ver_admin"))  then
                    sTmpHTMLCode =  sTmpHTMLCode  & vbTab & "<font color=gray>" & utils.getRes("pman_res","pm_down")&"</font>" & vbcrlf
                else
                    sTmpHTMLCode =  sTmpHTMLCode   & vbTab & "<a href=""pver_list.aspx?" & _
                    utils.getLastPCdUrl() & "&type=down&pguid=" & msPGuid & "&vguid=" & _
                    olist.goWGRecordSet("gguid").Value.ToString & """>" & _
                    utils.getRes("pman_res","pm_down")&"</a>" & vbcrlf
                    
                 end if
            end if
        case "planprojworktime"
            sTmpHTMLCode =  olist.goWGRecordSet(sFieldName).Value.ToString
            ' A numeric value is divided by 60 and rounded to two places, so 150 gives 2.5. A
            ' non-numeric value, including an empty one, gives 0.
            if isnumeric( sTmpHTMLCode ) then
                sTmpHTMLCode =  math.Round( sTmpHTMLCode /60,2)
            else
                sTmpHTMLCode =  0
            end if   
            
        case "pver_iscontrol"
            sTmpHTMLCode = olist.goWGRecordSet(sFieldName).Value.ToString
            
            ' Only an exact "Y" selects the first resource string. Anything else, including an
            ' empty value, selects the second.
            if sTmpHTMLCode = "Y" then
                sTmpHTMLCode = utils.getRes("personal_res","msPERSONAL_ONLINE")
            else
                sTmpHTMLCode =  utils.getRes("personal_res","msPERSONAL_NOTONLINE")
            end if
        
        case else
            sTmpHTMLCode =  ""
        end select
        getTdFieldValue = sTmpHTMLCode
     end function
     
    ''' <summary>
    ''' Swaps the sortid of vguid with that of its neighbour from FindVerDir. If vguid is at sortid
    ''' 3 and the version before it at 2, moving up gives vguid 2 and the neighbour 3. Nothing
    ''' happens when there is no neighbour or either sortid is empty. The two updates run as
    ''' separate statements, then both versions are passed to resetProjVerInfo and one log entry is
    ''' written.
    ''' </summary>
    function movevent(pguid,vguid,direction)
        dim swapvguid
        swapvguid = FindVerDir(pguid,vguid,direction)
        if swapvguid <> "" then
            dim gsorder,swapsort,sSQL
            gsorder=utils.getProjVerValue(pguid,vguid,"sortid")
            swapsort=utils.getProjVerValue(pguid,swapvguid,"sortid")
            if gsorder <> "" and swapsort <> "" then
                sSQL = "update sys_pver set sortid=" & utils.SqlEncode( swapsort) & _
                        " where pguid=" & utils.SqlEncode( pguid) & " and gguid=" & utils.SqlEncode( vguid) & ""
                db.ExecuteSQL("", sSQL)
                sSQL = "update sys_pver set sortid=" & utils.SqlEncode( gsorder) & _
                        " where pguid=" & utils.SqlEncode( pguid) & " and gguid=" & utils.SqlEncode( swapvguid) & ""
                db.ExecuteSQL("", sSQL)
                utils.resetProjVerInfo(pguid,vguid)
                utils.resetProjVerInfo(pguid,swapvguid)
                
                utils.WriteLog2(utils.getRes("sysconfig_res","LOGTP_VERMANAGES"),utils.getRes("pman_res","LOGTP_PVERMODI"),3,pguid)
            end if
        end if
        
    end function
    
    ''' <summary>
    ''' Walks the list from utils.getPVerList, where element 0 of each entry is a version gguid.
    ''' "up" returns the previous entry's gguid, and any other direction returns the next one. For a
    ''' list A, B, C: B up gives A, B down gives C, while A up, C down, or an unknown vguid give an
    ''' empty string.
    ''' </summary>
    function FindVerDir(pguid,vguid,direction)
        dim returnvguid
        dim pverlist,i
        dim currpvalue,lastpvalue
        
        returnvguid=""
        pverlist=utils.getPVerList(pguid)
        dim ppigjplist
        for i =  lbound( pverlist) to ubound( pverlist)
            ppigjplist= pverlist(i)
            
            if ppigjplist(0) = vguid then
                if direction = "up" then
                    if lbound( pverlist) = i then
                        exit for
                    else
                        lastpvalue = pverlist(i-1)
                        returnvguid = lastpvalue(0)
                        exit for
                    end if
                else
                    ' The last entry has no following version, so returnvguid stays empty.
                    if i >= ubound( pverlist) then
                    else
                        currpvalue= pverlist(i+1)
                        returnvguid = currpvalue(0)
                    end if
                    exit for
                end if
            end if
        
        next 
        
        FindVerDir=returnvguid
    end function
    

End Class
