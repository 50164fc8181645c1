' Builds the HTML for one code field from a control array: an editable input, plus a checkbox
' labelled from a resource in add mode, or a hidden input carrying the value followed by a
' read-only display box.
Partial Public Class EditPage
    Inherits System.Web.UI.Page

    Public Function WEShowCodeinput(ByRef aControl)
        Dim sTmp, sHead, sCan_Input, sTest, sClass, sValue, sValue2

        sHead = aControl(0)
        sCan_Input = aControl(giWECanInput)
        sClass = aControl(8)
        sValue = aControl(giWEValue)
        sValue2 = aControl(giWEValue2)

        sTmp = sHead
        sTest = ""

        ' The hidden input keeps the original id so the value still posts, and the visible box
        ' uses the suffixed id to avoid a clash; for example, "Code" becomes "CodeReadOnly".
        If Not sCan_Input Then
            sTest = "<input type=hidden id=""" & sTmp & """ name=""" & sTmp & """ value=""" & utils.SInputEnc(sValue) & """>"
            sHead = sHead & "ReadOnly"
        End If
        If sCan_Input Then
            sTest = sTest & WEShowInput(aControl)
            If gbWEAdd Then
                sTest = sTest & "<input type=""checkbox"" id=""chk_" & sHead & """ name=""chk_" & sHead & """ value=""Y"""
                ' The checkbox is checked unless the second value is exactly "N", so an empty
                ' value also checks it.
                If sValue2 <> "N" Then sTest = sTest & " checked"
                sTest = sTest & ">"
                sTest = sTest & "<label id=lbl_chk_" & sHead & " name=lbl_chk_" & sHead & " for=""chk_" & sHead & """>" & utils.getRes("ptest_res", "ptALL_AUTO_CD") & "</label>"
            End If
        Else
            sTest = sTest & "<input class=""read"" readonly id=""" & sHead & """ name=""" & sHead & """ value=""" & utils.SInputEnc(sValue) & """"
            ' In UDF add mode, a field with no style gets a default width.
            If gbWEAddUDF And sClass = "" Then sClass = "width:120px"
            If sClass <> "" Then sTest = sTest & " style=""" & sClass & """"
            sTest = sTest & ">"
        End If

        WEShowCodeinput = sTest

    End Function


End Class
