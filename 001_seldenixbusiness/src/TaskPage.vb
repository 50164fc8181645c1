' Builds a per-user task email for a project and sends it, and separately cuts a URL-style path
' down to its bare file name. Both send methods follow the same path: read the user's email and
' name, build an HTML task block, load a mail template by key and language, fill its placeholders,
' then pass everything to SendEmailThin and return its result. They differ only in how the HTML
' block is built and in the template key, MYWORK or MYTASK. getFileName shares no state with them.
Imports System.Web
Imports System.Web.UI

Imports seldenix.common.utils

Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the task block from nineteen GetTaskListHtml calls, one per status code, each with
    ''' the same project, user, language and a 0 argument; the call order fixes the order of
    ''' sections in the mail.
    ''' </summary>
    Public Function SendTaskToEmail(ByVal pguid, ByVal sUguid, ByVal sdeflang)
        ' Appending "" turns a Nothing lookup result into an empty string, so SendEmailThin always
        ' gets a string here.
        Dim sSenderAddress = getUserValue(sUguid, "email") & ""
        Dim sSenderName = getUserValue(sUguid, "uname") & ""

        Dim sHTMLData = GetTaskListHtml(pguid, sUguid, "R_NOPASS", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_NEEDANALY", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_NEEDAPPROVE", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_NEEDREPLY", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_NEEDDESIGN", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_CONF", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_ANALY", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "R_ACONF", 0, sdeflang)

        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "C_NOPASS", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "C_CONF", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "C_TEST", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "C_TCONF", 0, sdeflang)

        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_NOPASS", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_CHECK", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_CONF", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_DEBUG", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_DCONF", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_TEST", 0, sdeflang)
        sHTMLData = sHTMLData & GetTaskListHtml(pguid, sUguid, "B_TCONF", 0, sdeflang)

        'MYWORK
        Dim sMailSubject = getMailTemplateSubject("MYWORK", sdeflang)
        sMailSubject = Replace(sMailSubject, "$UCD$", getUserValue(sUguid, "ucd"))
        sMailSubject = Replace(sMailSubject, "$UNAME$", getUserValue(sUguid, "uname"))
        sMailSubject = Replace(sMailSubject, "$PNAME$", getProjValue(pguid, "pname"))
        ' Date.Now.Date clears the time, so the subject shows only today's date, while the body's
        ' $UTIME$ gets GetNowTime() instead.
        sMailSubject = Replace(sMailSubject, "$DATE$", Date.Now.Date)

        Dim sMailBody = getMailTemplateContent(sUguid, "MYWORK", sdeflang)
        sMailBody = Replace(sMailBody, "$UCD$", getUserValue(sUguid, "ucd"))
        sMailBody = Replace(sMailBody, "$UNAME$", getUserValue(sUguid, "uname"))
        sMailBody = Replace(sMailBody, "$UTIME$", GetNowTime())
        sMailBody = Replace(sMailBody, "$PROJNAME$", getProjValue(pguid, "pname"))
        ' The task HTML is inserted last, so any $...$ text inside it is not touched by the
        ' earlier replacements.
        sMailBody = Replace(sMailBody, "$MYTASKCONTENTLINK$", sHTMLData)

        Dim sSendReport = SendEmailThin("", sSenderAddress, sSenderName, sMailSubject, sMailBody)

        Return sSendReport
    End Function

    Public Function SendProjTaskToEmail(ByVal pguid, ByVal sUguid, ByVal sdeflang)
        Dim sSenderAddress = getUserValue(sUguid, "email") & ""
        Dim sSenderName = getUserValue(sUguid, "uname") & ""

        ' The whole task block comes from a single getProjMyTaskList call rather than per-status
        ' lists.
        Dim sHTMLData = getProjMyTaskList(pguid, sUguid, 0, sdeflang)

        Dim sMailSubject = getMailTemplateSubject("MYTASK", sdeflang)
        sMailSubject = Replace(sMailSubject, "$UCD$", getUserValue(sUguid, "ucd"))
        sMailSubject = Replace(sMailSubject, "$UNAME$", getUserValue(sUguid, "uname"))
        sMailSubject = Replace(sMailSubject, "$PNAME$", getProjValue(pguid, "pname"))
        sMailSubject = Replace(sMailSubject, "$DATE$", Date.Now.Date)

        Dim sMailBody = getMailTemplateContent(sUguid, "MYTASK", sdeflang)
        sMailBody = Replace(sMailBody, "$UCD$", getUserValue(sUguid, "ucd"))
        sMailBody = Replace(sMailBody, "$UNAME$", getUserValue(sUguid, "uname"))
        sMailBody = Replace(sMailBody, "$UTIME$", GetNowTime())
        sMailBody = Replace(sMailBody, "$PROJNAME$", getProjValue(pguid, "pname"))
        sMailBody = Replace(sMailBody, "$MYTASKCONTENTLINK$", sHTMLData)

        Dim sSendReport = SendEmailThin("", sSenderAddress, sSenderName, sMailSubject, sMailBody)


        Return sSendReport
    End Function

    ''' <summary>
    ''' Example: "docs/a/report.pdf?v=2" splits on "/" to the last part "report.pdf?v=2", then on
    ''' "?" to "report.pdf"; a path with no "/" is used whole, and a trailing "/" or an empty path
    ''' gives "".
    ''' </summary>
    Public Function getFileName(ByVal sPath)
        Dim datafile = Split(sPath, "/")
        Dim sdatafile = datafile(UBound(datafile)) 'last of path
        Dim datafilename = Split(sdatafile, "?")
        Dim docfile = datafilename(0)        ' file name
        Return docfile
    End Function

End Class
