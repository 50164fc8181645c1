' Adds, edits or deletes one child entry of a category tree, keeping a row in sys_catetree and a
' matching multilingual label row in sys_resource in step. Page_Load reads gp, catecode, action,
' upd and rescode from the query string. When upd is 1 on add or edit, it builds SQL for both
' tables from the posted form, rejects a composed key that another row already uses, writes both
' tables, resets the tree list and redirects to province_list.aspx. Delete needs no upd flag. A
' request that does not redirect ends by building the per-language input rows through getResource.
Imports seldenix.common
Imports seldenix.common.utils

Public Class province_edit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The fields are Protected and untyped, so the page markup can read values set during load,
    ''' such as sHtml, insMsg and sMsg.
    ''' </summary>
    Protected Sql_Query_code, ORstCode
    Protected tmpValue
    Protected tmpCode
    Protected AutoNum, AutoValue, tmpNum, bHas, sLast
    Protected Sql_Insert
    Protected sInfoVL, DBword, sValue, sMTime, CuTime
    Protected Sql_Insert_catetree, Sql_Query, Sql_Query_catetree
    Protected InfoCD, InfoVL, Sact, aFlag, ssMsg, insMsg
    Protected strSql_cfg, ORstCfg, sCanvalid, sDelchecksql1, sDelchecksql2, sDelchecksql3, sDelchecksql4, sDelchecksql5
    Protected resCD, strSql3, ObjRst3
    Protected MainCateDesc, sMsg, sHtml, aCValue, isVL, sSort, InfoST, Infocode, rsCode
    Protected sGP
#Region " Web 窗体设计器生成的代码 "
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '如果使用设计器，则不要删除下一行。
        InitializeComponent()
    End Sub
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sUpdTime, sUpdSet, sUpdRes, sUpdCate, sDelRes, sDelCate

        utils.WriteAspHeader()
        utils.LoginCheck()
        utils.NoPermEnd("", "sys_cate")
        sGP = Request.QueryString("gp")
        InfoCD = Request.QueryString("catecode")
        Sact = Request.QueryString("action")
        aFlag = Request.QueryString("upd")
        rsCode = Request.QueryString("rescode")
        ' The parent description key is the parent code plus "_name", so catecode "cn" looks up
        ' "cn_name" in the cateman_res group.
        resCD = InfoCD & "_name"
        MainCateDesc = utils.getRes("cateman_res", resCD)
        sSort = Request.Form("sort_id")
        ' A ticked checkbox posts "on". An unticked one posts nothing, so it stores "N".
        If Request.Form("isvalid") = "on" Then
            isVL = "Y"
        Else
            isVL = "N"
        End If

        If (Sact = "add") And (aFlag = "1") Then
            Sql_Insert = "insert into sys_resource("
            ' For each language whose third element is "Y", the first element is the column name.
            ' Four comma lists grow in step: the column names, the encoded values posted as
            ' new_<column>, the md_<column> time columns, and one current timestamp per language.
            For Each aCValue In utils.getCollList("LANGUAGE", "")
                If aCValue(2) = "Y" Then
                    DBword = DBword & aCValue(0) & ","
                    sValue = sValue & "" & SqlEncodeUnicode(Request.Form("new_" & aCValue(0))) & ","
                    sMTime = sMTime & "md_" & aCValue(0) & ","
                    CuTime = CuTime & "" & SDateTimeEnc(Now) & ","
                End If
            Next
            ' The trailing comma is cut and "res_" is removed from the time column names, so a
            ' column "res_en" gives "md_res_en" and then "md_en".
            sMTime = Replace(Left(sMTime, Len(sMTime) - 1), "res_", "")
            CuTime = Left(CuTime, Len(CuTime) - 1)
            Sql_Insert = Sql_Insert & "resgroup,rescode,"
            Sql_Insert = Sql_Insert & DBword & sMTime & ") values("
            ' The key has the form gp_parent_child. For example, gp "area", catecode "cn" and a
            ' posted "bj" give "area_cn_bj", and this key is the rescode in both tables.
            Sql_Insert = Sql_Insert & "'catetree_res'," & SqlEncode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & ","
            Sql_Insert = Sql_Insert & sValue & CuTime & ")"

            Sql_Insert_catetree = "insert into sys_catetree(cgroup,cateparent,catecode,rescode,sortid,isvalid,btime,mtime) "
            ' Val reads the leading number of sort_id, so "12abc" gives 12 and non-numeric text
            ' gives 0. btime and mtime both get the current time.
            Sql_Insert_catetree = Sql_Insert_catetree & "values(" & SqlEncodeUnicode(sGP) & "," & SqlEncodeUnicode(InfoCD) & "," & SqlEncodeUnicode(Request.Form("catecode")) & "," & SqlEncodeUnicode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & "," & CLng(Val(sSort & "")) & ",'" & isVL & "'," & SDateTimeEnc(Now) & "," & SDateTimeEnc(Now) & ")"

            Sql_Query = "select count(rescode) from sys_resource where resgroup='catetree_res' and rescode=" & SqlEncode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & " "
            Sql_Query_catetree = "select count(catecode) from sys_catetree where rescode=" & SqlEncodeUnicode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & ""

            ' If either table already holds the key, the page only shows the database error
            ' message and writes nothing. VB's Or evaluates both counts.
            If db.getSQLCount2("", Sql_Query_catetree) > 0 Or db.getSQLCount2("", Sql_Query) > 0 Then
                insMsg = utils.getRes("pub_res", "gsDataBaseError")
            Else
                db.ExecuteSQL("", Sql_Insert_catetree)
                db.ExecuteSQL("", Sql_Insert)
                ' The tree list for this group and parent is reset with the new child code, and
                ' then Redirect ends the request.
                utils.ResetCateTreeList(sGP, InfoCD, Request.Form("catecode"))
                Response.Redirect("province_list.aspx?gp=" & sGP & "&catecode=" & InfoCD & "")
            End If

        End If
        If (Sact = "edit") And (aFlag = "1") Then
            ' The row to change is found by the rescode from the query string. Its labels and
            ' times are rewritten, and its key is replaced by the one built from the posted
            ' catecode, so changing the code re-keys both rows.
            sUpdRes = "UPDATE sys_resource set "
            For Each aCValue In utils.getCollList("LANGUAGE", "")
                If aCValue(2) = "Y" Then
                    sUpdSet = sUpdSet & aCValue(0) & "=" & SqlEncodeUnicode(Request.Form("new_" & aCValue(0))) & ","
                    sUpdTime = sUpdTime & "md_" & aCValue(0) & "=" & SDateTimeEnc(Now) & ","
                End If
            Next
            ' This strips "res_" in the same way as the add branch, so the time column names match
            ' there.
            sUpdTime = Replace(Left(sUpdTime, Len(sUpdTime) - 1), "res_", "")
            sUpdRes = sUpdRes & sUpdSet & sUpdTime
            sUpdRes = sUpdRes & ", rescode=" & SqlEncode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & ""
            sUpdRes = sUpdRes & " where resgroup='catetree_res' and rescode=" & SqlEncode(rsCode) & ""
            sUpdCate = "UPDATE sys_catetree set sortid=" & CLng(Val(sSort & "")) & ","
            sUpdCate = sUpdCate & "isvalid='" & isVL & "', catecode=" & SqlEncodeUnicode(Request.Form("catecode")) & ", "
            sUpdCate = sUpdCate & " rescode=" & SqlEncodeUnicode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & ", mtime=" & SDateTimeEnc(Now) & " "
            sUpdCate = sUpdCate & "where rescode=" & SqlEncodeUnicode(rsCode) & ""
            ' As on add, a new key that another entry already holds leaves both tables untouched
            ' and shows the database error message; the entry's own old key does not count.
            Sql_Query = "select count(rescode) from sys_resource where resgroup='catetree_res' and rescode=" & SqlEncode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & " and rescode<>" & SqlEncode(rsCode) & " "
            Sql_Query_catetree = "select count(catecode) from sys_catetree where rescode=" & SqlEncodeUnicode(sGP & "_" & InfoCD & "_" & Request.Form("catecode")) & " and rescode<>" & SqlEncodeUnicode(rsCode) & ""
            If db.getSQLCount2("", Sql_Query_catetree) > 0 Or db.getSQLCount2("", Sql_Query) > 0 Then
                insMsg = utils.getRes("pub_res", "gsDataBaseError")
            Else
                db.ExecuteSQL("", sUpdCate)
                db.ExecuteSQL("", sUpdRes)
                utils.ResetCateTreeList(sGP, InfoCD, Request.Form("catecode"))
                Response.Redirect("province_list.aspx?gp=" & sGP & "&catecode=" & InfoCD & "")
            End If
        End If

        If Sact = "delete" Then
            ' Delete removes both rows by the rescode from the query string, whatever the upd flag
            ' is.
            sDelRes = "DELETE from sys_resource where resgroup='catetree_res' and rescode=" & SqlEncode(rsCode) & ""
            sDelCate = "DELETE from sys_catetree where rescode=" & SqlEncodeUnicode(rsCode) & ""
            If ssMsg & "" = "" Then
                db.ExecuteSQL("", sDelCate)
                db.ExecuteSQL("", sDelRes)
                ' The child code for the reset is recovered by stripping the "gp_parent_" prefix,
                ' so "area_cn_bj" with gp "area" and parent "cn" gives "bj".
                utils.ResetCateTreeList(sGP, InfoCD, Replace(rsCode, sGP & "_" & InfoCD & "_", ""))
                Response.Redirect("province_list.aspx?gp=" & sGP & "&catecode=" & InfoCD & "")
            End If
        End If

        ' This also runs after a failed clash check, so the form is shown again next to insMsg.
        sHtml = getResource()
    End Sub

    ''' <summary>
    ''' Builds one table row per active language: a label from the LANGUAGE collection, a colon tip
    ''' and a red asterisk. The input is named new_&lt;column&gt;, matching the names Page_Load
    ''' reads. On add the box is empty. On edit, each language runs its own query that selects that
    ''' column as Memo, and the value is encoded with SInputEnc. If no row is found, sMsg is set and
    ''' the cell stays empty. Any other action leaves the cell empty.
    ''' </summary>
    Function getResource()
        Dim sHtml, dbrs_eidt, sSql
        sHtml = vbCrLf
        For Each aCValue In utils.getCollList("LANGUAGE", "")
            If aCValue(2) = "Y" Then
                sHtml = sHtml & "<tr>" & vbCrLf
                sHtml = sHtml & "<td align=""right"">" & utils.getCollInfo("LANGUAGE", aCValue(0), "") & utils.getRes("pub_res", "gsColonTip ") & "<font color=""#ff0000"">*</font></td>" & vbCrLf
                sHtml = sHtml & "<td align=""left"">" & vbCrLf
                If Sact = "add" Then
                    sHtml = sHtml & "<input type=""text"" maxlength=""400"" class=""input"" name=""new_" & aCValue(0) & """ id=""new_" & aCValue(0) & """ style=""HEIGHT: 22px; WIDTH: 300px"">" & vbCrLf
                ElseIf Sact = "edit" Then
                    sSql = "select " & aCValue(0) & " as Memo from sys_resource where resgroup='catetree_res' and rescode=" & SqlEncode(rsCode) & ""
                    db.OpenDbRst("", sSql, dbrs_eidt, True)
                    If Not dbrs_eidt.Eof Then
                        sHtml = sHtml & "<input type=""text"" maxlength=""400"" class=""input"" value=""" & utils.SInputEnc(dbrs_eidt("Memo").value.ToString) & """ name=""new_" & aCValue(0) & """ id=""new_" & aCValue(0) & """ style=""HEIGHT: 22px; WIDTH: 300px"" onfocus=""select();"">" & vbCrLf
                    Else
                        sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                    End If
                End If
                sHtml = sHtml & "</td>" & vbCrLf
                sHtml = sHtml & "</tr>" & vbCrLf
            End If
        Next

        getResource = sHtml
    End Function

    ''' <summary>
    ''' Passes its three arguments to utils.SFormat and returns that result.
    ''' </summary>
    Function SFormat3(ByVal str, ByVal var1, ByVal var2, ByVal var3)
        Dim sHtml
        sHtml = str
        SFormat3 = utils.SFormat(sHtml, var1, var2, var3)
    End Function
End Class
