' Backs an ASP.NET page that adds, edits or deletes one entry of a coded lookup list, keyed by the
' infocode and infovalue query values. Each entry lives in two tables: a row in sys_infolist and a
' row in sys_resource holding one display text per enabled language. Page_Load reads the
' sys_infocfg settings for the code, then runs the add, edit or delete branch chosen by the action
' and upd values. Every successful change refreshes the utils cache for the code and redirects to
' info_list.aspx. Otherwise getResource builds the per-language input rows into sHtml.
Imports seldenix.common
Imports System.Data.OleDb


Public Class info_edit
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    '该调用是 Web Form Designer 所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意: 以下占位符声明是 Web Form Designer 所必需的。
        '不要删除或移动它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Untyped fields, so each is Object, shared between Page_Load and getResource; concatenated
    ''' strings such as DBword start from Nothing, which concatenates as empty.
    ''' </summary>
    Protected Sql_Query_code, ORstCode, tmpValue, tmpCode, AutoNum, AutoValue, tmpNum, bHas, sLast, Sql_Insert, sInfoVL, DBword, sValue, sMTime, CuTime, Sql_Insert_infolist, Sql_Query, Sql_Query_infolist
    Protected InfoCD, InfoVL, Sact, aFlag, ssMsg, insMsg, strSql_cfg, ORstCfg, sCanvalid, sMemo, sDelchecksql1, sDelchecksql2, sDelchecksql3, sDelchecksql4, sDelchecksql5
    Protected resCD, strSql3, ObjRst3, MainCateDesc, sMsg, sHtml, aCValue, isVL, sSort
    ''' <summary>
    ''' Written unchanged into the canedit column on both insert and edit.
    ''' </summary>
    Protected sCanEdit As String = "Y"

    ''' <summary>
    ''' Only read from the form for PROJPHASE, where it ends up in the infodesc column.
    ''' </summary>
    Protected sOrgStand_bugs_killrate

    ''' <summary>
    ''' Header, login and "sys_cate" permission checks run first, before any query string is read or
    ''' any SQL is run.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call utils.WriteAspHeader()
        Call utils.LoginCheck()
        Call utils.NoPermEnd("", "sys_cate")

        InfoCD = Request.QueryString("infocode")
        InfoVL = Request.QueryString("infovalue")
        Sact = Request.QueryString("action")
        aFlag = Request.QueryString("upd")

        ' The trailing & "" on each column below turns a DBNull into an empty string, so later
        ' checks such as sCanvalid = "Y" and AParam(i) <> "" can compare plain strings.
        strSql_cfg = "select canvalid,delchecksql1,delchecksql2,delchecksql3,delchecksql4,delchecksql5 from sys_infocfg where infocode=" & utils.SqlEncodeUnicode(InfoCD) & ""
        Call db.OpenDbRst("", strSql_cfg, ORstCfg, True)
        sCanvalid = ORstCfg("canvalid").value & ""
        sDelchecksql1 = ORstCfg("delchecksql1").value & ""
        sDelchecksql2 = ORstCfg("delchecksql2").value & ""
        sDelchecksql3 = ORstCfg("delchecksql3").value & ""
        sDelchecksql4 = ORstCfg("delchecksql4").value & ""
        sDelchecksql5 = ORstCfg("delchecksql5").value & ""

        ' The caption key is the code plus "_name", e.g. PROJPHASE gives PROJPHASE_name in the
        ' cateman_res group.
        resCD = InfoCD & "_name"
        MainCateDesc = utils.getRes("cateman_res", resCD)

        sSort = Request.Form("sort_id")

        ' A checked HTML checkbox posts "on", and an unchecked one posts nothing, so any other
        ' value means N.
        If Request.Form("isvalid") = "on" Then isVL = "Y" Else isVL = "N"
        sMemo = Request.Form("memo")

        If InfoCD = "PROJPHASE" Then
            sOrgStand_bugs_killrate = Request.Form("orgStand_bugs_killrate")
        End If

        ' Only a posted form with upd=1 inserts; a plain add request just falls through to render
        ' the empty form.
        If Sact = "add" And aFlag = "1" Then
            Sql_Query_code = "select infocode, infovalue from sys_infolist where infocode=" & utils.SqlEncodeUnicode(InfoCD) & " "
            Call db.OpenDbRst("", Sql_Query_code, ORstCode, True)
            ' Finds the highest numeric suffix after the code among existing values, e.g.
            ' PROJPHASE1 and PROJPHASE3 give suffixes 1 and 3, so tmpNum ends at 4. Values whose
            ' tail is not numeric are ignored.
            While Not ORstCode.eof
                tmpCode = ORstCode("infocode").value.ToString()
                tmpValue = ORstCode("infovalue").value.ToString()
                If InStr(tmpValue, tmpCode) > 0 Then
                    ' Takes the characters after the code's length from the end, which is the
                    ' suffix when the code is the value's prefix.
                    sLast = Microsoft.VisualBasic.Right(tmpValue, Len(tmpValue) - Len(tmpCode))
                    If IsNumeric(sLast) Then
                        bHas = 1
                        AutoNum = CInt(sLast) + 1
                        If AutoNum > tmpNum Then
                            tmpNum = AutoNum
                        End If
                    End If
                End If
                ORstCode.movenext()
            End While
            ' Without any numeric value, the first entry becomes the code plus "1", e.g.
            ' PROJPHASE1.
            If bHas = 1 Then
                AutoValue = tmpCode & CType(tmpNum, String)
            Else
                AutoValue = InfoCD & "1"
            End If

            Sql_Insert = "insert into sys_resource("
            ' Only languages whose third item is "Y" get columns. Item 0 is both the text column
            ' name and the form field suffix after "new_".
            For Each aCValue In utils.getCollList("LANGUAGE", "")
                If aCValue(2) = "Y" Then
                    DBword = DBword & aCValue(0) & ","
                    sValue = sValue & "" & utils.SqlEncodeUnicode(Request.Form("new_" & aCValue(0))) & ","
                    sMTime = sMTime & "md_" & aCValue(0) & ","
                    CuTime = CuTime & "" & utils.SDateTimeEnc(Now()) & ","
                End If
            Next
            ' Drops the trailing comma and strips "res_" from the timestamp column names. This
            ' needs at least one enabled language, since with none Left gets a negative length.
            sMTime = Replace(Microsoft.VisualBasic.Left(sMTime, Len(sMTime) - 1), "res_", "")
            CuTime = Microsoft.VisualBasic.Left(CuTime, Len(CuTime) - 1)

            Sql_Insert = Sql_Insert & "resgroup,rescode,"
            Sql_Insert = Sql_Insert & DBword & sMTime & ") values("
            ' The resource row is keyed by group infolist_res and the code joined to the new value
            ' with "_", the same key that edit and delete use.
            Sql_Insert = Sql_Insert & "'infolist_res'," & utils.SqlEncode(InfoCD & "_" & AutoValue) & ","
            Sql_Insert = Sql_Insert & sValue & CuTime & ")"

            ' For PROJPHASE both numbers are stored times 100, e.g. 0.85 is saved as 85; Val turns
            ' an empty or non-numeric input into 0.
            If InfoCD = "PROJPHASE" Then
                sMemo = Val(sMemo & "") * 100
                sOrgStand_bugs_killrate = Val(sOrgStand_bugs_killrate & "") * 100
            End If

            Sql_Insert_infolist = "insert into sys_infolist(gguid,infocode,infovalue,infodesc,infosort,isvalid,btime,managedesc,canedit) "
            ' infosort goes through Val, so an empty or non-numeric sort gives 0. The row also
            ' gets a fresh gguid and the current time as btime.
            Sql_Insert_infolist = Sql_Insert_infolist & "values('" & utils.GetGGUID() & "'," & utils.SqlEncodeUnicode(InfoCD) & "," & utils.SqlEncodeUnicode(AutoValue) & "," & utils.SqlEncodeUnicode(sOrgStand_bugs_killrate) & "," & Val(sSort & "") & ",'" & isVL & "'," & utils.SDateTimeEnc(Now()) & "," & utils.SqlEncodeUnicode(sMemo) & ",'" & sCanEdit & "')"

            Response.Write(Sql_Insert_infolist)

            Sql_Query = "select count(rescode) from sys_resource where resgroup='infolist_res' and rescode=" & utils.SqlEncode(InfoCD & "_" & Request.Form("infovalue_code")) & " "
            Sql_Query_infolist = "select count(infovalue) from sys_infolist where infocode=" & utils.SqlEncodeUnicode(InfoCD) & " and infovalue=" & utils.SqlEncodeUnicode(Request.Form("infovalue_code")) & " "
            ' If either count finds a match, only insMsg is set and nothing is written; otherwise
            ' both inserts run, the cache is reset and the page redirects.
            If db.getSQLCount2("", Sql_Query_infolist) > 0 Or db.getSQLCount2("", Sql_Query) > 0 Then
                insMsg = utils.getRes("pub_res", "gsDataBaseError")
            Else
                Call db.ExecuteSQL("", Sql_Insert_infolist)
                Call db.ExecuteSQL("", Sql_Insert)
                Call utils.resetCollInfo(InfoCD)
                Response.Redirect("info_list.aspx?infocode=" & InfoCD & "")
            End If
        End If

        If Sact = "edit" And aFlag = "1" Then
            ' These locals shadow the class fields of the same names, so the SET lists are built
            ' from empty strings.
            Dim DBword, sMTime, sUpdate, strSql3
            sUpdate = "UPDATE sys_resource set "
            For Each aCValue In utils.getCollList("LANGUAGE", "")
                If aCValue(2) = "Y" Then
                    ' Builds col=value pairs for each enabled language, with a matching md_
                    ' timestamp pair for each.
                    DBword = DBword & aCValue(0) & "=" & utils.SqlEncodeUnicode(Request.Form("new_" & aCValue(0))) & ","
                    sMTime = sMTime & "md_" & aCValue(0) & "=" & utils.SDateTimeEnc(Now()) & ","
                End If
            Next
            sMTime = Replace(Microsoft.VisualBasic.Left(sMTime, Len(sMTime) - 1), "res_", "")
            sUpdate = sUpdate & DBword & sMTime
            sUpdate = sUpdate & " where resgroup='infolist_res' and rescode=" & utils.SqlEncode(InfoCD & "_" & InfoVL)

            strSql3 = "UPDATE sys_infolist set infosort=" & Val(sSort & "") & ","

            ' isvalid, canedit and managedesc, plus infodesc for PROJPHASE, are only updated when
            ' the config's canvalid is Y. Sort and mtime are always updated.
            If sCanvalid = "Y" Then
                strSql3 = strSql3 & "isvalid='" & isVL & "',"

                If InfoCD = "PROJPHASE" Then
                    sMemo = Val(sMemo & "") * 100
                    sOrgStand_bugs_killrate = Val(sOrgStand_bugs_killrate & "") * 100
                End If

                strSql3 = strSql3 & "canedit='" & sCanEdit & "',"
                strSql3 = strSql3 & "managedesc=" & utils.SqlEncodeUnicode(sMemo) & ","

                If InfoCD = "PROJPHASE" Then
                    strSql3 = strSql3 & "infodesc=" & utils.SqlEncodeUnicode(sOrgStand_bugs_killrate) & ","
                End If

            End If

            strSql3 = strSql3 & "mtime=" & utils.SDateTimeEnc(Now()) & " "
            strSql3 = strSql3 & "where infocode=" & utils.SqlEncodeUnicode(InfoCD) & " and infovalue=" & utils.SqlEncodeUnicode(InfoVL) & ""

            ' Both updates match by code and value, so an unknown value changes zero rows without
            ' an error.
            Call db.ExecuteSQL("", strSql3)
            Call db.ExecuteSQL("", sUpdate)

            Call utils.resetCollInfo(InfoCD)

            Response.Redirect("info_list.aspx?infocode=" & InfoCD & "")
        End If

        If Sact = "delete" Then
            ' Each delchecksqlN setting is pipe-separated: a SQL template, then a resource group
            ' and key naming what references the entry.
            Dim sDeleteres, sDeleteinfo, nCount, AParam, i, ObjTData, sTn, sFn
            sDeleteres = "DELETE from sys_resource where resgroup='infolist_res' and rescode=" & utils.SqlEncode(InfoCD & "_" & InfoVL)
            sDeleteinfo = "DELETE from sys_infolist where infocode=" & utils.SqlEncodeUnicode(InfoCD) & " and infovalue=" & utils.SqlEncodeUnicode(InfoVL) & ""

            AParam = New Object() {sDelchecksql1, sDelchecksql2, sDelchecksql3, sDelchecksql4, sDelchecksql5}
            For i = 0 To UBound(AParam)
                If AParam(i) <> "" Then
                    ObjTData = Split(AParam(i), "|")
                    sTn = ObjTData(1)
                    sFn = ObjTData(2)
                    ' The encoded value is put into the template, and the query's count tells how
                    ' many rows still reference the entry.
                    nCount = db.getSQLCount2("", utils.SFormat1(ObjTData(0), utils.SqlEncodeUnicode(InfoVL)))
                    If nCount > 0 Then
                        ' The first check with references stops the loop and builds a message with
                        ' the count, the referencing item's caption and the entry's display text.
                        ssMsg = SFormat3(utils.getRes("sysconfig_res", "NO_Cite_Info_delete"), nCount, utils.getRes(Trim(sTn), Trim(sFn)), utils.getCollInfo(InfoCD, InfoVL, ""))
                        Exit For
                    End If
                End If
            Next

            ' The delete runs only when no check found references; otherwise ssMsg stays set and
            ' the page renders.
            If ssMsg & "" = "" Then
                Call db.ExecuteSQL("", sDeleteinfo)
                Call db.ExecuteSQL("", sDeleteres)
                Call utils.resetCollInfo(InfoCD)
                Response.Redirect("info_list.aspx?infocode=" & InfoCD & "")
            End If
        End If

        ' Reached only when no redirect happened, for a first display, a failed add or a blocked
        ' delete.
        sHtml = getResource()
    End Sub

    ''' <summary>
    ''' Builds one table row per enabled language: an empty input for add, or the stored text for
    ''' edit, read with one query per language. Any other action gets label cells only.
    ''' </summary>
    Function getResource()
        Dim spp, ORst, SqlStr
        spp = vbcrlf
        For Each aCValue In utils.getCollList("LANGUAGE", "")
            If aCValue(2) = "Y" Then
                spp = spp & "<tr>" & vbcrlf
                spp = spp & "<td align=""right"">" & utils.getCollInfo("LANGUAGE", aCValue(0), "") & utils.getRes("pub_res", "gsColonTip ") & "<font color=""#ff0000"">*</font></td>" & vbcrlf
                spp = spp & "<td align=""left"">" & vbcrlf
                If Sact = "add" Then
                    spp = spp & "<input type=""text"" maxlength=""200"" class=""input"" name=""new_" & aCValue(0) & """ id=""new_" & aCValue(0) & """ style=""HEIGHT: 22px; WIDTH: 300px"">" & vbcrlf
                ElseIf Sact = "edit" Then
                    SqlStr = "select " & aCValue(0) & " as Memo from sys_resource where resgroup='infolist_res' and rescode=" & utils.SqlEncode(InfoCD & "_" & InfoVL) & ""
                    Call db.OpenDbRst("", SqlStr, ORst, True)
                    If Not ORst.Eof Then
                        spp = spp & "<input type=""text"" maxlength=""200"" class=""input"" value=""" & utils.SInputEnc(ORst("Memo").value.ToString()) & """ name=""new_" & aCValue(0) & """ id=""new_" & aCValue(0) & """ style=""HEIGHT: 22px; WIDTH: 300px"" onfocus=""select();"">" & vbcrlf
                    Else
                        ' A missing resource row leaves that input out and sets sMsg.
                        sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                    End If
                End If
                spp = spp & "</td>" & vbcrlf
                spp = spp & "</tr>" & vbcrlf
            End If
        Next
        getResource = spp
    End Function

    ''' <summary>
    ''' Packs three values into a zero-based array so utils.SFormat can fill the template, here the
    ''' delete-blocked message.
    ''' </summary>
    Function SFormat3(str, var1, var2, var3)
        Dim vars(2)
        Dim ssOut
        ssOut = str
        vars(0) = var1
        vars(1) = var2
        vars(2) = var3
        SFormat3 = utils.SFormat(ssOut, vars)
    End Function
End Class
