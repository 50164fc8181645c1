Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Partial Public Class WorkflowPage
	Inherits System.Web.UI.Page
	''' <summary>
	''' Builds an array of recipient values from two parallel comma-separated lists, where entry i
	''' of sNotifyType picks the source and entry i of sNotifyCode the permission code or column
	''' name. For example, types "[system],prm_task" with codes "c1,owner" first add each listed
	''' user that passes permission c1 with no project, then add the owner column of the task row
	''' keyed by sTGuid.
	''' </summary>
	Public Function WKSGetNotifyUser(sPGuid,sUGuid,sTGuid,sObjGuid,sNotifyType, sNotifyCode)
        Dim i, arrT, arrC, arrU, objU, obj ,sRes, sSQL, icode, objRs, sConn
        
        ' When either list is empty, the function exits before any return value is assigned.
        If sNotifyType = "" Or sNotifyCode = "" Then Exit Function
        sRes = ""
        arrT = Split(sNotifyType, ",")
        arrC = Split(sNotifyCode, ",")
        ' The bound comes from arrT only, so arrC needs at least as many entries as arrT.
        For i = 0 To UBound(arrT)
            obj = arrT(i)
            icode = arrC(i)
            Select Case obj
                Case "[system]"
                    arrU = utils.getUserList()
                    ' A Nothing user list ends the whole function, so values gathered for earlier
                    ' types are dropped too.
                    If arrU Is Nothing Then Exit Function
                    For Each objU In arrU
                        ' The first element of each user entry is the value that is checked and
                        ' collected, and the empty second argument means no project scope.
                        If utils.getUPerm(objU(0) & "", "", icode) Then
                            ' Both strings are wrapped in commas, so InStr matches whole entries
                            ' only and "12" is not taken as already present inside "112".
                            If InStr("," & sRes & ",", "," & objU(0) & ",")=0 Then
                                If sRes<>"" Then
                                    sRes = sRes & ","
                                End If
                                sRes = sRes & objU(0) & ""
                            End If
                        End If
                    Next
                Case "[project]"
                    arrU = utils.getUserList()
                    If arrU Is Nothing Then Exit Function
                    For Each objU In arrU
                        ' This is the same check as "[system]", but scoped to the project passed
                        ' in sPGuid.
                        If utils.getUPerm(objU(0) & "", sPGuid , icode) Then
                            If InStr("," & sRes & ",", "," & objU(0) & ",")=0 Then
                                If sRes<>"" Then
                                    sRes = sRes & ","
                                End If
                                sRes = sRes & objU(0) & ""
                            End If
                        End If
                    Next
                Case "sys_project"
                    ' The project row is looked up by sPGuid, with single quotes doubled, and
                    ' icode is used as the column to read.
                    sSQL = "select " & icode & " from " & obj & " where gguid='" & Replace(sPGuid & "", "'", "''") & "'"
                    sConn = ""
                    Database.OpenDbRst(sConn, sSQL, objRs, False)
                    ' Only the first row is read, and a missing row adds nothing.
                    If Not objRs.Eof Then
                        If InStr("," & sRes & ",", "," & objRs(icode).Value.ToString() & ",")=0 Then
                            If sRes<>"" Then
                                sRes = sRes & ","
                            End If
                            
                            sRes = sRes & objRs(icode).Value.ToString()
                        End If
                    End If
                Case "prm_task"
                    ' Task entries read icode from the row keyed by sTGuid.
                    sSQL = "select " & icode & " from " & obj & " where gguid='" & Replace(sTGuid & "", "'", "''") & "'"
                    sConn = ""
                    Database.OpenDbRst(sConn, sSQL, objRs, False)
                    If Not objRs.Eof Then
                        If InStr("," & sRes & ",", "," & objRs(icode).Value.ToString() & ",")=0 Then
                            If sRes<>"" Then
                                sRes = sRes & ","
                            End If
                            
                            sRes = sRes & objRs(icode).Value.ToString()
                        End If
                    End If
                Case Else
                    ' Any other type string is used as the table name, with the row keyed by
                    ' sObjGuid.
                    sSQL = "select " & icode & " from " & obj & " where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    sConn = ""
                    Database.OpenDbRst(sConn, sSQL, objRs, False)
                    If Not objRs.Eof Then
                        If InStr("," & sRes & ",", "," & objRs(icode).Value.ToString() & ",")=0 Then
                            If sRes<>"" Then
                                sRes = sRes & ","
                            End If
                            
                            sRes = sRes & objRs(icode).Value.ToString()
                        End If
                    End If
            End Select
        Next
        ' An empty sRes splits into a one-element array that holds an empty string.
        WKSGetNotifyUser = Split(sRes, ",")
	End Function
	''' <summary>
	''' Writes one HTML button for each garrWKSActions entry whose action type contains EDITP.
	''' Column 0 of an entry is the action type, column 2 the button name and act value, and column
	''' 4 the caption. A click navigates to sURL with acttype and act appended, so sURL must already
	''' contain a query string.
	''' </summary>
	Public Function WKSWritePowerEditButton (sURL, sPguid, sObjGuid, sState, bReport)
		Dim sResult, i, sText, sACT, sBAct1, sBAct2, sDesc, sWithState
		sResult = ""
		For i = 0 To UBound(garrWKSActions)

            sACT = garrWKSActions(i)(0)
            sBAct1 = garrWKSActions(i)(2)
            sBAct2 = garrWKSActions(i)(4)
            sText = garrWKSActions(i)(1)
            sDesc = garrWKSActions(i)(5)
            sWithState = garrWKSActions(i)(6)

            ' In report mode only action types containing REPORT are kept, and otherwise only
            ' those without it.
            If (bReport And InStr(sACT, "REPORT") > 0) Or (Not bReport And InStr(sACT, "REPORT") = 0) Then
                If (InStr(sACT, "EDITP") > 0) Then
			sResult = sResult & "<input type=""button"" name=""" & sBAct1 & """ value=""" & sBAct2 & """ class=""btn"" onclick = ""window.location='" & sURL & "&acttype=" & sACT & "&act=" & sBAct1 & "';"">" & vbCrLf
		End If
                End If
        Next
		' The markup is built in full first and then written to the current response in a single
		' call.
		HttpContext.Current.Response.Write(sResult)
	End Function

	''' <summary>
	''' Writes a button for each matching DELETE action. A click shows a confirm dialog with the
	''' resource text, sets the acttype and act fields of the form named gsWKSFormName, and submits
	''' that form, so the form must have both fields.
	''' </summary>
	Public Function WKSWriteDeleteButton (sURL, sPguid, sObjGuid, sState, bReport)
		Dim sResult, i, sText, sACT, sBAct1, sBAct2, sDesc, sWithState
		sResult = ""
		For i = 0 To UBound(garrWKSActions)
            sACT = garrWKSActions(i)(0)
            sBAct1 = garrWKSActions(i)(2)
            sBAct2 = garrWKSActions(i)(4)
            sText = garrWKSActions(i)(1)
            sDesc = garrWKSActions(i)(5)
            sWithState = garrWKSActions(i)(6)

            ' The report filter here works the same way as in the edit button method.
            If (bReport And InStr(sACT, "REPORT") > 0) Or (Not bReport And InStr(sACT, "REPORT") = 0) Then
                If (InStr(sACT, "DELETE") > 0) Then
			sResult = sResult & "<input type=""button"" name=""" & sBAct1 & """ value=""" & sBAct2 & """ class=""btn"" onclick = 'if(confirm(""" & utils.getRes("pcrm_res", "pcrm_confirm_del") & """)){document." & gsWKSFormName & ".acttype.value=""" & sACT & """;document." & gsWKSFormName & ".act.value=""" & sBAct1 & """;document." & gsWKSFormName & ".submit();}'>" & vbCrLf
		End If
                End If
        Next
		HttpContext.Current.Response.Write(sResult)
	End Function
End Class
