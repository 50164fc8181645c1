' Builds an HTML string with a hidden post form and two JavaScript functions that load a
' sub-category tree. The caller puts it on a page and calls LoadSubCateTree plus the suffix. That
' function reads a field's current value from a named form and passes it, with values fixed at
' build time, to WESubmitSubCateForm plus the suffix. That function fills the hidden fields and
' posts them to sAction in the window or frame named sTarget.
Imports System.Configuration.ConfigurationSettings
Imports System.Web.mail
Imports System.Data.OleDb
Imports seldenix.common.easysite
Imports seldenix.base.easysiteShowTree.ShowTree
Imports seldenix.common.base64
Imports System.text
Imports System.Web.HttpUtility

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    Function WriteLoadSubCateTree(ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sCountryName, ByVal sProvinceNam, Optional ByVal sCateType = "")
        ' The value of sCountryName becomes a name suffix. For "country", the form is
        ' FrmLoadSubCateTreecountry and the functions are WESubmitSubCateFormcountry and
        ' LoadSubCateTreecountry, so each tree on a page gets separate names.
        Dim sb As Object = sCountryName
        Dim sShowString = "<FORM name=FrmLoadSubCateTree" & sb & " id=FrmLoadSubCateTree" & sb & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbNewLine
        ' The hidden fields start empty and are filled only just before submit.
        sShowString = sShowString & "<input type=hidden name=formname id=formname value=''>" & vbNewLine
        sShowString = sShowString & "<input type=hidden name=country id=country value=''>" & vbNewLine
        sShowString = sShowString & "<input type=hidden name=provincename id=provincename value=''>" & vbNewLine
        sShowString = sShowString & "<input type=hidden name=catetype id=catetype value=''>" & vbNewLine
        sShowString = sShowString & "</FORM>" & vbNewLine
        sShowString = sShowString & "<SCRIPT language=javascript>" & vbNewLine
        sShowString = sShowString & "function WESubmitSubCateForm" & sb & "(sFormName,sCountry,sProvinceNam,sCateType) {" & vbNewLine
        sShowString = sShowString & "try{" & vbNewLine
        sShowString = sShowString & vbTab & "FrmLoadSubCateTree" & sb & ".formname.value=sFormName;" & vbNewLine
        sShowString = sShowString & vbTab & "FrmLoadSubCateTree" & sb & ".country.value=sCountry;" & vbNewLine
        sShowString = sShowString & vbTab & "FrmLoadSubCateTree" & sb & ".provincename.value=sProvinceNam;" & vbNewLine
        sShowString = sShowString & vbTab & "FrmLoadSubCateTree" & sb & ".catetype.value=sCateType;" & vbNewLine
        sShowString = sShowString & vbTab & "FrmLoadSubCateTree" & sb & ".submit();" & vbNewLine
        sShowString = sShowString & "}" & vbNewLine
        ' Script errors are swallowed, so a missing form or field gives no post and no message.
        sShowString = sShowString & "catch(e){}" & vbNewLine
        sShowString = sShowString & "}" & vbNewLine
        '----加载分类树
        sShowString = sShowString & "function LoadSubCateTree" & sb & "(){" _
        & vbNewLine
        sShowString = sShowString & "try{" _
        & vbNewLine
        ' Only the country is read when the script runs. The form name, province and sCateType
        ' (empty by default) are written in as single-quoted literals.
        sShowString = sShowString & vbTab & "WESubmitSubCateForm" & sb & "('" & sFormName & "',document." & sFormName & "(""" & sCountryName & """).value,'" & sProvinceNam & "','" & sCateType & "');" _
& vbNewLine
        sShowString = sShowString & "}" _
        & vbNewLine
        sShowString = sShowString & "catch(e){}" _
        & vbNewLine
        sShowString = sShowString & "}" _
        & vbNewLine
        sShowString = sShowString & "</SCRIPT>" _
        & vbNewLine
        ' The markup is returned, not written to the response.
        WriteLoadSubCateTree = sShowString
    End Function
End Class
