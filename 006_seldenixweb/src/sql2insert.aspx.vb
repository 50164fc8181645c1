''' <summary>
''' Turns the rows of a SQL query into a script of INSERT statements, each optionally preceded by a
''' DELETE keyed on chosen columns, and writes it HTML-encoded to the response. GetInsert reads the
''' recordset one row at a time and builds both statements from the field names and values. It calls
''' InArray to decide which columns join the DELETE's where clause. The header, footer and GO
''' options shape how each statement is wrapped.
''' </summary>
Public Class sql2insert
    Inherits System.Web.UI.Page
    Protected strSqlAndTable
    Protected arrSqlAndTable
    Protected arrASqlAndTable
    Protected chkGO
    Protected chkGGUID

#Region " Web Form Designer Generated Code "

    '該呼叫是 Web Form Designer 所需要的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 此為 Web Form Designer 所需的方法呼叫
        '請勿使用程式碼編輯器進行修改。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Session.Timeout is in minutes, so this gives 3000 minutes, or 50 hours.
        Session.Timeout = 3000
    End Sub

    ''' <summary>
    ''' Writes output and returns nothing; an empty query or table name produces no output at all.
    ''' </summary>
    Function GetInsert(ByVal sHeader, ByVal sFood, ByVal sSQL, ByVal sTableName, ByVal arrFields, ByVal sChkGO, ByVal sChkGGUID)
        Dim i
        Dim sDel, sIns
        Dim sVal, sType
        Dim bCountinue
        Dim rs

        If sSQL = "" Or sTableName = "" Then Exit Function
        sSQL = sSQL & ""

        rs = CreateObject("ADODB.RECORDSET")
        ' Cursor type 0 and lock type 1 are ADO's forward-only and read-only settings, so the rows
        ' are read in a single pass.
        rs.Open(sSQL, common.db.getDbDsn(), 0, 1)
        Try

        Do While Not rs.EOF
            bCountinue = True
            If sHeader <> "" Then
                sDel = sHeader & vbCrLf
                sIns = sHeader & vbCrLf
            Else
                sDel = ""
                sIns = ""
            End If
            sDel = sDel & vbTab & "delete from " & sTableName & " where "
            sIns = sIns & vbTab & "insert into " & sTableName & "("
            ' The column list is taken from the recordset's field order and rebuilt for every row.
            For i = 0 To rs.fields.count - 1
                If i = 0 Then
                    sIns = sIns & rs.fields(i).name
                Else
                    sIns = sIns & "," & rs.fields(i).name
                End If
            Next
            sIns = sIns & ") values ("
            For i = 0 To rs.fields.count - 1
                ' NULL is left unquoted; numeric types skip all the branches below and are written
                ' in their default string form without quotes.
                sVal = rs.fields(i).Value
                If IsDBNull(sVal) Then
                    sVal = "NULL"
                Else
                    sType = rs.Fields(i).Type
                    'ADO 常數和值
                    '數值: adBigInt-20, adDecimal-14, adDouble-5, adInteger-3, adNumeric-131, adSingle-4, adSmallInt-2, adTinyInt-16,
                    '      adUnsignedBigInt-21, adUnsignedInt-19, adUnsignedSmallInt-18, adUnsignedTinyInt-17, adVarNumeric-139, adCurrency-6
                    If sType <> 20 And sType <> 14 And sType <> 5 And sType <> 3 And sType <> 131 And sType <> 4 And sType <> 2 And sType <> 16 And sType <> 21 And sType <> 19 And sType <> 18 And sType <> 17 And sType <> 139 And sType <> 6 Then
                        If sType = 7 Or sType = 133 Or sType = 134 Or sType = 135 Or sType = 64 Then 'adDate, adDBDate, adDBTime, adDBTimeStamp, adFileTime
                            sVal = "'" & common.utils.FmtTime100(sVal) & "'"
                        ElseIf sType = 205 Then '205 = adlongvarbinary
                            ' Binary values become a hex literal; for example, bytes 1 and 171
                            ' give "01-AB" from BitConverter, which becomes 0x01AB.
                            sVal = "0x" & BitConverter.ToString(CType(sVal, Byte())).Replace("-", "")
                        Else
                            If sType = 130 Or sType = 202 Or sType = 203 Then 'adWChar, adVarWChar, adLongVarWChar
                                sVal = common.utils.SqlEncodeUnicode(sVal)
                            Else
                                ' The gguid replacement applies only to columns that reach this
                                ' branch, which excludes the Unicode, date and binary types
                                ' handled above.
                                If (rs.fields(i).name = "gguid") And (sChkGGUID <> "") Then
                                    sVal = "'" & common.utils.GetGGUID() & "'"
                                Else
                                    ' Every single quote is doubled, so O'Neil becomes 'O''Neil'.
                                    sVal = "'" & Replace(sVal, "'", "''", 1) & "'"
                                End If
                            End If
                        End If
                    End If
                End If
                If i = 0 Then
                    sIns = sIns & sVal
                Else
                    sIns = sIns & "," & sVal
                End If
                ' The first matching key column starts the where clause and each later one is
                ' joined with " and ", using the same literal as the insert.
                If InArray(arrFields, rs.fields(i).name) Then
                    If bCountinue Then
                        sDel = sDel & "" & rs.fields(i).name & "=" & sVal
                        bCountinue = False
                    Else
                        sDel = sDel & " and " & rs.fields(i).name & "=" & sVal
                    End If
                End If
            Next
            sIns = sIns & ")"
            ' When GO is requested, each DELETE gets the footer and its own GO, and each INSERT
            ' gets the footer followed by the GO written below. Without it, one GO is written
            ' after all rows.
            If sChkGO <> "" Then
                sDel = sDel & vbCrLf
                If sFood <> "" Then
                    sDel = sDel & sFood & vbCrLf & "GO"
                    sIns = sIns & vbCrLf & sFood
                Else
                    sDel = sDel & "GO"
                    sIns = sIns
                End If
            End If

            ' The DELETE is written only when arrFields has an upper bound above 1, that is, three
            ' or more entries.
            If UBound(arrFields) > 1 Then
                Response.Write(common.utils.HtmlEncode(sDel) & vbCrLf)
            End If
            Response.Write(common.utils.HtmlEncode(sIns) & vbCrLf)
            If sChkGO <> "" Then
                Response.Write("GO" & vbCrLf)
            End If
            rs.moveNext()
        Loop
        If sChkGO = "" Then
            Response.Write("GO" & vbCrLf)
        End If
        Finally
            ' The recordset is closed even if building or writing a row throws.
            rs.Close()
        End Try

        rs = Nothing
    End Function

    Function InArray(ByVal avar, ByVal svalue)
        Dim Value
        For Each Value In avar
            ' Entries are trimmed and stripped of CRLF before comparison, so names split from
            ' multi-line text still match.
            If Replace(Trim(Value), vbCrLf, "") = svalue Then
                InArray = True
                Exit Function
            End If
        Next
        InArray = False
    End Function
End Class
