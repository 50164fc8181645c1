' Builds and renders the user-defined field controls for an edit page. WEAddUDFControls reads the
' project's field list for an object type and registers one control per field. WEShowUDFControls
' reads the same list and emits HTML table rows holding four controls each. Both name each control
' "SODICK" plus the field name, so the two calls line up by name.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Partial Public Class EditPage : Inherits Page

    Public Function WEAddUDFControls(ByVal sPGuid, ByVal sObjType, Optional ByVal bSearch = False)
        Dim aArray, aUdfDB, bShows, sFormat, sCaption, sTitle, sFName, bCanEmpty, sLen, sDefValue, sFieldHit, sFieldType

        Dim aList = utils.getProjUdfList(sPGuid, sObjType)
        If IsArray(aList) Then
            For Each aUdfDB In aList
                If IsArray(aUdfDB) Then
                    sFName = aUdfDB(4)
                    sCaption = aUdfDB(5)
                    sTitle = aUdfDB(6)
                    sFormat = aUdfDB(7)
                    sLen = aUdfDB(8)
                    sDefValue = aUdfDB(9)
                    ' The two flags come from the columns indexed by giWECanInput and
                    ' giWECanEmpty, and only a "Y" value counts as set.
                    bCanEmpty = UCase(aUdfDB(giWECanInput))
                    bShows = UCase(aUdfDB(giWECanEmpty))
                    ' A format such as "UCONTROL_DATE" splits into the control kind "UCONTROL" and
                    ' the hint "DATE".
                    aArray = Split(sFormat, "_")
                    sFormat = UCase(aArray(0))
                    sFieldHit = UCase(aArray(1))
                    sFieldType = "NVARCHAR"

                    If Not bSearch Then
                        If bCanEmpty = "Y" Then bCanEmpty = True Else bCanEmpty = False
                        If sFormat = "UCONTROL" And sFieldHit = "DATE" Then sFieldType = "DATE"
                    Else
                        ' In search mode every field may stay empty, and a date control becomes
                        ' the TWODATE hint.
                        bCanEmpty = True
                        If sFormat = "UCONTROL" And sFieldHit = "DATE" Then sFieldHit = "TWODATE"
                    End If

                    ' Only visible INPUT_TEXT fields keep a length, and a non-numeric length falls
                    ' back to "10". All other fields get an empty length.
                    If bShows = "Y" And sFormat = "INPUT" And sFieldHit = "TEXT" Then
                        If Not IsNumeric(sLen & "") Then sLen = "10"
                    Else
                        sLen = ""
                    End If

                    If bShows = "Y" Then
                        ' Checkbox fields are registered as a SELECT over the "WHETHER" list.
                        If sFormat = "CHECKBOX" Then
                            Call WEAddControlExt("SODICK" & sFName, sFName, "SELECT", "INFO", "NVARCHAR", "<label title='" & HttpUtility.HtmlAttributeEncode(sTitle & "") & "'>" & HttpUtility.HtmlEncode(sCaption & "") & "</label>", sLen, False, "", "", True, bCanEmpty, "", "WHETHER", "", sDefValue, "")
                        Else
                            Call WEAddControlExt("SODICK" & sFName, sFName, sFormat, sFieldHit, sFieldType, "<label title='" & HttpUtility.HtmlAttributeEncode(sTitle & "") & "'>" & HttpUtility.HtmlEncode(sCaption & "") & "</label>", sLen, False, "", "", True, bCanEmpty, "", "", "", sDefValue, "")
                        End If
                    Else
                        ' Fields that are not shown are still registered as hidden controls, so
                        ' their default value stays on the page.
                        Call WEAddControlExt("SODICK" & sFName, sFName, "HIDDEN", "HIDE", sFieldType, "", sLen, False, "", "", True, True, "", "", "", sDefValue, "")
                    End If
                End If
            Next
        End If
    End Function

    Public Function WEShowUDFControls(ByVal sPGuid, ByVal sObjType)
        Dim aList, sFName
        Dim iInt As Object = 0
        Dim bShows
        Dim sCtrlDefs As Object = ""
        Dim aUdfDB

        aList = utils.getProjUdfList(sPGuid, sObjType)
        If IsArray(aList) Then
            For Each aUdfDB In aList
                If IsArray(aUdfDB) Then
                    sFName = aUdfDB(4)
                    bShows = UCase(aUdfDB(giWECanEmpty))
                    ' With six fields, "<tr>" opens at counts 0 and 4, a row closes after the
                    ' fourth field, and the check after the loop closes the second row.
                    If iInt Mod 4 = 0 Then sCtrlDefs = sCtrlDefs & "<tr>" & vbCrLf
                    If bShows = "Y" Then
                        ' gbWEAddUDF is True only while a visible field is being rendered.
                        gbWEAddUDF = True
                        sCtrlDefs = sCtrlDefs & WEShowControl("SODICK" & sFName, "")
                        gbWEAddUDF = False
                    Else
                        ' Hidden fields get an empty cell and then a cell that wraps the control,
                        ' so they still take one slot in the row.
                        sCtrlDefs = sCtrlDefs & vbCrLf & "<TD></TD>" & vbCrLf & "<TD>" & vbCrLf & WEShowControl("SODICK" & sFName, "") & "</TD>"
                    End If
                    iInt = iInt + 1
                    If iInt Mod 4 = 0 Then sCtrlDefs = sCtrlDefs & "</tr>" & vbCrLf
                End If
            Next
            If iInt Mod 4 <> 0 Then sCtrlDefs = sCtrlDefs & "</tr>" & vbCrLf
        End If
        WEShowUDFControls = sCtrlDefs
    End Function

End Class
