' Handles a CMM survey form with thirteen radio-button questions and four free-text answers, and
' saves them as a row in _cmm_research keyed by the user's uguid. Page_Load reads the user key
' from the login info on first display and carries it across postbacks in ViewState, so
' btnOK_Click has it when it runs later in the same request. btnOK_Click stops at the first
' unanswered item and leaves a prompt in sErrorMsg. Once every item is filled, it updates the
' user's existing row or inserts a new one. For each question, GetOptionValue walks the control
' tree and leaves the checked button's ID in sName, which the caller appends to the SQL right
' after each call.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class cmm_research
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    ''' <summary>
    ''' Buttons are named optN_k, where N is the question and k the choice. GetOptionValue finds a
    ''' question's answer by the "optN_" part of the ID, and the stored value is the whole ID, so
    ''' renaming a button changes what is saved.
    ''' </summary>
    Protected WithEvents opt1_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt1_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt1_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt1_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt2_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt2_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt2_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt2_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt3_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt3_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt3_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt3_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt4_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt4_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt4_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt4_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt5_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt5_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt5_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt5_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt6_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt6_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt6_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt6_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt7_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt7_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt7_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt7_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt8_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt8_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt8_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt8_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt9_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt9_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt10_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt10_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt10_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt10_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt11_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt11_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt11_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt12_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt12_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt12_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt12_4 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt13_1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt13_2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt13_3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents opt13_4 As System.Web.UI.WebControls.RadioButton
    ''' <summary>
    ''' All four text boxes must be non-empty after trimming, and their IDs are what sErrorControl
    ''' reports when one is blank.
    ''' </summary>
    Protected WithEvents manyi As System.Web.UI.WebControls.TextBox
    Protected WithEvents bumanyi As System.Web.UI.WebControls.TextBox
    Protected WithEvents other As System.Web.UI.WebControls.TextBox
    Protected WithEvents total As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents opt9_2 As System.Web.UI.WebControls.RadioButton

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器需要该方法。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Page fields are rebuilt on every request, so this value only survives postbacks through the
    ''' ViewState copy made in Page_Load.
    ''' </summary>
    Protected sUguid As String = ""
    Protected sMsg As String = ""
    ''' <summary>
    ''' Only the first failing check in btnOK_Click sets these. sErrorControl is filled only for
    ''' blank text boxes, never for unanswered radio groups.
    ''' </summary>
    Protected sErrorMsg As String = ""
    Protected sErrorControl As String = ""
    ''' <summary>
    ''' Shared output of GetOptionValue, which has no return value. It is not cleared between calls,
    ''' so an unanswered question would leave the previous question's ID here. The validation in
    ''' btnOK_Click rules that out before any call.
    ''' </summary>
    Protected sName As String = ""

    ''' <summary>
    ''' Page_Load runs before the button's click handler in the same request, so sUguid is already
    ''' set when btnOK_Click builds its SQL.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        If Not IsPostBack Then
            sUguid = getLoginInfo("gguid")
            ViewState("sUguid") = sUguid
        Else
            ' On postback the key comes from ViewState rather than from getLoginInfo, so the row
            ' written is the one for the user who first loaded the page.
            sUguid = ViewState("sUguid")
        End If
    End Sub

    ''' <summary>
    ''' Validates all answers in question order, then writes them with a single UPDATE or INSERT
    ''' statement built as text.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim sSQL As String

        ' A group passes if any of its buttons is checked. Nothing here checks that only one is
        ' checked; the first checked match found by GetOptionValue is what gets saved.
        If Not opt1_1.Checked And Not opt1_2.Checked And Not opt1_3.Checked And Not opt1_4.Checked Then
            sErrorMsg = "[1. CMM适合我们公司吗]，请选择"
            Exit Sub
        End If

        If Not opt2_1.Checked And Not opt2_2.Checked And Not opt2_3.Checked And Not opt2_4.Checked Then
            sErrorMsg = "[2. 对公司项目管理水平的现状是]，请选择"
            Exit Sub
        End If

        If Not opt3_1.Checked And Not opt3_2.Checked And Not opt3_3.Checked And Not opt3_4.Checked Then
            sErrorMsg = "[3. 对CMM实施前的项目管理满意度]，请选择"
            Exit Sub
        End If

        If Not opt4_1.Checked And Not opt4_2.Checked And Not opt4_3.Checked And Not opt4_4.Checked Then
            sErrorMsg = "[4. 严格实施CMM对公司的未来]，请选择"
            Exit Sub
        End If

        If Not opt5_1.Checked And Not opt5_2.Checked And Not opt5_3.Checked And Not opt5_4.Checked Then
            sErrorMsg = "[5. CMM实施对个人的价值]，请选择"
            Exit Sub
        End If

        If Not opt6_1.Checked And Not opt6_2.Checked And Not opt6_3.Checked And Not opt6_4.Checked Then
            sErrorMsg = "[6. CMM是否可以提高项目管理水平]，请选择"
            Exit Sub
        End If

        If Not opt7_1.Checked And Not opt7_2.Checked And Not opt7_3.Checked And Not opt7_4.Checked Then
            sErrorMsg = "[7. CMM是否可以改善我们的管理意识]，请选择"
            Exit Sub
        End If

        If Not opt8_1.Checked And Not opt8_2.Checked And Not opt8_3.Checked And Not opt8_4.Checked Then
            sErrorMsg = "[8. 对我们公司而言, 80%以上的问题是过程不良产生的吗?]，请选择"
            Exit Sub
        End If

        ' Question 9 has only the choices _1, _2 and _4, so it is checked against three buttons.
        ' Question 11 below is the same.
        If Not opt9_1.Checked And Not opt9_2.Checked And Not opt9_4.Checked Then
            sErrorMsg = "[9. 我们做项目, 需要一直想着CMM吗?]，请选择"
            Exit Sub
        End If

        If Not opt10_1.Checked And Not opt10_2.Checked And Not opt10_3.Checked And Not opt10_4.Checked Then
            sErrorMsg = "[10. 你认为照目前的方法实行CMM, 最终结果如何]，请选择"
            Exit Sub
        End If

        If Not opt11_1.Checked And Not opt11_2.Checked And Not opt11_4.Checked Then
            sErrorMsg = "[1) 你的了解程度]，请选择"
            Exit Sub
        End If

        If Not opt12_1.Checked And Not opt12_2.Checked And Not opt12_3.Checked And Not opt12_4.Checked Then
            sErrorMsg = "[2) 目前的质量体系可实施性如何]，请选择"
            Exit Sub
        End If

        If Not opt13_1.Checked And Not opt13_2.Checked And Not opt13_3.Checked And Not opt13_4.Checked Then
            sErrorMsg = "[3) 是否需要全面实施目前的质量体系]，请选择"
            Exit Sub
        End If

        ' Trim means whitespace-only input counts as blank. The control ID goes into sErrorControl
        ' along with the prompt.
        If Trim(manyi.Text) = "" Then
            sErrorMsg = "[对目前的质量体系, 你认为最满意的地方]，请输入"
            sErrorControl = "manyi"
            Exit Sub
        End If

        If Trim(bumanyi.Text) = "" Then
            sErrorMsg = "[对目前的质量体系, 你认为最不满意的地方]，请输入"
            sErrorControl = "bumanyi"
            Exit Sub
        End If

        If Trim(other.Text) = "" Then
            sErrorMsg = "[对目前的质量体系的其他意见]，请输入"
            sErrorControl = "other"
            Exit Sub
        End If

        If Trim(total.Text) = "" Then
            sErrorMsg = "[对CMM的总体印象和意见]，请输入"
            sErrorControl = "total"
            Exit Sub
        End If

        ' Counts rows for this user to choose between updating and inserting.
        sSQL = "select count(*) from _cmm_research where uguid=" & SqlEncode(sUguid)
        Dim o As Object = ""
        ' An existing row is overwritten in full: every answer column is rewritten and isok is set
        ' to 'Y' again.
        If getSQLCount2(o, sSQL) > 0 Then
            sSQL = "update _cmm_research set "
            ' Each call must come right before its append, because sName is overwritten on every
            ' call. For example, with opt3_2 checked, the call for "opt3" sets sName to "opt3_2",
            ' and that ID is what goes into column opt3.
            GetOptionValue("opt1", Controls)
            sSQL = sSQL & " opt1=" & SqlEncode(sName)

            GetOptionValue("opt2", Controls)
            sSQL = sSQL & ", opt2=" & SqlEncode(sName)

            GetOptionValue("opt3", Controls)
            sSQL = sSQL & ", opt3=" & SqlEncode(sName)

            GetOptionValue("opt4", Controls)
            sSQL = sSQL & ", opt4=" & SqlEncode(sName)

            GetOptionValue("opt5", Controls)
            sSQL = sSQL & ", opt5=" & SqlEncode(sName)

            GetOptionValue("opt6", Controls)
            sSQL = sSQL & ", opt6=" & SqlEncode(sName)

            GetOptionValue("opt7", Controls)
            sSQL = sSQL & ", opt7=" & SqlEncode(sName)

            GetOptionValue("opt8", Controls)
            sSQL = sSQL & ", opt8=" & SqlEncode(sName)

            GetOptionValue("opt9", Controls)
            sSQL = sSQL & ", opt9=" & SqlEncode(sName)

            GetOptionValue("opt10", Controls)
            sSQL = sSQL & ", opt10=" & SqlEncode(sName)

            GetOptionValue("opt11", Controls)
            sSQL = sSQL & ", opt11=" & SqlEncode(sName)

            GetOptionValue("opt12", Controls)
            sSQL = sSQL & ", opt12=" & SqlEncode(sName)

            GetOptionValue("opt13", Controls)
            sSQL = sSQL & ", opt13=" & SqlEncode(sName)

            ' Free-text fields go through SqlEncodeUnicode, while option IDs and keys go through SqlEncode.
            sSQL = sSQL & ", manyi=" & SqlEncodeUnicode(manyi.Text)
            sSQL = sSQL & ", bumanyi=" & SqlEncodeUnicode(bumanyi.Text)
            sSQL = sSQL & ", other=" & SqlEncodeUnicode(other.Text)
            sSQL = sSQL & ", total=" & SqlEncodeUnicode(total.Text)
            ' Without this WHERE clause the update would overwrite every row in the table.
            sSQL = sSQL & ",isok='Y' where uguid=" & SqlEncode(sUguid)

        Else
            ' Values are appended in exactly this column order, so adding or moving a column here
            ' needs a matching change in the appends below.
            sSQL = "insert into _cmm_research(gguid,uguid,opt1,opt2,opt3,opt4,opt5,opt6,opt7,opt8,opt9,opt10,opt11,opt12,opt13,manyi,bumanyi,other,total,isok)"
            ' A new row gets a fresh gguid from GetGGUID, and the user key goes into uguid. The
            ' existence check above looks rows up by uguid.
            sSQL = sSQL & "values(" & SqlEncode(GetGGUID)
            sSQL = sSQL & "," & SqlEncode(sUguid)

            GetOptionValue("opt1", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt2", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt3", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt4", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt5", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt6", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt7", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt8", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt9", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt10", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt11", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt12", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)
            GetOptionValue("opt13", Controls)
            sSQL = sSQL & "," & SqlEncode(sName)

            sSQL = sSQL & "," & SqlEncodeUnicode(manyi.Text)
            sSQL = sSQL & "," & SqlEncodeUnicode(bumanyi.Text)
            sSQL = sSQL & "," & SqlEncodeUnicode(other.Text)
            sSQL = sSQL & "," & SqlEncodeUnicode(total.Text)
            sSQL = sSQL & ",'Y')"
        End If
        ' o is only a by-reference slot for the helper calls, and it is reset before being reused
        ' for the write.
        o = ""
        ' Any non-zero result from ExecuteSQL is treated as a failure. Response.End stops the
        ' request there, so the user sees only the database error text.
        If ExecuteSQL(o, sSQL) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' The thank-you message is set only after the insert or update succeeds.
        sMsg = "提交成功，谢谢您的配合！祝您工作顺利，万事如意！"
    End Sub

    ''' <summary>
    ''' Searches the tree depth-first starting from the given collection. For each control it tests
    ''' whether it is a matching checked RadioButton and, if not, descends into its children. The
    ''' result goes into sName, and nothing is returned.
    ''' </summary>
    Private Function GetOptionValue(ByVal sControlName As String, ByVal controls As System.Web.UI.ControlCollection)
        For Each ctrl As System.Web.UI.Control In controls
            Dim opt As System.Web.UI.WebControls.RadioButton
            Dim TypeName As String = ctrl.GetType.ToString
            ' The type is compared by its exact name, so a control of a class derived from
            ' RadioButton would not match.
            If TypeName = "System.Web.UI.WebControls.RadioButton" Then
                opt = CType(ctrl, System.Web.UI.WebControls.RadioButton)
                ' The match is a substring test on the ID plus an underscore. "opt1_" does not
                ' match "opt11_1", because the character after "opt1" there is "1", not "_".
                If InStr(opt.ID, sControlName & "_") > 0 Then
                    If opt.Checked Then
                        ' Exit For only leaves the loop at this level. An outer level of the
                        ' recursion keeps scanning and could overwrite sName if another checked
                        ' button matches.
                        sName = opt.ID
                        Exit For
                    End If
                End If
            End If
            ' Recurses into every control's children, including non-matching ones, so buttons
            ' nested inside containers are still found.
            GetOptionValue(sControlName, ctrl.Controls)
        Next
    End Function
End Class
