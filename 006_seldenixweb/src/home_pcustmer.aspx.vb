' Code-behind for a home page that writes the header and runs the login check on load. It also
' offers helpers: GetNum and GetSum run a count or sum query through getSQLCount2, SFormat3
' forwards three values to SFormat, and SFormatSize shows bytes as megabytes.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class home_pcustmer
    Inherits System.Web.UI.Page

    Protected sUGuid
    Protected sUserName
    Protected sIp
    Protected sTime
    Protected strWelcome

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        seldenix.common.utils.WriteAspHeader()
        '登录校验
        seldenix.common.utils.LoginCheck()
    End Sub

    ''' <summary>
    ''' The query is "select count(field) from table where condition", so sWhere must hold a
    ''' condition.
    ''' </summary>
    Function GetNum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSql = ""
        GetNum = getSQLCount2(sSql, "select count(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

    Function GetSum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSql = ""
        GetSum = getSQLCount2(sSql, "select sum(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

    Function SFormat3(ByVal str, ByVal var1, ByVal var2, ByVal var3)
        SFormat3 = SFormat(str, var1, var2, var3)
    End Function

    ''' <summary>
    ''' 1048576 bytes gives 1 before formatting, and a result formatted as "0.00" becomes "0M".
    ''' </summary>
    Function SFormatSize(ByVal num)
        Dim tmp, str
        tmp = CLng(num) / (1024 * 1024)
        If SFormatDouble(tmp) & "" = "0.00" Then
            str = "0"
        Else
            str = SFormatDouble(tmp)
        End If
        str = str & "M"
        SFormatSize = str
    End Function
End Class
