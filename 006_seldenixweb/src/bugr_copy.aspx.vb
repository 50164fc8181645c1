' Copies one bug report into new reports, one for each chosen combination of version, module and
' language. Without iscopy=Y posted, Page_Load resolves the project, checks the bugr_badmin
' permission, loads the source report and builds sHtml, a table of checkboxes for the project's
' active versions, modules and languages, with the source report's own values in red. When the
' form posts back with iscopy=Y, the same steps run first. Then it inserts a bugr row for each
' triple, copies every prm_files attachment of the source to each new row and sets sMsg to the
' running count. Results go into fields (sHtml, sMsg, sNoRecordMsg) and are not written to the
' response here.
Imports System.Web.UI

Public Class bugr_copy
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Guid of the source report, taken from the query string bguid or, failing that, the posted
    ''' bguid, so both a link and the posted form reach the same report.
    ''' </summary>
    Protected sBugrGuid As String
    ''' <summary>
    ''' These fields have no type, so they are Object. sVguid, sMguid and language hold the source
    ''' report's version, module and language and decide which checkbox label is shown in red.
    ''' </summary>
    Public msPGuid, msPName, sBugrcd, sVguid, sMguid, language, sState, sOwner
    Protected sNoRecordMsg As String
    Protected sMsg As String
    Protected strSql As String
    ''' <summary>
    ''' Recordset holding the source report's row. The copy loop reads its columns again for every
    ''' insert.
    ''' </summary>
    Protected objRst
    ''' <summary>
    ''' Only the exact posted value "Y" runs the copy; anything else, including a missing field,
    ''' builds the selection table.
    ''' </summary>
    Protected iscopy As String
    Protected sHtml As String = ""

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Holds the colour name "red" or "black" for a label, not a version.
        Dim version
        Response.Write(common.utils.WriteAspHeader())
        common.utils.LoginCheck()
        ' Appending "" turns a missing key into an empty string. The project falls back from
        ' pguid, to getLastPCd, to curpguid, and stops at the first non-empty value.
        msPGuid = Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            msPGuid = common.utils.getLastPCd()
        End If
        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid") & "")
        End If
        msPName = common.utils.getProjValue(msPGuid, "pname")
        ' Copying needs bugr_badmin on the resolved project, and only a report of that project is
        ' read.
        If Not common.utils.getPerm(msPGuid, "bugr_badmin") Then
            common.utils.NoPermEnd(msPGuid, "bugr_badmin")
        End If
        sBugrGuid = Request.QueryString("bguid") & ""
        If sBugrGuid = "" Then
            sBugrGuid = Request.Form("bguid") & ""
        End If

        ' Matching on both gguid and pguid means a report guid from another project finds no row
        ' and ends in the no-record message.
        strSql = "select * from bugr where gguid=" & common.utils.SqlEncode(sBugrGuid) & " and pguid=" & common.utils.SqlEncode(msPGuid)
        ' A non-zero return from OpenDbRst counts as failure: the page writes an error text and
        ' ends the response.
        If common.db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If

        If Not objRst.eof() Then

            sBugrcd = objRst("bugrcd").Value.ToString()
            sVguid = objRst("vguid").Value.ToString()
            sMguid = objRst("mguid").Value.ToString()
            language = objRst("testlanguage").Value.ToString()
            sState = objRst("state").Value.ToString()
            sOwner = objRst("assignto").Value.ToString()
            iscopy = Request.Form("iscopy") & ""

            If iscopy = "Y" Then
                ' Each of the three lists needs at least one checked box. The first empty one sets
                ' its message and leaves the method before any insert.
                If Request.Form("version") & "" = "" Then
                    sMsg = common.utils.getRes("bugr_res", "bugr_copy_version")
                    Exit Sub
                End If

                If Request.Form("module") & "" = "" Then
                    sMsg = common.utils.getRes("bugr_res", "bugr_copy_module")
                    Exit Sub
                End If

                If Request.Form("language") & "" = "" Then
                    sMsg = common.utils.getRes("bugr_res", "bugr_copy_language")
                    Exit Sub
                End If

                ' Checkboxes sharing a name post their values joined by commas, so each split
                ' gives one entry per checked box. For example, 2 versions, 3 modules and 1
                ' language give 6 new reports.
                Dim aVer = Split(Request.Form("version") & "", ",")
                Dim aMod = Split(Request.Form("module") & "", ",")
                Dim aLan = Split(Request.Form("language") & "", ",")

                Dim count As Long
                count = 0
                Dim findDate, willDate, attachfiles0
                ' An empty date becomes the bare SQL literal NULL; otherwise SDateTimeEnc's output
                ' goes into the statement as it is. Both values are worked out once and reused for
                ' every copy.
                findDate = objRst("finddate").Value.ToString()
                If (findDate & "") = "" Then
                    findDate = "NULL"
                Else
                    findDate = common.utils.SDateTimeEnc(findDate)
                End If
                willDate = objRst("willdate").Value.ToString()
                If (willDate & "") = "" Then
                    willDate = "NULL"
                Else
                    willDate = common.utils.SDateTimeEnc(willDate)
                End If
                attachfiles0 = objRst("attachfiles0").Value.ToString()
                If (attachfiles0 & "") = "" Then
                    attachfiles0 = "NULL"
                End If

                ' Versions form the outer loop and languages the inner one. count grows by one per
                ' insert across all three loops, so it numbers the copies in creation order.
                For Each sVer In aVer
                    For Each sMod In aMod
                        For Each sLan In aLan
                            Dim Aguid = common.utils.GetGGUID()
                            Dim bugrcd
                            ' A copy's code is the source code plus a suffix. Counts 0 to 25 give
                            ' the letters A to Z, and from 26 on a number is used. With source
                            ' code B12, count 0 gives B12A, count 2 gives B12C, count 26 gives
                            ' B121 and count 27 gives B122.
                            If count < 26 Then
                                bugrcd = Me.sBugrcd & Chr(65 + count)
                            Else
                                bugrcd = Me.sBugrcd & (count - 25)
                            End If
                            ' Adding count seconds to the current time gives each copy a
                            ' different, increasing timestamp. The same value is used for both
                            ' btime and mtime.
                            Dim btime = common.utils.SDateTimeEnc(DateAdd(DateInterval.Second, count, Now))

                            ' The new row gets a fresh guid and state N, the logged-in user as
                            ' uguid, and the loop's version, module and language. Its code is cut
                            ' to 50 characters by Left. All other columns come from the source
                            ' row.
                            strSql = "insert into bugr(gguid,state,attachfiles0,btime,mtime,bugrcd,pguid,chkrguid,custguid,uguid,bugrdesc,bugrtp,resolvetype,resolvedesc,bugroutline,vguid,mguid,priority,severity,projphase,testlanguage,reshow,hardenv,softenv,bugrcauseuser,finduser,finddate,willdate,assignto,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,weight)" _
                                & "values(" & common.utils.SqlEncode(Aguid) & "," & common.utils.SqlEncode("N") & "," & attachfiles0 & "," & btime & "," & btime & "," & common.utils.SqlEncodeUnicode(Left(bugrcd, 50)) & "," _
                                & common.utils.SqlEncode(objRst("pguid").Value.ToString()) & "," _
                                & common.utils.SqlEncode(objRst("chkrguid").Value.ToString()) & "," _
                                & common.utils.SqlEncode(objRst("custguid").Value.ToString()) & "," _
                                & common.utils.SqlEncode(common.utils.getLoginInfo("gguid")) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("bugrdesc").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("bugrtp").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("resolvetype").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("resolvedesc").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("bugroutline").Value.ToString()) & "," _
                                & common.utils.SqlEncode(sVer) & "," _
                                & common.utils.SqlEncode(sMod) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("priority").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("severity").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("projphase").Value.ToString()) & "," & common.utils.SqlEncodeUnicode(sLan) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("reshow").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("hardenv").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("softenv").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("bugrcauseuser").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("finduser").Value.ToString()) & "," & findDate & "," & willDate & "," _
                                & common.utils.SqlEncode(objRst("assignto").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf1").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf2").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf3").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf4").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf5").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf6").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf7").Value.ToString()) & "," _
                                & common.utils.SqlEncodeUnicode(objRst("udf8").Value.ToString()) & "," _
                                & objRst("weight").Value.ToString() & ")"
                            common.db.ExecuteSQL("", strSql)

                            ' The source report's attachments are found by rpttp BUGR and mainguid
                            ' equal to the source guid. This query runs again for each new report,
                            ' so every copy gets its own set.
                            strSql = "select gguid, rpttp, mainguid, filecaption, oriname, filename, filetp, filesize, btime, mtime " + _
                                    "from prm_files " + _
                                    "where rpttp=" & common.utils.SqlEncodeUnicode("BUGR") & " and mainguid=" & common.utils.SqlEncode(sBugrGuid) & " " + _
                                    "order by filecaption, btime"
                            Dim rs
                            Call common.db.OpenDbRst("", strSql, rs, False)
                            While Not rs.Eof
                                ' INSERT ... SELECT copies the stored file content inside the
                                ' database. Each copied file gets a new guid and points at the new
                                ' report through Aguid, while its captions, names and times stay
                                ' as in the original file.
                                strSql = "insert into prm_files(gguid,rpttp,mainguid,filecaption,oriname,filename,filetp,filesize,filecontent,btime,mtime)" & _
                                         "(select " & common.utils.SqlEncode(common.utils.GetGGUID()) & ",rpttp," & common.utils.SqlEncode(Aguid) & ",filecaption,oriname,filename,filetp,filesize,filecontent,btime,mtime " & _
                                         "from prm_files where gguid=" & common.utils.SqlEncode(rs("gguid").Value.ToString()) + ")"
                                common.db.ExecuteSQL("", strSql)
                                rs.MoveNext()
                            End While

                            ' sMsg is overwritten on each pass, so after the loops it is formatted
                            ' with the total number of copies.
                            count = count + 1
                            sMsg = common.utils.SFormat1(common.utils.getRes("bugr_res", "bugr_copy_success"), count)
                        Next
                    Next
                Next
            Else
                ' Sizes the table: since row i shows entry i of each list, a list with an active entry
                ' (flag Y, at index 3 for versions) needs a row for each of its entries.
                Dim aVer = common.utils.getPVerList(msPGuid)
                ' Counts the table rows needed for versions. It stays 0 unless at least one
                ' version is active.
                Dim s35 As Long
                s35 = 0

                If IsArray(aVer) Then
                    For Each aV In aVer
                        If IsArray(aV) Then
                            If aV(3) & "" = "Y" Then
                                ' UBound plus one counts every entry, inactive ones included,
                                ' because inactive entries still take a row and show as blank
                                ' cells.
                                s35 = UBound(aVer) + 1
                            End If
                        End If
                    Next
                End If
                ' Reverses a clone of the version list, so versions show in the opposite order to
                ' getPVerList while aVer keeps its order. For 5 entries, ii runs 0 to 1; a project
                ' without versions gives no pass.
                Dim vClone = aVer.clone()
                Dim ii
                ' Integer division limits the swaps to the first half. For 6 entries UBound is 5
                ' and ii runs 0 to 2, swapping 0 with 5, 1 with 4 and 2 with 3.
                For ii = 0 To (UBound(vClone) - 1) \ 2
                    Dim old = vClone(ii)
                    vClone(ii) = vClone(UBound(vClone) - ii)
                    vClone(UBound(vClone) - ii) = old
                Next
                ' In a module entry, index 0 is the level, 2 the guid, 4 the name and 6 the active
                ' flag.
                Dim aPMod = common.utils.getPModTree(msPGuid)
                Dim g3 As Long
                g3 = 0
                If IsArray(aPMod) Then
                    For Each aP In aPMod
                        If IsArray(aP) Then
                            If aP(6) & "" = "Y" Then
                                g3 = UBound(aPMod) + 1
                            End If
                        End If
                    Next
                End If
                ' The row count is the largest of the three counts.
                If s35 < g3 Then
                    s35 = g3
                End If

                ' In a language entry, index 0 is the value compared with the source's
                ' testlanguage and posted back, 1 the name and 2 the active flag.
                Dim aLang = common.utils.getCollList("prm_language", "")
                Dim s40 As Long
                s40 = 0
                If IsArray(aLang) Then
                    For Each aLa In aLang
                        If IsArray(aLa) Then
                            If aLa(2) & "" = "Y" Then
                                s40 = UBound(aLang) + 1
                            End If
                        End If
                    Next
                End If
                If s35 < s40 Then
                    s35 = s40
                End If
                Dim i
                ' If no list has an active entry, s35 is 0, no row is built and sHtml stays empty.
                For i = 0 To s35 - 1


                    sHtml = sHtml & "<tr>"

                    ' Each column works on its own: a list shorter than the row count, or an
                    ' inactive entry, gives a blank cell, so one row may hold unrelated version,
                    ' module and language entries.
                    If IsArray(vClone) AndAlso UBound(vClone) >= i Then
                        If vClone(i)(3) & "" = "Y" Then
                            ' Red marks the source report's current version. The checkbox value is
                            ' the version guid, which comes back in the posted version list.
                            If vClone(i)(0) = sVguid Then
                                version = "red"
                            Else
                                version = "black"
                            End If

                            sHtml = sHtml & "<td width=""33%""><font color=""" & version & """><input type=checkbox name=version id=version value=""" & vClone(i)(0) & """>" & common.utils.HtmlEncode(vClone(i)(1)) & "</font></td>"
                        Else
                            sHtml = sHtml & "<td width=""33%"">&nbsp;</td>"
                        End If
                    Else
                        sHtml = sHtml & "<td width=""33%"">&nbsp;</td>"
                    End If

                    If IsArray(aPMod) AndAlso UBound(aPMod) >= i Then
                        If aPMod(i)(6) & "" = "Y" Then
                            sHtml = sHtml & "<td width=""33%"">"
                            If aPMod(i)(2) = sMguid Then
                                version = "red"
                            Else
                                version = "black"
                            End If
                            ' Top-level modules (level 1) get a bullet image; deeper levels are
                            ' indented by PModLeftSpace according to their level, so the tree
                            ' shape shows in the column.
                            If aPMod(i)(0) = 1 Then
                                sHtml = sHtml & "<img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">&nbsp;<input type=checkbox name=module id=module value=""" & aPMod(i)(2) & """><font color=""" & version & """>" & common.utils.HtmlEncode(aPMod(i)(4)) & "</font>"
                            Else
                                sHtml = sHtml & seldenix.common.utils.PModLeftSpace(aPMod(i)(0)) & "<input type=checkbox name=module id=module value=""" & aPMod(i)(2) & """><font color=""" & version & """>" & common.utils.HtmlEncode(aPMod(i)(4)) & "</font>"
                            End If
                            sHtml = sHtml & "</td>"
                        Else
                            sHtml = sHtml & "<td width=""33%"">&nbsp;</td>"
                        End If
                    Else
                        sHtml = sHtml & "<td width=""33%"">&nbsp;</td>"
                    End If

                    If IsArray(aLang) AndAlso UBound(aLang) >= i Then
                        If aLang(i)(2) & "" = "Y" Then
                            ' Red marks the source report's own language, matched on the entry's
                            ' value and not its name.
                            If aLang(i)(0) = language Then
                                version = "red"
                            Else
                                version = "black"
                            End If
                            sHtml = sHtml & "<td width=""33%""><input type=checkbox name=language id=language value=""" & aLang(i)(0) & """><font color=""" & version & """>" & common.utils.HtmlEncode(aLang(i)(1)) & "</font></td>"
                        Else
                            sHtml = sHtml & "<td width=""33%"">&nbsp;</td>"
                        End If
                    Else
                        sHtml = sHtml & "<td width=""33%"">&nbsp;</td>"
                    End If

                    ' Each row ends with a line break, one line per row in the output.
                    sHtml = sHtml & "</tr>" + vbCrLf

                Next
            End If
        Else
            ' When no report of the project matches the guid, only the no-record message is set.
            sNoRecordMsg = common.utils.getRes("pub_res", "gsMSG_ComNoRecord")
        End If

    End Sub

End Class
