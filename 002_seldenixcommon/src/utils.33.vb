' Builds an HTML option list of departments, projects and users, and turns raw values into SQL
' literal fragments for update statements. The option builder scans three lists in turn, appending
' one option per entry to a single string and pre-selecting entries found in a comma-separated
' value list. The SQL builder picks an encoding by field type name and may transform the value
' first according to a tag.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports seldenix.license

Partial Public Module utils
    ''' <summary>
    ''' Value encoding: departments are written as "[id]", projects as "&lt;id&gt;" and users as the
    ''' bare id, so ovalue is a comma-separated mix such as "[5],&lt;7&gt;,u1". Selected entries are
    ''' shown between asterisks.
    ''' </summary>
    Public Function getDepartmentProjectUserListHtmlOptions(ByVal ovalue, ByVal bonlyvalid) As Object
    
        Dim objInstance
        Dim objInstance2
        Dim sControl
        
        sControl = vbCrlf
        ' The leading option has an empty value and a localized label.
        sControl = sControl & "<OPTION value=""""" & ">" & getRes("pdaily_res", "msALL_PERSON") & "</OPTION>" & vbcrlf
        
        objInstance2 = getCollList("user_department", "")
        For Each objInstance In objInstance2
            ' The value and id are wrapped in commas so only whole entries match: ",[5],<7>,u1,"
            ' contains ",[5]," but not ",[15],". With bonlyvalid set, only entries flagged "Y"
            ' appear, but a selected entry is kept even when it is not flagged.
            If Not bonlyvalid Or (bonlyvalid And UCase(objinstance(2)) = "Y") Or InStr("," & ovalue & ",", ",[" & objInstance(0) & "],") > 0 Then
                If InStr("," & ovalue & ",", ",[" & objInstance(0) & "],") > 0 Then
                    sControl = sControl & "<OPTION value='[" & HtmlEncode(objinstance(0)) & "]' selected>*" & HtmlEncode("[" & objinstance(1) & "]") & "*</OPTION>" & vbCrlf
                Else
                    sControl = sControl & "<OPTION value='[" & HtmlEncode(objinstance(0)) & "]'>" & HtmlEncode("[" & objinstance(1) & "]") & "</OPTION>" & vbCrlf
                End If
            End If
        Next
        
        
        objInstance2 = getProjList()
        For Each objInstance In objInstance2
            ' Projects keep their flag in column 6 and their label in column 2. Appending "" keeps
            ' UCase from failing on a null flag.
            If Not bonlyvalid Or (bonlyvalid And UCase(objinstance(6) & "") = "Y") Or InStr("," & ovalue & ",", ",<" & objInstance(0) & ">,") > 0 Then
                If InStr("," & ovalue & ",", ",<" & objInstance(0) & ">,") > 0 Then
                    sControl = sControl & "<OPTION value='<" & HtmlEncode(objinstance(0)) & ">' selected>*" & HtmlEncode("<" & objInstance(2) & ">") & "*</OPTION>" & vbCrlf
                Else
                    sControl = sControl & "<OPTION value='<" & HtmlEncode(objinstance(0)) & ">'>" & HtmlEncode("<" & objInstance(2) & ">") & "</OPTION>" & vbCrlf
                End If
            End If
        Next
        
        objInstance2 = getUserList()
        For Each objInstance In objInstance2
            ' Users keep their flag in column 3, and their label is column 1 followed by column 2
            ' in parentheses.
            If Not bonlyvalid Or (bonlyvalid And UCase(objinstance(3)) = "Y") Or InStr("," & ovalue & ",", "," & objInstance(0) & ",") > 0 Then
                If InStr("," & ovalue & ",", "," & objInstance(0) & ",") > 0 Then
                    sControl = sControl & "<OPTION value='" & HtmlEncode(objinstance(0)) & "' SELECTED>*" & HtmlEncode(objinstance(1)) & "(" & HtmlEncode(objinstance(2)) & ")*</OPTION>" & vbCrlf
                Else
                    sControl = sControl & "<OPTION value='" & HtmlEncode(objinstance(0)) & "'>" & HtmlEncode(objinstance(1)) & "(" & HtmlEncode(objinstance(2)) & ")</OPTION>" & vbCrlf
                End If
            End If
        Next
        
        getDepartmentProjectUserListHtmlOptions = sControl

    End Function

    ''' <summary>
    ''' Returns an empty string for any unrecognized field type.
    ''' </summary>
    Public Function BuildUpdateSQL(ByVal sValue, ByVal sFieldType, ByVal sTag)
        Dim sSQL

        sSQL = ""
        sTag = sTag & ""
        Select Case UCase(sFieldType)
        Case "VARCHAR"
            ' A tag of "Y" applies DordatraEncode first, so the quoting is done on the encoded
            ' text.
            If sTag & "" = "Y" Then
                sSQL = SqlEncode(DordatraEncode(sValue))
            Else
                sSQL = SqlEncode(sValue)
            End If
        Case "NVARCHAR"
            if sTag & "" = "Y" Then
                sSQL = SqlEncodeUnicode(DordatraEncode(sValue))
            Else
                sSQL = SqlEncodeUnicode(sValue)
            End If
        Case "MONEY"
            ' An empty value becomes zero before any conversion.
            If sValue = "" Then
                sValue = "0"
            End If
            
            If UCase(sTag) = "WORKTIME" Then
                sValue = WorkTimeConvert(sValue, 2, 1)
            End If

            If UCase(sTag) = "PERCENT" Then
                ' PERCENT scales the value by 100 and CLng rounds it to a whole number, so "0.125"
                ' becomes 12.5 and then 12, because CLng rounds halves to the even number.
                sValue = CLng(sValue * 100)
            End If
        
            sSQL = sSQL & Math.Round(CDbl(sValue), 2)
        Case "INT"
            If sValue = "" Then
                sValue = "0"
            End If
            
            If UCase(sTag) = "WORKTIME" Then
                sValue = WorkTimeConvert(sValue, 2, 1)
            End If

            If UCase(sTag) = "PERCENT" Then
                sValue = CLng(sValue * 100)
            End If
        
            ' Unlike MONEY, which keeps two decimals, INT rounds to zero decimals.
            sSQL = Math.Round(CDbl(sValue), 0)
        Case "DATE"
            ' An empty date becomes the unquoted SQL NULL, not a quoted empty string.
            If sValue = "" Then
                sSQL = "NULL"
            Else
                sSQL = SDateTimeEnc(sValue)
            End If
        End Select
        
        BuildUpdateSQL = sSQL
    
    End Function
    
    
End Module
