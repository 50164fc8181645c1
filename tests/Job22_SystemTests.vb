Imports Xunit
Imports System.Text.RegularExpressions

' Job 22: system settings (sys_config), the calendar (calendar_config), menus (menu_list/menu_edit), info lists,
' user-defined fields (udfman/pudf_edit), resources (resbuild), log_search, the check-record search, selfcheck and sql2insert.
Public Class Job22_SystemTests
    Private Shared Function Raw() As Job20Raw
        Return CType(Site.Host().InSite(GetType(Job20Raw)), Job20Raw)
    End Function

    ' The settings form as the browser posts it, one setting changed.
    Private Shared Sub SaveSetting(ByVal b As Site, ByVal sCode As String, ByVal sValue As String)
        Dim a As New ArrayList
        For Each m As Match In Regex.Matches(b.GetPage("sysconfig/sys_config.aspx"), "<input (type=""checkbox"" )?name=""(\w+)""[^>]*?( value=""([^""]*)""| checked)?>")
            Dim v As String = If(m.Groups(1).Value <> "", If(m.Groups(3).Value <> "", "on", ""), Net.WebUtility.HtmlDecode(m.Groups(4).Value))
            If m.Groups(2).Value = sCode Then v = sValue
            a.Add(m.Groups(2).Value & "=" & Uri.EscapeDataString(v))
        Next
        Assert.Contains("Message modiok", b.PostPage("sysconfig/sys_config.aspx", String.Join("&", CType(a.ToArray(GetType(String)), String()))))
    End Sub

    Private Shared Function AddMenu(ByVal b As Site, ByVal sParent As String, ByVal sName As String) As String
        b.PostPage("sysconfig/menu_edit.aspx", "mparent=" & sParent & "&name_res_1250=" & Uri.EscapeDataString(sName) & "&desc_res_1250=d&sort_id=9&menuhref=pprm%2Fmytasks.aspx%3Fj22&imgsrc=&isvisible=on", _
            "action=add&upd=1&menucd=&showcd=&admin=")
        Return Regex.Match(b.GetPage("sysconfig/menu_list.aspx"), sName & " <font color=blue>\[(menucd\d+)\]").Groups(1).Value
    End Function

    <Fact>
    Public Sub SettingCalendarDayMenuEntryAndSql2InsertWorkThroughTheirPages()
        Dim b As Site = Site.Admin()
        SaveSetting(b, "sys_money", "EUR")
        Try
            Assert.Contains("EUR<INPUT id=txtContractprice", b.GetPage("pdaily/user_level_set.aspx"))
        Finally
            SaveSetting(b, "sys_money", "$")
        End Try

        Dim sCal As String = b.GetPage("pdaily/calendar_config.aspx", "saction=save&sltYear=2031&lstcalendar=CAL_DEFAULT&txtdateselFrom=2031-07-07&txtdateselTo=2031-07-07" & _
            "&lstcalendar2=CAL_DEFAULT&sltDateType2=DSSPECIAL&memo=J22+holiday")
        Assert.Matches("2031-07-07\s*</TD>\s*<TD[^>]*>\s*Standard calendar\s*</TD>\s*<TD[^>]*>\s*Holiday\s*</TD>\s*<TD[^>]*>\s*J22 holiday", sCal)
        Dim sIns As String = b.PostPage("sysconfig/sql2insert.aspx", "sqlandtable=" & Uri.EscapeDataString("daily_calendar|select caldate,datestyle,datememo from daily_calendar where datememo='J22 holiday'|caldate"))
        Assert.Contains("insert into daily_calendar(caldate,datestyle,datememo) values (&#39;2031-07-07&#39;,N&#39;DSSPECIAL&#39;,N&#39;J22 holiday&#39;)", sIns)

        Dim sMenu As String = AddMenu(b, "PERSONAL", "J22 Menu")
        Assert.Contains("<a href=""pprm/mytasks.aspx?j22"" target=""main"">J22 Menu</a>", b.GetPage("prm_menu.aspx"))
        ' Edited: moved before the first home page, with another link and a flag.
        Dim fEdit As J09Form = J09Steps.Form(b, "sysconfig/menu_edit.aspx", "action=edit&showcd=&menucd=" & sMenu, "frmmenu")
        Assert.Equal("9", fEdit.Value("sort_id"))
        fEdit.SetField("mparent", "HOMEPAGES").SetField("sort_id", "0").SetField("menuhref", "pprm/myworks.aspx?j22").SetField("isvisible", "on").SetField("targetname", "on").Submit(b)
        Assert.Matches("(?s)myworks.aspx\?j22""[^>]*>J22 Menu</a>.*home_all.aspx", b.GetPage("prm_menu.aspx"))
        Assert.Matches("\[" & sMenu & "\]</font></td>\s*<td[^>]*>[^<]*</td>\s*<td[^>]*>pprm/myworks.aspx\?j22</td>\s*<td[^>]*>Y</td>", b.GetPage("sysconfig/menu_list.aspx"))
        b.GetPage("sysconfig/menu_edit.aspx", "action=delete&showcd=&menucd=" & sMenu)
        Assert.DoesNotContain("J22 Menu", b.GetPage("prm_menu.aspx"))
    End Sub

    <Fact>
    Public Sub AMenuWithEntriesIsNotDeletedAndAResourceChangeShowsAfterTheCacheUpdate()
        Dim b As Site = Site.Admin()
        Dim sHead As String = AddMenu(b, "", "J22 Top")
        Dim sKid As String = AddMenu(b, sHead, "J22 Sub")
        Assert.Contains("Module delete child", b.GetPage("sysconfig/menu_edit.aspx", "action=delete&showcd=&menucd=" & sHead))
        Assert.Contains("J22 Top", b.GetPage("sysconfig/menu_list.aspx"))

        Dim sRes As String = Regex.Match(b.GetPage("app/resbuild.aspx", "frame=flist&search_resgroup=menu_res&language_value=J22+Sub"), "rescode=(menu_name\d+)").Groups(1).Value
        b.PostPage("app/resbuild.aspx", "fieldname=&del=&resgroup=menu_res&rescode=" & sRes & "&res_1250=J22+Renamed&res_936=&res_932=", "frame=fdata&resgroup=&rescode=&fieldname=")
        Assert.Contains(">J22 Sub</a>", b.GetPage("prm_menu.aspx", "m1=" & sHead))
        b.GetPage("app/resbuild.aspx", "frame=fleft&cacheupdate=Y")
        Assert.Contains(">J22 Renamed</a>", b.GetPage("prm_menu.aspx", "m1=" & sHead))
        ' The admin gives the top entry a new code: the sub entry's form names it as parent.
        Assert.Equal(sHead, J09Steps.Form(b, "sysconfig/menu_edit.aspx", "action=edit&showcd=&menucd=" & sKid, "frmmenu").Value("mparent"))
        J09Steps.Form(b, "sysconfig/menu_edit.aspx", "action=edit&showcd=&admin=Y&menucd=" & sHead, "frmmenu").SetField("mcd", "J22TOP").Submit(b)
        Assert.Equal("J22TOP", J09Steps.Form(b, "sysconfig/menu_edit.aspx", "action=edit&showcd=&menucd=" & sKid, "frmmenu").Value("mparent"))
        b.GetPage("sysconfig/menu_edit.aspx", "action=delete&showcd=&menucd=" & sKid)
        b.GetPage("sysconfig/menu_edit.aspx", "action=delete&showcd=&menucd=J22TOP")
        Assert.DoesNotContain("J22 Top", b.GetPage("sysconfig/menu_list.aspx"))

        ' A module delete asked under another project leaves that project's module.
        Dim p As String() = J09Steps.NewProject(b, "J22 Mods", "", "J22 Mod")
        b.GetPage("sysconfig/menu_list.aspx", "type=delete&pguid=" & J09Steps.Q(J09Steps.NewProject(b, "J22 Other", "", "")(0)) & "&mguid=" & J09Steps.Q(p(2)))
        Assert.Contains(">J22 Mod (0)</a>", b.GetPage("pprm/pmod_treeshow.aspx", "type=bugr&pguid=" & J09Steps.Q(p(0))))
    End Sub

    <Fact>
    Public Sub AnInfoListEntryIsAddedAndEditedAndADuplicateCodeIsRefused()
        Dim b As Site = Site.Admin()
        b.PostPage("sysconfig/info_edit.aspx", "infovalue_code=J22&new_res_1250=J22+Dept&sort_id=9&isvalid=on&memo=m", "infocode=user_department&infovalue=&action=add&upd=1")
        Assert.Contains("J22 Dept</span>", b.GetPage("sysconfig/info_list.aspx", "infocode=user_department"))
        Assert.Contains("Database error.", b.PostPage("sysconfig/info_edit.aspx", "infovalue_code=QA&new_res_1250=Dup&sort_id=9&isvalid=on&memo=m", "infocode=user_department&infovalue=&action=add&upd=1"))
        b.PostPage("sysconfig/info_edit.aspx", "new_res_1250=J22+Dept2&sort_id=9&isvalid=on&memo=m", "infocode=user_department&action=edit&upd=1&infovalue=user_department1")
        Assert.Contains(">J22 Dept2<", b.GetPage("sysconfig/user_edit.aspx", "acttype=SUBMIT&act=ADD"))
    End Sub

    <Fact>
    Public Sub AProjectPhaseWithEmptyNumbersIsAddedAndEdited()
        Dim b As Site = Site.Admin()
        b.PostPage("sysconfig/info_edit.aspx", "infovalue_code=&new_res_1250=J22+Phase&sort_id=9&isvalid=on&memo=&orgStand_bugs_killrate=", "infocode=PROJPHASE&infovalue=&action=add&upd=1")
        Assert.Contains("Location: /prm/sysconfig/info_list.aspx?infocode=PROJPHASE", b.Headers)
        b.PostPage("sysconfig/info_edit.aspx", "new_res_1250=J22+Phase2&sort_id=9&isvalid=on&memo=&orgStand_bugs_killrate=", "infocode=PROJPHASE&action=edit&upd=1&infovalue=PROJPHASE4")
        Assert.Contains("Location: /prm/sysconfig/info_list.aspx?infocode=PROJPHASE", b.Headers)
        Assert.Contains("value=""J22 Phase2""", b.GetPage("sysconfig/info_edit.aspx", "infocode=PROJPHASE&action=edit&infovalue=PROJPHASE4"))
        b.GetPage("sysconfig/info_edit.aspx", "infocode=PROJPHASE&action=delete&infovalue=PROJPHASE4")
    End Sub

    <Fact>
    Public Sub AResourceWithAnEntityComesBackInTheFormAsStored()
        Dim b As Site = Site.Admin()
        ' A stored entity comes back in the form as the same text, so a save keeps it.
        Dim sForm As String = b.PostPage("app/resbuild.aspx", "fieldname=&del=&resgroup=j22_res&rescode=j22_amp&res_1250=R%26amp%3BD&res_936=&res_932=", "frame=fdata&resgroup=&rescode=&fieldname=")
        Assert.Equal("R&amp;D", Net.WebUtility.HtmlDecode(Regex.Match(sForm, "name=""res_1250"" style=""WIDTH:650px"" value=""([^""]*)""").Groups(1).Value))
        b.PostPage("app/resbuild.aspx", "fieldname=&del=Y&resgroup=j22_res&rescode=j22_amp", "frame=fdata&resgroup=&rescode=&fieldname=")
    End Sub

    <Fact>
    Public Sub ADefaultUserFieldEditedIsImportedIntoAProject()
        Dim b As Site = Site.Admin()
        b.PostPage("pman/pudf_edit.aspx", "shortdesc=Cost&longdesc=Cost+of+fix&udftype=INPUT_DOUBLE&udfdefault=0&udfnull=Y&isvalid=Y&udflength=10", _
            "pguid=&udfguid={00000000-0000-0000-0006-000000000031}&objtp=BUGR&acttype=MODIFY&act=EDIT&submit=Y")
        Assert.Contains(">Cost</a>", b.GetPage("pman/pudf_list.aspx", "objtp=BUGR&pguid="))
        Assert.Contains("Message import success", b.GetPage("pman/pudf_edit.aspx", "acttype=FUNCTION&act=IMPORT&pguid={J22-P1}&objtp=BUGR"))
        Assert.Contains(">Cost</a>", b.GetPage("pman/pudf_list.aspx", "objtp=BUGR&pguid={J22-P1}"))
        Assert.Matches(">Bug</a></TD>\s*<td[^>]*>Valid</TD>\s*<td[^>]*>1</TD>", b.GetPage("pman/pudfobjtp_list.aspx", "pguid={J22-P1}"))
    End Sub

    <Fact>
    Public Sub SearchesFindTheirRecordsAndSelfCheckRunsOnlyForTheSchedulersAgent()
        Dim b As Site = Site.Admin()
        Raw().Sql("insert into chkr(gguid,pguid,chkrcd,chkroutline,state,btime) values('{J22-C1}','{J22-P2}','J22-1','Shows the J22 banner','O','2026-03-01')")
        Raw().Sql("insert into chkr(gguid,pguid,chkrcd,chkroutline,state,btime) values('{J22-C2}','{J22-P2}','J22-2','Logout','O','2026-03-02')")
        Dim sFound As String = b.PostPage("pprm/chkr_search.aspx", "keyword=banner&pguid=%7BJ22-P2%7D&chkrcd=&state=", "submit=Y&pguid={J22-P2}")
        Assert.Contains("J22-1", sFound)
        Assert.DoesNotContain("J22-2", sFound)

        b.GetPage("sysconfig/user_list.aspx")
        Dim sLog As String = b.PostPage("sysconfig/log_search.aspx", "lstopu=&lstoptype=USERMANAGE&txtdtbegin=&txtdtend=", "submit=Y")
        Assert.Contains(">Logtp sysusers</TD>", sLog)
        Assert.DoesNotContain(">Logtp logins</TD>", sLog)

        Dim r As Job20Raw = Raw()
        Dim sEnc As Text.Encoding = Text.Encoding.UTF8
        Assert.Contains("Fail<BR><BR>", sEnc.GetString(r.GetBytes("sysconfig/selfcheck.aspx", "ucd=ADMIN&pwd=admin&pcode=MYTASK", "")))
        ' The scheduler's agent signs each call with a user's code and password.
        Assert.Contains("Fail<BR><BR>", sEnc.GetString(r.GetBytes("sysconfig/selfcheck.aspx", "pcode=MYTASK", "", "PRM_Tear")))
        Assert.Contains("Fail<BR><BR>", sEnc.GetString(r.GetBytes("sysconfig/selfcheck.aspx", "ucd=ADMIN&pwd=wrong&pcode=MYTASK", "", "PRM_Tear")))
        Assert.Contains("My task list report", sEnc.GetString(r.GetBytes("sysconfig/selfcheck.aspx", "ucd=ADMIN&pwd=admin&pcode=MYTASK", "", "PRM_Tear")))
        Assert.Contains("Error<BR><BR>", sEnc.GetString(r.GetBytes("sysconfig/selfcheck.aspx", "ucd=ADMIN&pwd=admin&pcode=NONE", "", "PRM_Tear")))

        ' A message waiting on a working day: the report and the mail list it.
        Dim sUser As String = CType(Site.Host().InSite(GetType(UserProbe)), UserProbe).AddUser("J22M", "pw")
        b.PostPage("personal/message_send.aspx", "uname=" & sUser & "&txtTitle=J22+waiting&txtContent=x&Url=", "action=send")
        Dim sToday As String = Now.ToString("yyyy-MM-dd")
        b.GetPage("pdaily/calendar_config.aspx", "saction=save&sltYear=" & Now.Year & "&lstcalendar2=CAL_DEFAULT&sltDateType2=DSNORMAL&memo=J22&txtdateselFrom=" & sToday & "&txtdateselTo=" & sToday)
        Dim sDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "j22mail" & Guid.NewGuid().ToString("N"))).FullName
        CType(Site.Host().InSite(GetType(MailProbe)), MailProbe).SetMailServer(sDir)
        Try
            Assert.Matches("(?s)New messages for J22M name\.<table.*>J22 waiting</a>", sEnc.GetString(r.GetBytes("sysconfig/selfcheck.aspx", "ucd=ADMIN&pwd=admin&pcode=MSGLIST_NOTIFY&sendmail=Y", "", "PRM_Tear")))
            Dim sMail As String = Array.Find(IO.Directory.GetFiles(sDir), Function(f) IO.File.ReadAllText(f).Contains("j22m@localhost"))
            Assert.Contains(">J22 waiting</a>", sEnc.GetString(Convert.FromBase64String(IO.File.ReadAllText(sMail).Split(New String() {vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(1))))
        Finally
            CType(Site.Host().InSite(GetType(MailProbe)), MailProbe).SetMailServer("localhost")
            IO.Directory.Delete(sDir, True)
        End Try
    End Sub
End Class
