' Builds the HTML for one edit-form field as two table cells: a right-aligned caption cell and a
' cell holding the field's editor. WEShowControl finds the field's descriptor array in
' garrWEControls through WEFindControl and reads its type, edit style, cell style and caption
' class. It then calls the renderer for that type. WEShowCaption builds the caption label, adds a
' red asterisk to required inputs, and appends extra links after the label for multi-select and
' multi-line fields. Results come back as strings, except that a multi-line field with a
' non-numeric max length writes a message and ends the response.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Descriptor index of the may-be-empty flag; WEShowCaption uses it with giWECanInput to decide
    ''' whether the field gets the required mark.
    ''' </summary>
    Public Const giWECanEmpty As Integer = 11 '是否可以为空
    ''' <summary>
    ''' Descriptor index of the CSS class that WEShowControl puts on the caption cell.
    ''' </summary>
    Public Const giWECaptionTDClass As Integer = 17
    ''' <summary>
    ''' Returns an empty string when the name is not registered, so callers can concatenate the
    ''' result without checking it.
    ''' </summary>
    Function WEShowControl(ByVal sName, Optional ByVal sType = "")
        Dim objControl As Object
        Dim iPos As Object, sReturnval As Object, sCaption As Object, sControlClass As Object
        Dim sControlType As Object, sControlStyle As Object, sEditStyle As Object

        iPos = WEFindControl(sName)
        If iPos < 0 Then
            WEShowControl = ""
            Exit Function
        End If

        objControl = garrWEControls(iPos)
        sControlType = UCase(objControl(2))
        sEditStyle = UCase(objControl(3))
        sControlStyle = objControl(9) '编辑框外层TD额外风格
        sControlClass = objControl(giWECaptionTDClass) '编辑框外层TD的Class
        sCaption = WEShowCaption(objControl) '标签
        sReturnval = "<TD align=""right"" class=""" & sControlClass & """"
        ' Only the multi-line styles MEDIT and MEDIT2 may wrap; every other style gets nowrap on
        ' both cells.
        If Not sEditStyle = "MEDIT" And Not sEditStyle = "MEDIT2" Then sReturnval = sReturnval & " nowrap"
        If sEditStyle = "FILES" Then sReturnval = sReturnval & " valign=top"
        sReturnval = sReturnval & ">" & sCaption & "</TD>" & vbCrLf
        sReturnval = sReturnval & "<TD "
        If Not sEditStyle = "MEDIT" And Not sEditStyle = "MEDIT2" Then sReturnval = sReturnval & " nowrap"
        ' Appending "" turns Nothing or Null into an empty string, so a missing style adds
        ' nothing.
        If sControlStyle & "" <> "" Then sReturnval = sReturnval & " " & sControlStyle
        sReturnval = sReturnval & ">"

        ' A type not listed here leaves the editor cell empty, but both cells are still emitted
        ' and closed.
        Select Case sControlType
            Case "INPUT"
                sReturnval = sReturnval & WEShowInput(objControl)
            Case "SELECT"
                sReturnval = sReturnval & WEShowSelect(objControl)
            Case "MULTISELECT"
                sReturnval = sReturnval & WEShowMultiSelect(objControl)
            Case "UCONTROL"
                sReturnval = sReturnval & WEShowUControl(objControl)
            Case "CODEINPUT"
                sReturnval = sReturnval & WEShowCodeinput(objControl)
            Case "STATE"
                sReturnval = sReturnval & WEShowState(objControl)
            Case "USELECT"
                sReturnval = sReturnval & WEShowUSelect(objControl)
            Case "HIDDEN"
                If sEditStyle = "HIDE" Then
                    ' Assigning rather than appending drops the caption cell and the opened editor
                    ' cell, so a HIDE field renders as bare hidden markup.
                    sReturnval = WEShowHidden(objControl)
                Else
                    sReturnval = sReturnval & WEShowHidden(objControl)
                End If
            Case "CHECKBOX"
                sReturnval = sReturnval & WEShowCheckBox(objControl)
        End Select
        ' A hidden field with the HIDE style gets no closing cell tag, since none was opened.
        If Not (sControlType = "HIDDEN" And sEditStyle = "HIDE") Then
            ' "selfclose" leaves the editor cell open so the caller can add more content and close
            ' it; an empty or any other value closes it here.
            Select Case sType
                Case "selfclose"

                Case ""
                    sReturnval = sReturnval & "</TD>"
                Case Else
                    sReturnval = sReturnval & "</TD>"
            End Select
        End If
        sReturnval = sReturnval & vbCrLf
        WEShowControl = sReturnval
    End Function

    ''' <summary>
    ''' The function name serves as an accumulator for trailing links, which end up after the
    ''' closing label tag.
    ''' </summary>
    Function WEShowCaption(ByRef aControl) As Object
        Dim iType As Object, iMaxlength As Object, sLabel As String, bCanInput As Object, bCanEmpty As Object, sReturnval As Object
        Dim iName As Object, sControlType As Object, sEditStyle As Object, sColonTip As String
        sColonTip = ""
        If gbWEShowColonTip Then sColonTip = utils.getRes("pub_res", "gsColonTip")

        iName = aControl(0)
        sControlType = UCase(aControl(2) & "")
        sEditStyle = UCase(aControl(3) & "")
        iMaxlength = aControl(6)
        sLabel = aControl(5)
        bCanInput = aControl(giWECanInput)
        bCanEmpty = aControl(giWECanEmpty)

        WEShowCaption = ""

        sReturnval = "<label id=""lbl_" & iName & """"
        If bCanInput Then
            Select Case sControlType
                ' The for attribute points at the field name, which the editor renderers are
                ' assumed to use as the element id.
                Case "INPUT", "SELECT", "CODEINPUT", "CHECKBOX"
                    sReturnval = sReturnval & " for=""" & iName & """"
                Case "MULTISELECT"
                    sReturnval = sReturnval & " for=""" & iName & """"
                    If bCanInput Then

                        WEShowCaption = WEShowCaption & "<br>&nbsp;&nbsp;&nbsp;&nbsp;<a href=""#"" align=center id=" & iName & "A name=" & iName & "A onclick=""ExtendMultiSelect" & iName & "();return false;"" title=""" & utils.getRes("pub_res", "gsMore") & """>&gt;&gt;</a>&nbsp;&nbsp;&nbsp;&nbsp;"
                    End If
                Case "UCONTROL"
                    Select Case sEditStyle
                        Case "MEDIT", "MEDIT2"
                            ' The edit icon, the expand link and the length tooltip appear only
                            ' when utils.CanMDataInput allows multi-line data input.
                            If utils.CanMDataInput() Then

                                WEShowCaption = WEShowCaption & "<br><a href=""#"" onclick=""showMDataEditExtend ('" & utils.getMEditPath() & "', '" & iName & "');return false;""  title=""" & utils.getRes("pub_res", "gsClickEdit") & """>"
                                WEShowCaption = WEShowCaption & "<img src=""../images/vote.gif"" border=""0"" WIDTH=""16"" HEIGHT=""16""></a>"
                                ' A non-numeric max length stops the whole page, because the K
                                ' conversion below needs a number.
                                If Not IsNumeric(iMaxlength) Then
                                    HttpContext.Current.Response.Write("<br>Please set the control " & iName & " max.")
                                    HttpContext.Current.Response.End()
                                End If
                                ' Examples: 2047 becomes (2047+1)\1024 = 2, giving "2K"; 1535
                                ' becomes 1536\1024 = 1, giving "1K"; 1023 stays "1023".
                                If CLng(iMaxlength) >= 1024 Then '转换成K
                                    iMaxlength = (CLng(iMaxlength) + 1) \ 1024
                                    iMaxlength = iMaxlength & "K"
                                End If
                                WEShowCaption = WEShowCaption & "&nbsp;&nbsp;&nbsp;&nbsp;<a href=""#"" align=center id=" & iName & "A name=" & iName & "A onclick=""ExtendMEdit" & iName & "();return false;"" title=""" & utils.getRes("pub_res", "gsMore") & """>&gt;&gt;</a>&nbsp;&nbsp;&nbsp;&nbsp;"
                                ' The tooltip shows the localized length-limit text followed by
                                ' the possibly K-suffixed maximum.
                                sReturnval = sReturnval & " title=""" & utils.getRes("pub_res", "gs_Length_LT") & iMaxlength & """ "
                            End If
                        Case Else
                    End Select
            End Select
        Else
            ' A read-only multi-line field still gets an expand link, which calls the ReadOnly
            ' variant of its script function.
            If sEditStyle = "MEDIT" Or sEditStyle = "MEDIT2" Then
                WEShowCaption = WEShowCaption & "<br><a href=""#"" align=center id=" & iName & "ReadOnlyA name=" & iName & "ReadOnlyA onclick=""ExtendMEdit" & iName & "ReadOnly();return false;"" title=""" & utils.getRes("pub_res", "gsMore") & """>&gt;&gt;</a>&nbsp;&nbsp;&nbsp;&nbsp;"
            End If
        End If

        sReturnval = sReturnval & ">" & sLabel
        sReturnval = sReturnval & sColonTip
        ' Only fields that take input and may not be empty are marked as required; other fields
        ' get two non-breaking spaces instead.
        If bCanInput And Not bCanEmpty Then
            sReturnval = sReturnval & "<font color=red>*</font>"
        Else
            sReturnval = sReturnval & "&nbsp;&nbsp;"
        End If

        ' The label comes first, followed by any links that were collected in the accumulator.
        sReturnval = sReturnval & "</label>" & WEShowCaption

        WEShowCaption = sReturnval
    End Function

End Class
