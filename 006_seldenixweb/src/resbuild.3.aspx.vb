' Deletes sys_resource rows by group and code, and opens ADO recordsets for caller SQL, both
' through the shared db helper.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Strings

Imports seldenix.common

Partial Public Class resbuild
	Inherits System.Web.UI.Page

    Function DeleteRes(ByVal sGroup, ByVal sCode)
        Dim objCmd = CreateObject("ADODB.Command")
		objCmd.CommandText = "delete sys_resource where resgroup=? and rescode=?"
		' Parameters bind to the ? placeholders by position, so the group must be appended before
		' the code.
		objCmd.Parameters.Append(objCmd.CreateParameter(, 200, 1, 200, sGroup))
		objCmd.Parameters.Append(objCmd.CreateParameter(, 200, 1, 200, sCode))
		objCmd.ActiveConnection = db.ConnectDb()
		objCmd.Execute(, , 1)
		objCmd = Nothing
    End Function

    '简单转换成RecordSet格式
	Function searchData(ByRef objRecordSet, ByVal sSQL)
        objRecordSet = Nothing
		objRecordSet = CreateObject("ADODB.RecordSet")
		' The caller receives the open recordset through the ByRef argument.
		objRecordSet.Open(sSQL, db.getDbDsn(), 3, 3)
    End Function

End Class
