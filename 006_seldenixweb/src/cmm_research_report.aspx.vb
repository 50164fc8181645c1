' Builds a report page for the _cmm_research survey. On first load it picks a fixed list of
' respondent ids from the "type" query value and turns it into a SQL filter fragment. It uses that
' fragment to show a count next to each answer option and to fill a grid with the free-text
' answers. The filter and login id are kept in ViewState so later postbacks see the same values.
' The grid's ItemDataBound handler then rewrites each data row with a row number and HTML-encoded,
' preformatted text.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports seldenix.common

Public Class cmm_research_report
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page fields start empty on every request because each request gets a new page instance;
    ''' Page_Load refills sUguid and sWhere, from the query string on first load and from ViewState
    ''' on postback.
    ''' </summary>
    Protected sUguid As String = ""
    Protected sMsg As String = ""
    Protected sName As String = ""
    Protected sType As String = ""
    ''' <summary>
    ''' Holds either an empty string or a fragment beginning with " and ", so it can only be
    ''' appended after an existing WHERE condition, as every query in this page does.
    ''' </summary>
    Protected sWhere As String = ""


#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' The login value is read under the key "gguid" and kept in sUguid, which is saved to
            ' ViewState below.
            sUguid = utils.getLoginInfo("gguid")

            ' Appending "" turns a missing "type" parameter into an empty string, so LCase never
            ' sees Nothing and the request falls through to the unfiltered Else branch.
            sType = Request.QueryString("type") & ""
            ' The match ignores case, so "?type=CMM" and "?type=cmm" both pick this list of 24
            ' ids.
            If LCase(sType) = "cmm" Then
                sWhere = " and uguid in (" & _
                    "'{3F92ECA4-3589-4D7B-867E-E0D8901F0B01}'," & _
                    "'{47E0E09F-4B61-4F68-BD80-AD3FE9A2D773}'," & _
                    "'{65404F99-4329-4F03-A2A0-FA88F98EAA6B}'," & _
                    "'{66C303AF-82FA-4fe7-9304-851D7564E0DD}','{73DB74A9-051D-4871-A510-5A1DDDF12D92}','{79206053-9EC1-462D-BA06-0C4F8C98F8B7}'," & _
                    "'{7B774EB9-5801-4EF5-8775-065E928AAC4E}','{80F5A62C-921F-4AC7-8D59-488B948CAEF8}','{81F175DC-ABD3-484E-BE20-5135042D9A26}','{8528C01E-5CE1-4B46-B59C-6DEF1D278365}'," & _
                    "'{87FDFF69-A6FD-40c5-8297-707ECA5A2F21}','{ABD1C69B-58D0-44B2-833E-3D8437B371C2}','{AE65109C-BA4E-4863-AFFA-AADBB0845696}','{B265BF96-6F1B-449e-A226-28CFB508FF7F}'," & _
                    "'{C73A416E-577B-41E8-A391-6E3BB91601D5}','{CF81C290-6163-47F1-A18F-B4842E7E1E2E}','{D6C7BE0C-DC69-496C-AC4D-9CDA52F739CA}','{DD313074-2BCB-459E-A9DE-87EF47B30E0C}'," & _
                    "'{E0251CEB-C9FD-449C-9285-44F334376773}','{E6A23D40-F98B-4d9d-B6B0-F7CB0CCD039A}','{E6F8F6FF-D13A-4BA0-8CBD-D2893B3A1C9D}','{EDEDE47A-0BD6-401F-B796-EF9193E077C2}'," & _
                    "'{F97FD982-5732-44BB-BCA2-2D3A30E8DEB5}','{FECCC577-79ED-4245-A369-C1C4A2046E50}')"
            ElseIf LCase(sType) = "team_leader" Then
                ' The team_leader list has 16 ids. Some of them also appear in the cmm list, so
                ' the two reports can share respondents.
                sWhere = " and uguid in (" & _
                    "'{3F92ECA4-3589-4D7B-867E-E0D8901F0B01}'," & _
                    "'{453DFEE9-FC71-43d4-9D21-81269B7088D9}'," & _
                    "'{66C303AF-82FA-4fe7-9304-851D7564E0DD}'," & _
                    "'{7B774EB9-5801-4EF5-8775-065E928AAC4E}','{80F5A62C-921F-4AC7-8D59-488B948CAEF8}','{81F175DC-ABD3-484E-BE20-5135042D9A26}'," & _
                    "'{87FDFF69-A6FD-40c5-8297-707ECA5A2F21}','{ABD1C69B-58D0-44B2-833E-3D8437B371C2}','{AE65109C-BA4E-4863-AFFA-AADBB0845696}'," & _
                    "'{C73A416E-577B-41E8-A391-6E3BB91601D5}','{CF81C290-6163-47F1-A18F-B4842E7E1E2E}','{D6C7BE0C-DC69-496C-AC4D-9CDA52F739CA}'," & _
                    "'{E6A23D40-F98B-4d9d-B6B0-F7CB0CCD039A}','{E6F8F6FF-D13A-4BA0-8CBD-D2893B3A1C9D}','{F97FD982-5732-44BB-BCA2-2D3A30E8DEB5}','{FECCC577-79ED-4245-A369-C1C4A2046E50}')"
            Else
                ' Any other or missing type applies no restriction, so the counts and the grid
                ' cover every row in _cmm_research.
                sWhere = ""
            End If


            ' Both values are saved only on first load and read back in the postback branch. If
            ' these lines were removed, a postback would run with an empty sWhere and lose the
            ' chosen filter.
            Me.ViewState("sUguid") = sUguid
            Me.ViewState("sWhere") = sWhere

            ' Grid headers are set here instead of in ItemDataBound, because that handler rewrites
            ' only Item and AlternatingItem rows and leaves header cells alone.
            dgOpinion.Columns(0).HeaderText = "序号"
            dgOpinion.Columns(1).HeaderText = "对目前的质量体系, 你认为最满意的地方"
            dgOpinion.Columns(2).HeaderText = "对目前的质量体系, 你认为最不满意的地方"
            dgOpinion.Columns(3).HeaderText = "对目前的质量体系的其他意见"
            dgOpinion.Columns(4).HeaderText = "对CMM的总体印象和意见"

            ' Each label keeps its markup text and gets "=" plus the count in red appended. For
            ' example, a label reading "A" with three matching rows becomes "A=<font
            ' color=red>3</font>". These calls run only when IsPostBack is False, so the count is
            ' added once and is not appended again on postback.
            opt1_1.Text = opt1_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt1='opt1_1'" & sWhere) & "</font>"
            opt1_2.Text = opt1_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt1='opt1_2'" & sWhere) & "</font>"
            opt1_3.Text = opt1_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt1='opt1_3'" & sWhere) & "</font>"
            opt1_4.Text = opt1_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt1='opt1_4'" & sWhere) & "</font>"

            opt2_1.Text = opt2_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt2='opt2_1'" & sWhere) & "</font>"
            opt2_2.Text = opt2_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt2='opt2_2'" & sWhere) & "</font>"
            opt2_3.Text = opt2_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt2='opt2_3'" & sWhere) & "</font>"
            opt2_4.Text = opt2_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt2='opt2_4'" & sWhere) & "</font>"

            opt3_1.Text = opt3_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt3='opt3_1'" & sWhere) & "</font>"
            opt3_2.Text = opt3_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt3='opt3_2'" & sWhere) & "</font>"
            opt3_3.Text = opt3_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt3='opt3_3'" & sWhere) & "</font>"
            opt3_4.Text = opt3_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt3='opt3_4'" & sWhere) & "</font>"

            opt4_1.Text = opt4_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt4='opt4_1'" & sWhere) & "</font>"
            opt4_2.Text = opt4_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt4='opt4_2'" & sWhere) & "</font>"
            opt4_3.Text = opt4_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt4='opt4_3'" & sWhere) & "</font>"
            opt4_4.Text = opt4_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt4='opt4_4'" & sWhere) & "</font>"

            opt5_1.Text = opt5_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt5='opt5_1'" & sWhere) & "</font>"
            opt5_2.Text = opt5_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt5='opt5_2'" & sWhere) & "</font>"
            opt5_3.Text = opt5_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt5='opt5_3'" & sWhere) & "</font>"
            opt5_4.Text = opt5_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt5='opt5_4'" & sWhere) & "</font>"

            opt6_1.Text = opt6_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt6='opt6_1'" & sWhere) & "</font>"
            opt6_2.Text = opt6_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt6='opt6_2'" & sWhere) & "</font>"
            opt6_3.Text = opt6_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt6='opt6_3'" & sWhere) & "</font>"
            opt6_4.Text = opt6_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt6='opt6_4'" & sWhere) & "</font>"

            opt7_1.Text = opt7_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt7='opt7_1'" & sWhere) & "</font>"
            opt7_2.Text = opt7_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt7='opt7_2'" & sWhere) & "</font>"
            opt7_3.Text = opt7_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt7='opt7_3'" & sWhere) & "</font>"
            opt7_4.Text = opt7_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt7='opt7_4'" & sWhere) & "</font>"

            opt8_1.Text = opt8_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt8='opt8_1'" & sWhere) & "</font>"
            opt8_2.Text = opt8_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt8='opt8_2'" & sWhere) & "</font>"
            opt8_3.Text = opt8_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt8='opt8_3'" & sWhere) & "</font>"
            opt8_4.Text = opt8_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt8='opt8_4'" & sWhere) & "</font>"

            ' Question 9 counts only options 1, 2 and 4, and no opt9_3 label is filled.
            opt9_1.Text = opt9_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt9='opt9_1'" & sWhere) & "</font>"
            opt9_2.Text = opt9_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt9='opt9_2'" & sWhere) & "</font>"
            opt9_4.Text = opt9_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt9='opt9_4'" & sWhere) & "</font>"

            opt10_1.Text = opt10_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt10='opt10_1'" & sWhere) & "</font>"
            opt10_2.Text = opt10_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt10='opt10_2'" & sWhere) & "</font>"
            opt10_3.Text = opt10_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt10='opt10_3'" & sWhere) & "</font>"
            opt10_4.Text = opt10_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt10='opt10_4'" & sWhere) & "</font>"

            ' As with question 9, only options 1, 2 and 4 of question 11 get a count.
            opt11_1.Text = opt11_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt11='opt11_1'" & sWhere) & "</font>"
            opt11_2.Text = opt11_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt11='opt11_2'" & sWhere) & "</font>"
            opt11_4.Text = opt11_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt11='opt11_4'" & sWhere) & "</font>"

            opt12_1.Text = opt12_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt12='opt12_1'" & sWhere) & "</font>"
            opt12_2.Text = opt12_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt12='opt12_2'" & sWhere) & "</font>"
            opt12_3.Text = opt12_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt12='opt12_3'" & sWhere) & "</font>"
            opt12_4.Text = opt12_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt12='opt12_4'" & sWhere) & "</font>"

            opt13_1.Text = opt13_1.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt13='opt13_1'" & sWhere) & "</font>"
            opt13_2.Text = opt13_2.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt13='opt13_2'" & sWhere) & "</font>"
            opt13_3.Text = opt13_3.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt13='opt13_3'" & sWhere) & "</font>"
            opt13_4.Text = opt13_4.Text & "=<font color=red>" & db.getSQLCount2("", "select count(*) from _cmm_research where opt13='opt13_4'" & sWhere) & "</font>"

            ' ShowData runs only on first load and reads the sWhere just built.
            Call ShowData()
        Else
            ' On postback the query string is not read again. The filter comes only from what
            ' first load stored in ViewState.
            sUguid = Me.ViewState("sUguid")
            sWhere = Me.ViewState("sWhere")
        End If
    End Sub

    ''' <summary>
    ''' Loads one row per survey answer together with the user's work number and name, sorted by
    ''' work number and then name, and binds the rows to dgOpinion.
    ''' </summary>
    Private Function ShowData()
        Dim ds As New DataSet()
        ' This local commlib instance is separate from the db used in Page_Load.
        Dim db As New commlib
        ' The inner join on sys_user.gguid = _cmm_research.uguid leaves out survey rows with no
        ' matching user. The per-option counts do not join sys_user, so they can include rows that
        ' never appear in this grid.
        ds = db.GetDataSetFromSQL( _
               "select sys_user.worknumber,sys_user.uname, _cmm_research.manyi as manyi, _cmm_research.bumanyi as bumanyi, _cmm_research.other as other, _cmm_research.total as total " & _
               "from sys_user,_cmm_research " & _
               "where sys_user.gguid=_cmm_research.uguid " & sWhere & _
               " order by sys_user.worknumber,sys_user.uname")
        ' If no DataSet comes back, the grid is not bound and shows nothing. If a DataSet does
        ' come back, the code reads its first table.
        If Not (ds Is Nothing) Then
            dgOpinion.DataSource = ds.Tables(0).DefaultView
            dgOpinion.DataBind()
        End If
    End Function

    ''' <summary>
    ''' Runs once per grid row while DataBind is in progress. It rewrites the cells of data rows
    ''' from the bound row's columns.
    ''' </summary>
    Private Sub dgOpinion_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgOpinion.ItemDataBound
        Select Case e.Item.ItemType
            ' Header, footer and separator rows are skipped, so only rows that carry a survey
            ' answer are renumbered and rewritten.
            Case ListItemType.Item, ListItemType.AlternatingItem
                If Not (e.Item.DataItem Is Nothing) Then
                    ' Replaces the first cell with a 1-based position. For example, the third
                    ' bound row has ItemIndex 2 and shows "3".
                    e.Item.Cells(0).Text = e.Item.ItemIndex + 1
                    ' Convert.ToString turns a DBNull answer into an empty string. HtmlEncode
                    ' makes any markup typed by a respondent display as text. The <pre> wrapper
                    ' keeps the respondent's line breaks and spacing.
                    e.Item.Cells(1).Text = "<pre>" & HttpUtility.HtmlEncode(Convert.ToString(e.Item.DataItem("manyi"))) & "</pre>"
                    e.Item.Cells(2).Text = "<pre>" & HttpUtility.HtmlEncode(Convert.ToString(e.Item.DataItem("bumanyi"))) & "</pre>"
                    e.Item.Cells(3).Text = "<pre>" & HttpUtility.HtmlEncode(Convert.ToString(e.Item.DataItem("other"))) & "</pre>"
                    e.Item.Cells(4).Text = "<pre>" & HttpUtility.HtmlEncode(Convert.ToString(e.Item.DataItem("total"))) & "</pre>"
                End If
        End Select

    End Sub
End Class
