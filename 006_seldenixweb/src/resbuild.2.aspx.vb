' Inserts or updates one sys_resource row keyed by group and code, copying arrAdd values into the
' columns named in arrRES and stamping each matching arrMD column with Now. arrRES and arrMD are
' parallel arrays that must be filled before AddRes runs.
Imports System.Web
Imports System.Web.UI

Imports seldenix.common

Partial Public Class resbuild
    Inherits System.Web.UI.Page

    Protected arrRES As Object
    Protected arrMD As Object

    Function AddRes(sGroup, sCode, sFieldName, arrAdd)
        Dim adoRecordSet, i
        Dim sSQLText

        adoRecordSet = CreateObject("ADODB.RecordSet")

        sSQLText = "select * from sys_resource where resgroup=" & utils.SqlEncode(sGroup) & " and rescode=" & utils.SqlEncode(sCode) & ""

        adoRecordSet.Open(sSQLText, db.getDbDsn(), 1, 3)
        ' If no row matched, a new one is added with its key columns set.
        If adoRecordSet.EOF Then
            adoRecordSet.AddNew()
            adoRecordSet.Fields("resgroup").Value = sGroup
            adoRecordSet.Fields("rescode").Value = sCode
        End If

        For i = 0 To UBound(arrRES)
            ' An empty field name writes every column; otherwise only the named one.
            If sFieldName = "" Then
                adoRecordSet.Fields(arrRES(i)).Value = arrAdd(i)
                adoRecordSet.Fields(arrMD(i)).Value = Now()
            ElseIf arrRES(i) = sFieldName Then
                adoRecordSet.Fields(arrRES(i)).Value = arrAdd(i)
                adoRecordSet.Fields(arrMD(i)).Value = Now()
            End If
        Next

        adoRecordSet.Update()
        adoRecordSet.Close()
        adoRecordSet = Nothing
    End Function
End Class
