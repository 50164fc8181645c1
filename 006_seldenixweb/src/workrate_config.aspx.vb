Imports System.Web
Imports System.Web.UI
Imports seldenix.common
Imports seldenix.business
Imports System.Data.OleDb

Public Class workrate_config
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Request values and loop state are kept as page fields, so Page_Load and GetRowHTML can both
    ''' use them.
    ''' </summary>
    Protected caltype, actcode, count, i, strOperType, gguid
    Protected lRe, strValueNew, strValueOld, strDesNew, strDesOld
    Protected memodata() As Object

    ''' <summary>
    ''' workStyle is passed to getStyleCount and then to SetChangeValue, so whatever getStyleCount
    ''' leaves in it goes on to the save call.
    ''' </summary>
    Protected workStyle = New Object()
    Protected odaily As New daily

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动以下行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        utils.WriteAspHeader()
        utils.LoginCheck()
        ' Only users who pass the g_admin permission check reach the code below.
        utils.NoPermEnd("", "g_admin")
        'Put user code to initialize the page here
        caltype = Request.QueryString("lstcalendar")
        actcode = Request.QueryString("saction")
        ' A missing or empty lstcalendar value falls back to CAL_DEFAULT.
        If caltype & "" = "" Then
            caltype = "CAL_DEFAULT"
        End If

        ' Values are saved only when saction is exactly "mod"; any other request skips saving and
        ' the page only shows the rows.
        If actcode = "mod" Then
            count = odaily.getStyleCount("sys_infolist", "infovalue", "infocode", "DWORKSTYLE", workStyle)

            ' When no DWORKSTYLE entries are counted, an error message is written and the response
            ' is ended, so nothing is saved.
            If count < 1 Then
                HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                HttpContext.Current.Response.End()
            End If

            ' For example, with count 3 the values come from memo0, memo1 and memo2. These are the
            ' input names GetRowHTML gives its rows, so row i lines up with entry i.
            ReDim memodata(count - 1)
            For i = 0 To count - 1
                memodata(i) = Request.QueryString("memo" & i)
            Next

            Call odaily.SetChangeValue(caltype, count, memodata, workStyle)

        End If
    End Sub

    ''' <summary>
    ''' Builds one table row for each entry from GetWorkcostList for the calendar, showing its first
    ''' two values and an empty memo input.
    ''' </summary>
    Function GetRowHTML(ByVal caltype)

        Dim strRowHTML, arrCosts, cost
        Dim strTDClass
        Dim intIndex

        intIndex = 0
        strRowHTML = ""

        arrCosts = odaily.GetWorkcostList(caltype)

        ' A Nothing list gives a red no-result message instead of table rows.
        If arrCosts Is Nothing Then
            strRowHTML = "<div align=center><font color=red>" & _
                        utils.getRes("pub_res", "ptMsgNoResult") & _
                        "</font></div>"
        Else
            For Each cost In arrCosts
                ' Even rows get class td1 and odd rows get none. For example, row 0 is td1 and row
                ' 1 is blank, and Restore_bg is given that class so mouse-out can put it back.
                If intIndex Mod 2 = 0 Then
                    strTDClass = "td1"
                Else
                    strTDClass = ""
                End If
                strRowHTML = strRowHTML & "<tr class='" & strTDClass & "' id='td" & intIndex & "' OnMouseOver=""Hightlight_bg('td" & intIndex & "')"" OnMouseOut=""Restore_bg('td" & intIndex & "','" & strTDClass & "')"">" & vbCrLf
                strRowHTML = strRowHTML & vbTab & "<TD align=middle nowrap>" & cost(0) & "</TD>" & _
                                                   vbCrLf
                strRowHTML = strRowHTML & vbTab & "<TD align=middle nowrap>" & cost(1) & "</TD>" & _
                                                   vbCrLf

                strRowHTML = strRowHTML & vbTab & "<td nowrap align = center>" & _
                                                "<input name=memo" & intIndex & " id=memo" & intIndex & "  size=10 maxlength=""50""></td>" & _
                                                vbCrLf
                ' The same counter numbers the row ids and the memo inputs, and these must match
                ' the memo indexes Page_Load reads.
                intIndex += 1

            Next

        End If

        GetRowHTML = strRowHTML

    End Function


End Class
