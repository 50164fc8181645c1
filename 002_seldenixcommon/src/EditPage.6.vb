' Renders one edit-form field as an HTML fragment from a control descriptor array, choosing markup
' by the descriptor's data type: date, time, file list, memo, label or date range. WEShowUControl
' reads the field name, type, value, second value, tag, style and input flag from fixed slots of
' the array. It builds editable or read-only markup, then passes the same array to
' WEBuildCheckScript. Page-wide settings such as the action type, form name, root path and the UDF
' flag decide defaults and helper arguments. The TIME branch can clear the value slot in the
' caller's array before the check script is built.
Option Strict Off
Option Explicit On
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Security
Imports System.IO

Partial Public Class EditPage
    Inherits System.Web.UI.Page

#Region "Shared Const"

    '2009/2/20 add for sub control. the index <10 use in app-upload

#End Region

    ''' <summary>
    ''' Returns the field's HTML. aControl is read by index, and its value slot may be written back,
    ''' so the caller's array can change.
    ''' </summary>
    Public Function WEShowUControl(ByRef aControl) As Object
        '2009/2/20 access aControl as a object will get reference,not value.so use "=" directly
        Dim lControl = aControl
        Dim lsField = lControl(0) 'field name.used for id or name
        Dim lsDataType = UCase(aControl(3))
        Dim lsValue = aControl(giWEValue)
        Dim lbCanInput = aControl(giWECanInput) 'can input,true or false
        Dim lsStyle = aControl(8)
        Dim lsValue2 = aControl(giWEValue2) 'value2. 2009/11/23
        Dim lsTag = aControl(giWETag)  '16 is Tag.For Multi language
        Dim lsOriginalField = lsField 'hold the original field,not replaced by udf
        Dim lsHtml = ""

        ' When input is not allowed, the real value is posted through a hidden input under the
        ' original name. Every visible element below takes the name with "ReadOnly" appended so it
        ' cannot clash with the hidden one. For a field "Amount" the page gets a hidden "Amount"
        ' and a visible "AmountReadOnly".
        If Not lbCanInput Then
            lsHtml = "<input type=hidden id=""" & lsOriginalField & """ name=""" & lsOriginalField & """ value=""" & SInputEnc(lsValue) & """>"
            lsField = lsField & "ReadOnly"
        End If

        ' A data type not listed here gives an empty string for an editable field and only the
        ' hidden input for a read-only one.
        Select Case UCase(lsDataType)
            Case "DATE"
                '2009/10/19 last sow add date choose
                Dim lbChoose = Not IsDate(lsValue) And lbCanInput And gsWEActionType <> ""
                ' Today's date is filled in only for an editable field whose value is not a date,
                ' when an action type is set and it is not VIEW. Otherwise the value stays as
                ' given, even if it is empty or invalid.
                If lbChoose And UCase(gsWEActionType) <> "VIEW" Then
                    Dim dtM As Date = Date.Now
                    lsValue = dtM.Date
                End If
                If lbCanInput Then
                    '2010/1/21 replace("-",",",$sDate)
                    lsHtml = lsHtml & "<script LANGUAGE=""JAVASCRIPT"">" & vbCrLf
                    ' Hyphens in the client date string become commas so the date is spliced in as
                    ' separate script arguments. A string such as "2010-01-21" would reach
                    ' createDatePicker as 2010,01,21.
                    lsHtml = lsHtml & vbTab & vbTab & "var dtM=createDatePicker(""" & lsField & """," & (Replace(getDateClientString(lsValue), "-", ",")) & ");" & vbCrLf
                    lsHtml = lsHtml & "</script>" & vbCrLf
                Else
                    ' Read-only dates show slashes as hyphens, so "2010/01/21" becomes
                    ' "2010-01-21". With the UDF flag on and no style given, the box defaults to
                    ' 120px wide.
                    lsHtml = lsHtml & "<input class=""read"" id=""" & lsField & """ name=""" & lsField & """ readonly value=""" & SInputEnc(Replace(lsValue, "/", "-")) & """"
                    If gbWEAddUDF And lsStyle = "" Then lsStyle = "width:120px"
                    If lsStyle <> "" Then lsHtml = lsHtml & " style=""" & lsStyle & """"
                    lsHtml = lsHtml & ">"
                End If
            Case "TIME"
                ' Time values earlier than 1977-11-04 give a negative day difference and are
                ' treated as empty. Both the local copy and the caller's array slot are cleared,
                ' so WEBuildCheckScript later sees the empty value. Text that is not a date is
                ' left unchanged.
                If lsValue <> "" And IsDate(lsValue) Then
                    If DateDiff("d", "1977-11-04", lsValue) < 0 Then
                        aControl(giWEValue) = ""
                        lsValue = ""
                    End If
                End If
                If lbCanInput Then
                    '2010/1/21 title
                    lsHtml = lsHtml & "<input title=""YYYY-MM-DD HH:MM:SS or YYYY-MM-DD"" id=""" & lsField & """ name=""" & lsField & """"
                    lsHtml &= " class=""input"""
                    '2009/11/24 add for style
                    If gbWEAddUDF And lsStyle = "" Then lsStyle = "width:120px"
                    If lsStyle <> "" Then lsHtml = lsHtml & " style=""" & lsStyle & """"

                    lsHtml = lsHtml & " value=""" & SInputEnc(lsValue) & """>"
                Else
                    lsHtml = lsHtml & "<input class=""read"" readonly id=""" & lsField & """ name=""" & lsField & """ value=""" & SInputEnc(lsValue) & """"
                    If gbWEAddUDF And lsStyle = "" Then lsStyle = "width:120px"
                    If lsStyle <> "" Then lsHtml = lsHtml & " style=""" & lsStyle & """"
                    lsHtml = lsHtml & ">"
                End If
                'file input 20060104
            Case "FILES"
                ' The upload helper renders from the second value and the tag, not the main value.
                ' The edit version also gets the form name, and both get the lib path under the
                ' site root.
                If lbCanInput Then
                    lsHtml = lsHtml & goWEUpload.getFileEditHtml(gsWEFormName, lsValue2, lsTag, True, gsWEPathRoot & "lib/")
                Else
                    lsHtml = lsHtml & goWEUpload.getFileListHtml(lsValue2, lsTag, False, gsWEPathRoot & "lib/")
                End If
                'memo input 20090713
                'MEDIT2 split
            Case "MEDIT", "MEDIT2"
                ' With the UDF flag on and no style given, memo boxes default to 730px by 40px.
                If gbWEAddUDF And lsStyle = "" Then lsStyle = "width:730px;height:40px"
                If lbCanInput Then
                    lsHtml = lsHtml & getMDataInputHtml(gsWEFormName, lsField, lsValue, "", "", " class=""input"" style='border:1 outset #000000; overflow:auto; " & lsStyle & "'")
                Else
                    lsHtml = lsHtml & getMDataShowHtml(lsField, lsValue, "", "", " class=""read"" style='border:1 outset #000000; overflow:auto; " & lsStyle & "'")
                End If
                ' The script defines per-field globals and an ExtendMEdit toggle function named
                ' after the field. It expects elements whose ids are the field name plus "DIV" and
                ' "A"; for a read-only field that name already carries the "ReadOnly" suffix. The
                ' try blocks keep a missing element from stopping the rest of the page script.
                lsHtml = lsHtml & "<script language=""javascript"">" & vbCrLf
                lsHtml = lsHtml & "try{" & vbCrLf
                lsHtml = lsHtml & "var " & lsField & "DIVextended=false;" & vbCrLf
                lsHtml = lsHtml & "var " & lsField & "DIVheight=parseInt(" & lsField & "DIV.style.height);" & vbCrLf
                lsHtml = lsHtml & "}catch(e){}" & vbCrLf
                lsHtml = lsHtml & "function ExtendMEdit" & lsField & "()" & vbCrLf
                lsHtml = lsHtml & "{" & vbCrLf
                lsHtml = lsHtml & vbTab & "try{" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & "if (" & lsField & "DIVextended)" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & "{" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "A.innerText="">>"";" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "A.title=""" & getRes("pub_res", "gsMore") & """;" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "DIVextended=false;" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "DIV.style.height=" & lsField & "DIVheight;" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & "return false;" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & "}" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & "else" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & "{" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "A.innerText=""<<"";" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "A.title=""" & getRes("pub_res", "gsLess") & """;" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & lsField & "DIVextended=true;" & vbCrLf
                ' Expanding grows the box only when its content is taller than the stored height,
                ' setting it to scrollHeight plus 10, so a stored 40 with scrollHeight 120 gives
                ' 130. Otherwise the flag and link text still flip but the height stays.
                ' Collapsing restores the stored height.
                lsHtml = lsHtml & vbTab & vbTab & vbTab & "if(" & lsField & "DIVheight < parseInt(" & lsField & "DIV.scrollHeight))" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & "{" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & vbTab & lsField & "DIV.style.height=10+parseInt(" & lsField & "DIV.scrollHeight);" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & vbTab & "return false;" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & vbTab & "}" & vbCrLf
                lsHtml = lsHtml & vbTab & vbTab & "}" & vbCrLf
                lsHtml = lsHtml & vbTab & "}catch(e){}" & vbCrLf
                lsHtml = lsHtml & "}" & vbCrLf
                lsHtml = lsHtml & "</script>" & vbCrLf
            Case "LABEL"
                ' Labels are HTML-encoded text with no input element. For a read-only field the
                ' hidden input above still carries the value.
                lsHtml = lsHtml & HttpUtility.HtmlEncode(Convert.ToString(lsValue))
            Case "TWODATE"
                If lbCanInput Then
                    ' The checkbox is named "chk" plus the field and starts checked only when the
                    ' tag is exactly "Y". The two pickers below use "From" and "To" prefixes and
                    ' are fed the value and the second value.
                    lsHtml = lsHtml & "<input type=""checkbox"" name=""chk" & lsField & """ id=""chk" & lsField & """ value=""Y"""
                    If lsTag = "Y" Then
                        lsHtml = lsHtml & " checked "
                    End If
                    lsHtml = lsHtml & ">"
                    lsHtml = lsHtml & "<script LANGUAGE=""JAVASCRIPT"">" & vbCrLf
                    lsHtml = lsHtml & vbTab & vbTab & "var dtM=createDatePicker(""" & "From" & lsField & """," & Replace(getDateClientString(lsValue), "-", ",") & ");" & vbCrLf
                    lsHtml = lsHtml & "</script>" & "&nbsp;~&nbsp;"
                    lsHtml = lsHtml & "<script LANGUAGE=""JAVASCRIPT"">" & vbCrLf
                    lsHtml = lsHtml & vbTab & vbTab & "var dtM=createDatePicker(""" & "To" & lsField & """," & Replace(getDateClientString(lsValue2), "-", ",") & ");" & vbCrLf
                    lsHtml = lsHtml & "</script>" & vbCrLf
                Else
                    ' In read-only mode both encoded values are shown joined by a tilde, for
                    ' example "2010-01-01 ~ 2010-12-31".
                    lsHtml = lsHtml & HttpUtility.HtmlEncode(Convert.ToString(lsValue)) & "&nbsp;~&nbsp;" & HttpUtility.HtmlEncode(Convert.ToString(lsValue2))
                End If
        End Select

        '2009/2/23 add multi language check for control
        WEBuildCheckScript(aControl)

        WEShowUControl = lsHtml
    End Function

End Class
