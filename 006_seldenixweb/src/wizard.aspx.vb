' Serves the new-project wizard page. Each load writes the page header, checks the login and then
' checks the sys_paddnew permission. The helpers look up project names, build project option lists
' and run count or sum queries through getSQLCount2. Rows from getProjList give the key in column
' 0, the name in column 2, the owner value for getUserValue in column 4 and the "Y" validity flag
' in column 6.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports seldenix.common

Public Class proj_wizard
    Inherits System.Web.UI.Page

    Protected sUGuid, sUserName, sIp, sTime, strWelcome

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
        WriteAspHeader()

        LoginCheck()
        NoPermEnd("", "sys_paddnew")
    End Sub

    ''' <summary>
    ''' Scans every project and returns the first matching name, or "" when the key is not found.
    ''' </summary>
    Public Function GetProjectName(ByVal sPguid)
        Dim Projlist = getProjList()
        GetProjectName = ""
        Dim prow
        For Each prow In Projlist
            If prow(0) & "" = sPguid Then
                GetProjectName = prow(2)
                Exit Function
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns option HTML with an optional empty-valued caption first. oselected stays False
    ''' unless some listed row's key equals ovalue.
    ''' </summary>
    Public Function getProjectList(ByVal uguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByRef oselected)
        Dim list = ""
        oselected = False
        If ocaption <> "" Then
            list = list & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        Dim puguidlist = getUProjList(uguid)

        Dim projlist = getProjList()
        Dim prow, pguid, plevel, bvalid, svalid
        For Each prow In projlist
            pguid = prow(0)
            bvalid = True
            ' And evaluates both sides here. Both are plain comparisons, so the result is the same
            ' as with AndAlso.
            If bonlyvalid And prow(6) & "" <> "Y" Then bvalid = False
            If prow(6) & "" = "Y" Then svalid = getRes("infolist_res", "VALID_Y") Else svalid = getRes("infolist_res", "VALID_N")
            If bvalid Then
                ' The selected row is marked SELECTED and its text is wrapped in asterisks, so it
                ' stands out in the list.
                If ovalue = pguid Then
                    list = list & "<OPTION value='" & HtmlEncode(pguid) & "' SELECTED>*" & HtmlEncode(prow(2)) & "(" & HtmlEncode(getUserValue(prow(4), "uname")) & ") [" & HtmlEncode(svalid) & "]*</OPTION>" & vbCrLf
                    oselected = True
                Else
                    list = list & "<OPTION value='" & HtmlEncode(pguid) & "'>" & HtmlEncode(prow(2)) & " (" & HtmlEncode(getUserValue(prow(4), "uname")) & ") [" & HtmlEncode(svalid) & "]</OPTION>" & vbCrLf
                End If

            End If
        Next

        getProjectList = list
    End Function

    ''' <summary>
    ''' Builds "select count(field) from table where clause" from the raw arguments and returns the
    ''' value from getSQLCount2. The error value is ignored.
    ''' </summary>
    Public Function GetNum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSQL
        sSQL = "select count(" & sField & ") from " & sTable & " where " & sWhere
        Dim nRet
        Dim oerr
        nRet = getSQLCount2(oerr, sSQL & "")
        GetNum = nRet
    End Function
    ''' <summary>
    ''' Runs sum() through the same counting call, so its return value is whatever getSQLCount2
    ''' returns for the sum query.
    ''' </summary>
    Public Function GetSum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSQL
        sSQL = "select sum(" & sField & ") from " & sTable & " where " & sWhere
        Dim nRet
        Dim oerr
        nRet = getSQLCount2(oerr, sSQL)
        GetSum = nRet
    End Function
End Class
