' Builds HTML form fields for an edit page from a control array, whose slots hold the field code,
' input type, style, value and editability flags. WEShowInput reads the currency symbol and its
' position from config and places the symbol either beside the input or inside a read-only value.
' After building its markup it calls WEBuildCheckScript for the same control. The select helpers
' pass a single or multi flag to one shared routine.
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Microsoft.VisualBasic
Imports seldenix.common.utils
Partial Class EditPage
    Inherits System.Web.UI.Page

    Function WEShowInput(ByRef aControl)
        Dim lsTableName
        Dim lsCode
        Dim lsHiddenCode
        Dim lsInputType
        Dim lbCanInput
        Dim lsValue
        Dim lsValue2
        Dim lsTag
        Dim lsStyle
        Dim lsMoneyPosition
        Dim lsMoney
        Dim lsOutput

        lsCode = aControl(0)
        lsTableName = aControl(6)
        lsValue = aControl(giWEValue)
        lbCanInput = aControl(giWECanInput)
        lsStyle = aControl(8)

        lsInputType = UCase(aControl(3))

        lsValue2 = UCase(aControl(giWEValue2) & "")
        lsTag = UCase(aControl(giWETag) & "")

        lsHiddenCode = lsCode
        lsMoneyPosition = UCase(getConfigInfo("sys_moneyposition"))
        lsMoney = getConfigInfo("sys_money")

        lsOutput = ""
        
        ' A read-only field posts its raw value through a hidden input under the original code, so
        ' the visible box is renamed with a "ReadOnly" suffix to avoid a duplicate id and name.
        If Not lbCanInput Then
            lsOutput = "<input type=hidden id=""" & lsHiddenCode & """ name=""" & lsHiddenCode & """ value=""" & SInputEnc(lsValue) & """>"
            lsCode = lsCode & "ReadOnly"
        End If

        ' For editable money fields, the symbol is plain text outside the box: before it here, or
        ' after it further down.
        If (lbCanInput And lsInputType = "MONEY") And (lsMoneyPosition = "BEFORE") Then 
			lsOutput = lsOutput & lsMoney
        End If

        lsOutput = lsOutput & "<input id=""" & lsCode & """ name=""" & lsCode & """"

        If lbCanInput Then
            lsOutput = lsOutput & " class=""input"""
        Else
            lsOutput = lsOutput & " class=""read"" readonly"
        End If

        If lsInputType = "PASSWORD" Then lsOutput = lsOutput & " type=password"

        ' When gbWEAddUDF is set, a field with no style gets a fixed width.
        If gbWEAddUDF And lsStyle = "" Then lsStyle = "width:120px"

        If lsStyle <> "" Then lsOutput = lsOutput & " style=""" & lsStyle & """"

        ' Editable fields show the raw value; read-only money puts the formatted number and the
        ' symbol inside the value.
        If lbCanInput Then
            lsOutput = lsOutput & " value=""" & SInputEnc(lsValue) & """>"
        Else If (lsInputType = "MONEY") And (lsMoneyPosition = "BEFORE") Then 
            lsOutput = lsOutput & " value=""" & SInputEnc(lsMoney & FmtNumber(lsValue)) & """>"
        Else If (lsInputType = "MONEY") And (Not (lsMoneyPosition = "BEFORE")) Then
            lsOutput = lsOutput & " value=""" & SInputEnc(FmtNumber(lsValue) & lsMoney) & """>"
        Else If ((lsInputType = "NUMBER") Or (lsInputType = "DOUBLE")) And Not (lsValue2 = "Y") And (lsTag = "Y") Then 
            lsOutput = lsOutput & " value=""" & SInputEnc(FmtNumber(lsValue) & "%") & """>"
        Else
            lsOutput = lsOutput & " value=""" & SInputEnc(lsValue) & """>"
        End If

        If lbCanInput And (lsInputType = "MONEY") Then
            If lsMoneyPosition <> "BEFORE" Then
                lsOutput = lsOutput & lsMoney
            End If
        Else If lbCanInput And ((lsInputType = "NUMBER") Or (lsInputType = "DOUBLE")) And Not (lsValue2 = "Y") And (lsTag = "Y") Then 
            lsOutput = lsOutput & "%"
        End If
        
        Call WEBuildCheckScript(aControl)
        
        WEShowInput = lsOutput
   End Function

   ''' <summary>
   ''' Single and multi selects differ only in the flag passed to WEShowSelectIsMulti.
   ''' </summary>
   Function WEShowSelect(ByRef aControl)
        WEShowSelect = WEShowSelectIsMulti(aControl, False)
   End Function

   Function WEShowMultiSelect(ByVal aControl as System.Object)
        WEShowMultiSelect = WEShowSelectIsMulti(aControl, True)
   End Function
End Class
