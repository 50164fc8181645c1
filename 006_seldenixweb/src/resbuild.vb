' Inserts or updates one sys_resource row keyed by resource group and code. AddRes2 first queries
' for that key, then builds either a parameterized INSERT or UPDATE whose columns come from the
' paired arrRES and arrMD entries, limited to the entry equal to sFieldName when that is
' non-empty. Each chosen arrRES column gets the matching arrAdd value, and its arrMD partner gets
' the current time. The command runs on a connection from db.ConnectDb.
Imports System.Web.HttpContext
Imports seldenix.common
Partial Public Class resbuild
    Inherits System.Web.UI.Page

    Function AddRes2(ByVal sGroup, ByVal sCode, ByVal sFieldName, ByVal arrAdd)
        Dim i
        Dim Cmd = CreateObject("ADODB.Command")
        Dim R = CreateObject("ADODB.RecordSet")
        ' The lookup only chooses between insert and update, so the recordset is closed right
        ' after EOF is read.
        Dim sSQL = "select * from sys_resource where resgroup=" & utils.SqlEncode(sGroup) & " and rescode=" & utils.SqlEncode(sCode) & ""
        ' ADO 1 and 3 select a keyset cursor with optimistic locking.
        R.Open(sSQL, db.getDbDsn(), 1, 3)
        Dim bEOF = R.EOF
        R.Close()
        If bEOF Then
            sSQL = "insert into sys_resource(resgroup,rescode"
            ' With sFieldName empty every pair is written; otherwise only the pair whose arrRES
            ' entry equals sFieldName. For example, entries a and b with sFieldName "" give
            ' insert(resgroup,rescode,a,ma,b,mb) values(?,?,?,?,?,?), where ma and mb are the
            ' arrMD entries.
            For i = 0 To UBound(arrRES)
                If sFieldName = "" Then
                    sSQL = sSQL & "," & arrRES(i)
                    sSQL = sSQL & "," & arrMD(i)
                Else
                    If arrRES(i) = sFieldName Then
                        sSQL = sSQL & "," & arrRES(i)
                        sSQL = sSQL & "," & arrMD(i)
                    End If
                End If
            Next
            sSQL = sSQL & ") values(?,?"
            ' Placeholders use the same filter as the column loop, so their count matches the
            ' columns.
            For i = 0 To UBound(arrRES)
                If sFieldName = "" Then
                    sSQL = sSQL & ",?,?"
                Else
                    If arrRES(i) = sFieldName Then
                        sSQL = sSQL & ",?,?"
                    End If
                End If
            Next

            sSQL = sSQL & ")"
            Cmd.CommandText = sSQL
            ' ADO binds parameters by position, so group and code come first to match
            ' resgroup,rescode. Type 200 is adVarChar and 1 is adParamInput.
            Cmd.Parameters.Append(Cmd.CreateParameter(, 200, 1, 200, sGroup))
            Cmd.Parameters.Append(Cmd.CreateParameter(, 200, 1, 200, sCode))
            Dim aAdd
            For i = 0 To UBound(arrRES)
                If sFieldName = "" Then
                    aAdd = utils.getadVarWChar()
                    Cmd.Parameters.Append(Cmd.CreateParameter(, aAdd, 1, 200, arrAdd(i)))
                    ' Type 135 is adDBTimeStamp, so the arrMD column records when this call ran.
                    Cmd.Parameters.Append(Cmd.CreateParameter(, 135, 1, 8, Now()))
                Else
                    If arrRES(i) = sFieldName Then
                        aAdd = utils.getadVarWChar()
                        Cmd.Parameters.Append(Cmd.CreateParameter(, aAdd, 1, 200, arrAdd(i)))
                        Cmd.Parameters.Append(Cmd.CreateParameter(, 135, 1, 8, Now()))
                    End If
                End If
            Next
        Else
            '存在就修改
            sSQL = "update sys_resource set "
            For i = 0 To UBound(arrRES)
                If sFieldName = "" Then
                    sSQL = sSQL & arrRES(i) & "=?,"
                    sSQL = sSQL & arrMD(i) & "=?,"
                Else
                    If arrRES(i) = sFieldName Then
                        sSQL = sSQL & arrRES(i) & "=?,"
                        sSQL = sSQL & arrMD(i) & "=?,"
                    End If
                End If
            Next
            ' Removes the trailing comma left by the last "=?,".
            sSQL = Left(sSQL, Len(sSQL) - 1)
            sSQL = sSQL & " where resgroup=? and rescode=?"
            Cmd.CommandText = sSQL
            Dim aAdd
            For i = 0 To UBound(arrRES)
                If sFieldName = "" Then
                    aAdd = utils.getadVarWChar()
                    Cmd.Parameters.Append(Cmd.CreateParameter(, aAdd, 1, 200, arrAdd(i)))
                    Cmd.Parameters.Append(Cmd.CreateParameter(, 135, 1, 8, Now()))
                Else
                    If arrRES(i) = sFieldName Then
                        aAdd = utils.getadVarWChar()
                        Cmd.Parameters.Append(Cmd.CreateParameter(, aAdd, 1, 200, arrAdd(i)))
                        Cmd.Parameters.Append(Cmd.CreateParameter(, 135, 1, 8, Now()))
                    End If
                End If
            Next
            ' The key parameters go last here because the where clause follows the set list.
            Cmd.Parameters.Append(Cmd.CreateParameter(, 200, 1, 200, sGroup))
            Cmd.Parameters.Append(Cmd.CreateParameter(, 200, 1, 200, sCode))
        End If
        Cmd.ActiveConnection = db.ConnectDb("")
        ' Option 1 is adCmdText, so the built SQL string is run as-is.
        Cmd.Execute(, , 1)
        R = Nothing
        Cmd = Nothing
    End Function
End Class
