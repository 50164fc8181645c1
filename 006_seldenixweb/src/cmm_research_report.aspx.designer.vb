Option Strict On
Option Explicit On


Partial Public Class cmm_research_report

    '''<summary>
    '''opt1_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt1_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt1_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt1_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt1_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt1_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt1_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt1_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt2_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt2_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt2_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt2_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt2_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt2_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt2_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt2_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt3_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt3_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt3_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt3_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt3_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt3_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt3_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt3_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt4_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt4_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt4_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt4_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt4_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt4_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt4_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt4_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt5_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt5_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt5_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt5_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt5_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt5_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt5_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt5_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt6_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt6_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt6_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt6_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt6_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt6_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt6_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt6_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt7_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt7_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt7_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt7_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt7_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt7_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt7_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt7_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt8_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt8_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt8_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt8_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt8_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt8_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt8_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt8_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt9_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt9_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt9_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt9_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt10_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt10_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt10_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt10_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt10_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt10_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt10_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt10_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt11_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt11_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt11_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt11_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt11_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt11_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt12_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt12_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt12_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt12_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt12_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt12_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt12_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt12_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt13_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt13_1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt13_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt13_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt13_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt13_3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''opt13_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt13_4 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''btnOK 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents btnOK As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''opt9_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents opt9_2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''dgOpinion 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''</remarks>
    Protected WithEvents dgOpinion As Global.System.Web.UI.WebControls.DataGrid
End Class
