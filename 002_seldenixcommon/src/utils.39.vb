' Builds an HTML option list from the rows that getPVerList returns for pguid. Values named in
' ovalue are marked selected, and fixed 'valid' and 'all' entries plus an optional caption entry
' are added.
Option Strict Off
Option Explicit On 
Imports System.Web.HttpUtility

	
Partial Public Module utils
'#######################################################
'# package Common/Sys
'#######################################################
	
Public Function getValidPVerListHtmlOptions(ByVal pguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid) As Object
Dim row As Object
Dim rv As Object
Dim ret As Object
Const iCrLf As String = vbCrLf
' Each option is prepended, so the result ends with this line break and lists the rows in reverse
' order.
ret = iCrLf 

rv = getPVerList(pguid)

For	Each row In rv
	' A row equal to the whole of ovalue passes even when invalid.
	If (bonlyvalid And row(3) = "Y") Or (Not bonlyvalid) Or (ovalue = row(0)) Then
		' ovalue is treated as a comma list: ",a,b," contains ",b,", so row "b" is selected and
		' starred.
		If InStr("," & ovalue & ",", "," & row(0) & ",") > 0 Then
			ret = "<OPTION value='" & HtmlEncode(row(0)) & "' SELECTED>*" & HtmlEncode(row(1)) & "*</OPTION>" & iCrLf & ret
		Else
			ret = "<OPTION value='" & HtmlEncode(row(0)) & "'>" & HtmlEncode(row(1)) & "</OPTION>" & iCrLf & ret
		End If
	End If
Next
If ovalue = "valid" Then
	ret = "<OPTION value='valid' SELECTED>*" & getRes("pman_res","pmValidVersion") & "*</OPTION>" & iCrLf & _
		"<OPTION value='all'> " & getRes("ptest_res","ptALL_VERSION") & " </OPTION>" & iCrLf & ret
ElseIf ovalue = "all" Then
	ret = "<OPTION value='valid'>" & getRes("pman_res","pmValidVersion") & "  </OPTION>" & iCrLf & _
		"<OPTION value='all'SELECTED>* " & getRes("ptest_res","ptALL_VERSION") & "*</OPTION>" & iCrLf & ret
Else
	ret = "<OPTION value='valid'>" & getRes("pman_res","pmValidVersion") & "  </OPTION>" & iCrLf & _
		"<OPTION value='all'> " & getRes("ptest_res","ptALL_VERSION") & "</OPTION>" & iCrLf & ret
End If
' Because it is added last, the caption entry comes first.
If ocaption  <> "" Then
	ret = "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & iCrLf & ret
End If
getValidPVerListHtmlOptions = ret 
End Function



End Module
