' Holds the option lists that configuration screens offer, in classes with public, untyped
' (Object) array fields. Most choices come as a VALLIST of stored strings and a CAPLIST of display
' captions in the same order, so one index selects both. Captions are fetched through utils.getRes
' when each instance is built, from the resource set named in its first argument. catamanrescomm
' instead describes category groups and categories as nested arrays whose entries refer to one
' another by key.
Imports System.Web
Imports seldenix.common
#Region " ccomm - 常用业务配置信息 "
''' <summary>
''' Declares no members, so an instance exposes only what Object provides.
''' </summary>
Public Class ccomm

End Class
#End Region

#Region " prescomm - 客户端配置信息(未反映到业务配置信息,用于客户端自己的配置信息,如个人配置信息 "
''' <summary>
''' Lists for per-user settings; several differ from the same-named fields in srescomm, so a page
''' must read the class that matches its own scope.
''' </summary>
Public Class prescomm

    ''' <summary>
    ''' Three entries with an empty string first; msCFG_MSG_AUTOMAIL_CAPLIST and
    ''' msCFG_MSG_SHOWFORM_CAPLIST below also have three, so an index valid here is valid in those.
    ''' </summary>
    Public msCFG_YESNO2_VALLIST = New Object() {"", "Y", "N"}

    ''' <summary>
    ''' Seven values matched by seven captions whose resource keys are numbered from 1, so index 2
    ''' pairs the value "10" with key msCFG_SYS_PAGERECCOUNT_CAPLIST3; unlike srescomm this list
    ''' begins with "0".
    ''' </summary>
    Public msCFG_SYS_PAGERECCOUNT_VALLIST = New Object() {"0", "5", "10", "15", "20", "30", "50"}
    ''' <summary>
    ''' Each getRes call runs once per new prescomm, so adding a value means adding the matching key
    ''' here, in the same position, and in personal_res.
    ''' </summary>
    Public msCFG_SYS_PAGERECCOUNT_CAPLIST = New Object() {utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST1"), utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST2"), utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST3"), utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST4"), utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST5"), utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST6"), utils.getRes("personal_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST7")}

    ''' <summary>
    ''' Three template values against three captions on the next line; removing one without the
    ''' other shifts every later caption onto the wrong value.
    ''' </summary>
    Public msCFG_SYS_TEMPLATE_VALLIST = New Object() {"0", "1", "2"}

    Public msCFG_SYS_TEMPLATE_CAPLIST = New Object() {utils.getRes("personal_res", "msCFG_SYS_TEMPLATE_CAPLIST1"), utils.getRes("personal_res", "msCFG_SYS_TEMPLATE_CAPLIST2"), utils.getRes("personal_res", "msCFG_SYS_TEMPLATE_CAPLIST3")}
    Public msCFG_MSG_AUTOMAIL_CAPLIST = New Object() {utils.getRes("personal_res", "msCFG_MSG_AUTOMAIL_CAPLIST1"), utils.getRes("personal_res", "msCFG_MSG_AUTOMAIL_CAPLIST2"), utils.getRes("personal_res", "msCFG_MSG_AUTOMAIL_CAPLIST3")}
    Public msCFG_MSG_SHOWFORM_CAPLIST = New Object() {utils.getRes("personal_res", "msCFG_MSG_SHOWFORM_CAPLIST1"), utils.getRes("personal_res", "msCFG_MSG_SHOWFORM_CAPLIST2"), utils.getRes("personal_res", "msCFG_MSG_SHOWFORM_CAPLIST3")}

    ''' <summary>
    ''' The stored values are the literal words "yesterday" and "today", and any code that compares
    ''' the saved setting must use these exact strings.
    ''' </summary>
    Public msCFG_SYS_DRPTDATE_VALLIST = New Object() {"yesterday", "today"}
    ''' <summary>
    ''' Captions come from pub_res rather than personal_res, using its keys gsYestoday and gsToday,
    ''' in the same order as the values above.
    ''' </summary>
    Public msCFG_SYS_DRPTDATE_CAPLIST = New Object() {utils.getRes("pub_res", "gsYestoday"), utils.getRes("pub_res", "gsToday")}

End Class
#End Region

#Region " srescomm - 系统资源 "
''' <summary>
''' System-wide settings; captions come from sysconfig_res.
''' </summary>
Public Class srescomm
    ''' <summary>
    ''' Two entries with no blank choice, unlike msCFG_YESNO2_VALLIST in prescomm, so a system
    ''' setting always resolves to "Y" or "N".
    ''' </summary>
    Public msCFG_YESNO_VALLIST = New Object() {"Y", "N"}


    ''' <summary>
    ''' Two captions, the same length as msCFG_YESNO_VALLIST, as are the other two-entry caption
    ''' lists below that have no values of their own.
    ''' </summary>
    Public msCFG_PRJ_NOTIFY_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_PRJ_NOTIFY_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_PRJ_NOTIFY_CAPLIST2")}
    Public msCFG_SYS_ALLOWMLOGIN_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_SYS_ALLOWMLOGIN_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_SYS_ALLOWMLOGIN_CAPLIST2")}

    Public msCFG_MSG_INTERVAL_VALLIST = New Object() {"5", "15", "30", "60", "300"}
    Public msCFG_MSG_INTERVAL_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_CAPLIST2"), utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_CAPLIST3"), utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_CAPLIST4"), utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_CAPLIST5")}

    ''' <summary>
    ''' "99" is first, so list order is not numeric order: index 0 pairs "99" with key
    ''' msCFG_SYS_LOGSTATUS_CAPLIST1 and index 1 pairs "1" with ...CAPLIST2.
    ''' </summary>
    Public msCFG_SYS_LOGSTATUS_VALLIST = New Object() {"99", "1", "2", "3", "4"}
    Public msCFG_SYS_LOGSTATUS_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_CAPLIST2"), utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_CAPLIST3"), utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_CAPLIST4"), utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_CAPLIST5")}


    Public msCFG_SYS_STATUS_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_SYS_STATUS_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_SYS_STATUS_CAPLIST2")}

    ''' <summary>
    ''' Six values with no "0", one fewer than the prescomm list; its captions are keyed ...CAPLIST1
    ''' to ...CAPLIST6 in sysconfig_res.
    ''' </summary>
    Public msCFG_SYS_PAGERECCOUNT_VALLIST = New Object() {"5", "10", "15", "20", "30", "50"}
    Public msCFG_SYS_PAGERECCOUNT_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST2"), utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST3"), utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST4"), utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST5"), utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_CAPLIST6")}

    ''' <summary>
    ''' Only "1" and "2" appear here, while the prescomm template list also offers "0".
    ''' </summary>
    Public msCFG_SYS_TEMPLATE_VALLIST = New Object() {"1", "2"}
    Public msCFG_SYS_TEMPLATE_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_SYS_TEMPLATE_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_SYS_TEMPLATE_CAPLIST2")}
    Public msCFG_MSG_AUTOMAIL_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_MSG_AUTOMAIL_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_MSG_AUTOMAIL_CAPLIST2")}
    Public msCFG_MSG_SHOWFORM_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_MSG_SHOWFORM_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_MSG_SHOWFORM_CAPLIST2")}

    ''' <summary>
    ''' Same two values as msCFG_YESNO_VALLIST; the next caption list has the same two-entry length.
    ''' </summary>
    Public msCFG_PERMITYESNO_VALLIST = New Object() {"Y", "N"}
    Public msCFG_DAILY_CANOVERHPD_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_DAILY_CANOVERHPD_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_DAILY_CANOVERHPD_CAPLIST2")}

    ''' <summary>
    ''' Seven text values rising in steps of 0.5 from "6.0" to "9.0", each written with one decimal
    ''' place.
    ''' </summary>
    Public msCFG_WORKTIME_VALLIST = New Object() {"6.0", "6.5", "7.0", "7.5", "8.0", "8.5", "9.0"}
    ''' <summary>
    ''' Twelve values, "13" through "24" inclusive.
    ''' </summary>
    Public msCFG_MAXTIME_VALLIST = New Object() {"13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24"}
    ''' <summary>
    ''' Six values, "0" through "5"; like the two lists around it, no caption list is declared for
    ''' it here.
    ''' </summary>
    Public msCFG_MINTIME_VALLIST = New Object() {"0", "1", "2", "3", "4", "5"}
    ''' <summary>
    ''' Thirty-one values, "1" through "31", one per possible day of a month.
    ''' </summary>
    Public msCFG_MONTHSTART_VALLIST = New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"}
    ''' <summary>
    ''' Two stored identifiers, each paired by position with a caption on the next line.
    ''' </summary>
    Public msCFG_SYS_MAILBY_VALLIST = New Object() {"JMAIL", "CDONT"}
    Public msCFG_SYS_MAILBY_CAPLIST = New Object() {utils.getRes("sysconfig_res", "msCFG_SYS_MAILBY_CAPLIST1"), utils.getRes("sysconfig_res", "msCFG_SYS_MAILBY_CAPLIST2")}

End Class
#End Region


#Region " catamanrescomm - 基础数据类型管理 "
''' <summary>
''' Describes category management as two nested arrays: mr_groups gathers categories under a group,
''' and mr_cates gives the details of each category.
''' </summary>
Public Class catamanrescomm
    ''' <summary>
    ''' Each group is {key, caption, comma-separated category keys, memo}; splitting the third
    ''' element on "," gives keys that match first elements in mr_cates, e.g. "prm" yields four keys
    ''' starting with "prm_reqtype".
    ''' </summary>
    Public mr_groups = New Object() { _
                                New Object() {"cust", utils.getRes("cateman_res", "cust_name"), "cust_industry,cust_type,cust_province,cust_relation,cust_contact_type,cust_country,cust_gettype,cust_comkind,cust_membercount", utils.getRes("cateman_res", "cust_memo")}, _
                                New Object() {"prm", utils.getRes("cateman_res", "prm_name"), "prm_reqtype,prm_testtype,prm_language,prm_errtype", utils.getRes("cateman_res", "prm_memo")}, _
                                New Object() {"user", utils.getRes("cateman_res", "user_name"), "user_position,user_department,user_pposition", utils.getRes("cateman_res", "user_memo")} _
                             }
    ''' <summary>
    ''' Each category is {key, caption, key, memo}, where the third element repeats the first;
    ''' captions and memos come from cateman_res under the key plus "_name" or "_memo".
    ''' </summary>
    Public mr_cates = New Object() { _
                                New Object() {"cust_industry", utils.getRes("cateman_res", "cust_industry_name"), "cust_industry", utils.getRes("cateman_res", "cust_industry_memo")}, _
                                New Object() {"cust_type", utils.getRes("cateman_res", "cust_type_name"), "cust_type", utils.getRes("cateman_res", "cust_type_memo")}, _
                                New Object() {"cust_province", utils.getRes("cateman_res", "cust_province_name"), "cust_province", utils.getRes("cateman_res", "cust_province_memo")}, _
                                New Object() {"cust_relation", utils.getRes("cateman_res", "cust_relation_name"), "cust_relation", utils.getRes("cateman_res", "cust_relation_memo")}, _
                                New Object() {"cust_contact_type", utils.getRes("cateman_res", "cust_contact_type_name"), "cust_contact_type", utils.getRes("cateman_res", "cust_contact_type_memo")}, _
                                New Object() {"cust_country", utils.getRes("cateman_res", "cust_country_name"), "cust_country", utils.getRes("cateman_res", "cust_country_memo")}, _
                                New Object() {"cust_gettype", utils.getRes("cateman_res", "cust_gettype_name"), "cust_gettype", utils.getRes("cateman_res", "cust_gettype_memo")}, _
                                New Object() {"cust_comkind", utils.getRes("cateman_res", "cust_comkind_name"), "cust_comkind", utils.getRes("cateman_res", "cust_comkind_memo")}, _
                                New Object() {"cust_membercount", utils.getRes("cateman_res", "cust_membercount_name"), "cust_membercount", utils.getRes("cateman_res", "cust_membercount_memo")}, _
                                New Object() {"prm_reqtype", utils.getRes("cateman_res", "prm_reqtype_name"), "prm_reqtype", utils.getRes("cateman_res", "prm_reqtype_memo")}, _
                                New Object() {"prm_testtype", utils.getRes("cateman_res", "prm_testtype_name"), "prm_testtype", utils.getRes("cateman_res", "prm_testtype_memo")}, _
                                New Object() {"prm_errlevel", utils.getRes("cateman_res", "prm_errlevel_name"), "prm_errlevel", utils.getRes("cateman_res", "prm_errlevel_memo")}, _
                                New Object() {"prm_language", utils.getRes("cateman_res", "prm_language_name"), "prm_language", utils.getRes("cateman_res", "prm_language_memo")}, _
                                New Object() {"prm_errtype", utils.getRes("cateman_res", "prm_errtype_name"), "prm_errtype", utils.getRes("cateman_res", "prm_errtype_memo")}, _
                                New Object() {"user_position", utils.getRes("cateman_res", "user_position_name"), "user_position", utils.getRes("cateman_res", "user_position_memo")}, _
                                New Object() {"user_department", utils.getRes("cateman_res", "user_department_name"), "user_department", utils.getRes("cateman_res", "user_department_memo")}, _
                                New Object() {"user_pposition", utils.getRes("cateman_res", "user_pposition_name"), "user_pposition", utils.getRes("cateman_res", "user_pposition_memo")} _
                             }
End Class
#End Region
