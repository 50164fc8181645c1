Imports Xunit
Imports System.IO
Imports System.Text.RegularExpressions

' Job 20: project files uploaded through pfiles_edit (002's upload stores them in prm_files through ADO),
' listed by pfiles_list and given back by lib/fileshow.
Public Class Job20_ProjectFilesTests
    ''' <summary>
    ''' Posted as maker and user in the upload forms.
    ''' </summary>
    Private Const Admin As String = "{00000000-0000-0000-0000-000000000001}"
    ' 9 MB: more than ASP.NET takes unless web.config lets the page's own limit (10,240K) answer.
    Private Shared Function AllBytes() As Byte()
        ' 9 × 1,048,576 = 9,437,184 bytes, filled with 0 to 255 repeating, so any byte lost or
        ' shifted in the round trip breaks the equality check.
        Dim a(9 * 1048576 - 1) As Byte
        For i As Integer = 0 To a.Length - 1 : a(i) = CByte(i Mod 256) : Next
        Return a
    End Function

    Private Shared Function Raw() As Job20Raw
        ' Site.Admin() runs first, with its result unused, before the host is asked for Job20Raw.
        Site.Admin()
        Return CType(Site.Host().InSite(GetType(Job20Raw)), Job20Raw)
    End Function

    ' The add form as the browser posts it (multipart), with the files named file1, file2 ...
    Private Shared Function AddFile(ByVal b As Site, ByVal sPguid As String, ByVal sCaption As String, ByVal ParamArray aFiles As Object()) As String
        ' The fields mirror the add form, with the admin as maker and user and the check fields
        ' empty; pguid is escaped in the query.
        Dim r As String() = Raw().Post("pman/pfiles_edit.aspx", "acttype=SUBMIT&act=ADD&submit=Y&pguid=" & Uri.EscapeDataString(sPguid), b.Cookie, _
            New String() {"pvguid", "", "pftype", "DOC", "pfcaption", sCaption, "makeuser", Admin, "makedate", "2026-03-01", "checkuser", "", "checkdate", "", _
                "uguid", Admin, "filememo", "memo", "state", "Y"}, aFiles)
        ' Status and headers are copied onto b, so callers can assert on b as after one of its own
        ' posts.
        b.Status = CInt(r(0)) : b.Headers = r(1)
        ' The new record's guid comes from the fguid in the redirect headers; the result is empty
        ' when there is none.
        Return Regex.Match(r(1), "fguid=(\{[^&]+\})").Groups(1).Value
    End Function

    <Fact>
    Public Sub TwoFilesUploadedAreListedAndOneComesBackByteForByte()
        Dim b As Site = Site.Admin()
        Dim p As String = "{J20-P1}"
        ' The project row is written straight into sys_project under a fixed guid.
        Raw().Sql("insert into sys_project(gguid,pcd,pname,isvalid) values('" & p & "','J20','J20 project','Y')")
        Assert.Contains("pfiles_edit.aspx?acttype=SUBMIT&act=ADD", b.GetPage("pman/pfiles_list.aspx", "pguid=" & p))
        Assert.Contains("name=""pfcaption""", b.GetPage("pman/pfiles_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & p))
        ' Two file parts go in one post: the 9 MB spec.bin and the six bytes of notes.txt.
        Dim f As String = AddFile(b, p, "J20 spec", "file1", "spec.bin", AllBytes(), "file2", "notes.txt", Text.Encoding.ASCII.GetBytes("second"))
        Assert.Equal(302, b.Status)

        Dim sView As String = b.GetPage("pman/pfiles_edit.aspx", "act=view&acttype=view&pguid=" & p & "&fguid=" & f)
        ' The view page holds one fileshow link per attachment, so there are two.
        Assert.Equal(2, Regex.Matches(sView, "fileshow\.aspx\?fguid=").Count)
        ' spec.bin's attachment guid is picked by the link text, which starts with "spec.bin [".
        Dim sFile As String = Regex.Match(sView, "fileshow\.aspx\?fguid=(\{[^']+\})'[^>]*>spec\.bin \[").Groups(1).Value
        Dim sList As String = b.GetPage("pman/pfiles_list.aspx", "pguid=" & p)
        Assert.Contains(">J20 spec</a>", sList)
        ' The list's file count cell reads 2.
        Assert.Contains(">2</TD>", sList)

        Dim r As Job20Raw = Raw()
        ' GetBytes returns the raw response, so the bytes are compared without any text decoding.
        Assert.Equal(AllBytes(), r.GetBytes("lib/fileshow.aspx", "fguid=" & sFile, b.Cookie))
        ' The response headers name the file.
        Assert.Contains("spec.bin", r.Headers)
    End Sub

    <Fact>
    Public Sub EditingDropsATickedAttachmentSkipsAnEmptyFileInputAndDeletingDropsTheRest()
        Dim b As Site = Site.Admin()
        Dim p As String = "{J20-P2}"
        Dim f As String = AddFile(b, p, "J20 two", "file1", "a.txt", Text.Encoding.ASCII.GetBytes("a"), "file2", "b.txt", Text.Encoding.ASCII.GetBytes("b"))
        Dim sEdit As String = b.GetPage("pman/pfiles_edit.aspx", "acttype=MODIFY&act=EDIT&pguid=" & p & "&fguid=" & f)
        ' The edit page's delete tick box for the first attachment carries that attachment's id as
        ' its value.
        Dim sDel As String = Regex.Match(sEdit, "name='checkboxdelfile1' value='([^']+)'").Groups(1).Value
        ' The edit posts the tick together with a file1 part that has an empty name and no bytes;
        ' that part must not be stored.
        Dim r As String() = Raw().Post("pman/pfiles_edit.aspx", "acttype=MODIFY&act=EDIT&submit=Y&pguid=" & p & "&fguid=" & f, b.Cookie, _
            New String() {"pftype", "DOC", "pfcaption", "J20 one", "makeuser", Admin, "uguid", Admin, "state", "Y", "checkboxdelfile1", sDel}, New Object() {"file1", "", New Byte() {}})
        Assert.Equal("302", r(0))
        Dim sList As String = b.GetPage("pman/pfiles_list.aspx", "pguid=" & p)
        Assert.Contains(">J20 one</a>", sList)
        ' One attachment is left after the edit.
        Assert.Contains(">1</TD>", sList)

        b.GetPage("pman/pfiles_edit.aspx", "acttype=DELETE&act=DELETE&pguid=" & p & "&fguid=" & f)
        ' Counts gives the proj_files rows for the guid, then the prm_files rows under it; after
        ' the delete both are 0.
        Assert.Equal("0|0", Raw().Counts(f))
        Assert.DoesNotContain("J20 one", b.GetPage("pman/pfiles_list.aspx", "pguid=" & p))
    End Sub

    ' Under a time-limited licence the upload limit is 64K, else 10,240K: a bigger file is refused with upload's message.
    <Fact>
    Public Sub TooBigAFileIsRefusedWithUploadsMessage()
        Dim b As Site = Site.Admin()
        Dim r As Job20Raw = Raw()
        ' TimeOut True is the time-limited case. The Finally block sets False again even when an
        ' assertion fails.
        r.SetRegister("TimeOut", "True")
        Try
            ' New Byte(70000) holds 70,001 bytes, more than 64K (65,536).
            Dim s As String() = r.Post("pman/pfiles_edit.aspx", "acttype=SUBMIT&act=ADD&submit=Y&pguid={J20-P3}", b.Cookie, _
                New String() {"pfcaption", "J20 big", "state", "Y"}, New Object() {"file1", "big.bin", New Byte(70000) {}})
            ' s(2) is the response body.
            Assert.Contains("File too long", s(2))
            Assert.Contains(">64K<", s(2))
        Finally
            r.SetRegister("TimeOut", "False")
        End Try
        ' 10,485,760 (10,240K) + 262,144 + 1 = 10,747,905 bytes, over the normal limit.
        Dim s2 As String() = r.Post("pman/pfiles_edit.aspx", "acttype=SUBMIT&act=ADD&submit=Y&pguid={J20-P3}", b.Cookie, _
            New String() {"pfcaption", "J20 big", "state", "Y"}, New Object() {"file1", "big.bin", New Byte(10485760 + 262144) {}})
        Assert.Contains("File too long<font color=red>10,240K<", s2(2))
        ' Neither refused upload leaves a record.
        Assert.DoesNotContain("J20 big", b.GetPage("pman/pfiles_list.aspx", "pguid={J20-P3}"))
    End Sub
End Class

' Runs in the site's domain: multipart posts, byte-exact responses and a User-Agent, which the shared harness doesn't do
' (also used by the job 21 and 22 tests).
Public Class Job20Raw
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Set only by GetBytes; Post returns its headers in its result instead.
    ''' </summary>
    Public Headers As String

    Public Sub Sql(ByVal s As String)
        seldenix.common.db.ExecuteSQL("", s)
    End Sub

    Public Function Counts(ByVal sGuid As String) As String
        ' The result is the two counts joined by |: for example, 1|2 means one proj_files row with
        ' two prm_files rows under it.
        Return seldenix.common.db.getSQLCount2("", "select count(*) from proj_files where gguid='" & sGuid & "'") & "|" & _
            seldenix.common.db.getSQLCount2("", "select count(*) from prm_files where mainguid='" & sGuid & "'")
    End Function

    ' One registration value as a licence would leave it (Site.PassLicence puts the usual ones back).
    Public Sub SetRegister(ByVal sKey As String, ByVal sValue As String)
        ' A current HttpContext for login.aspx is set first, so one exists while setAppInfo
        ' writes.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("login.aspx", "", New StringWriter))
        ' The value is stored encrypted under sKey in the CC_REGISTER group.
        seldenix.common.utils.setAppInfo(seldenix.common.utils.CC_REGISTER, sKey, New seldenix.license.encrypt().Encrypting(sValue))
    End Sub

    ' aFields: name, value, ...; aFiles: field, file name, bytes, ...
    Public Function Post(ByVal sPage As String, ByVal sQuery As String, ByVal sCookie As String, ByVal aFields As String(), ByVal aFiles As Object()) As String()
        ' The body is built in memory: fields first, then files, then the closing boundary.
        Dim ms As New MemoryStream
        For i As Integer = 0 To aFields.Length - 1 Step 2
            ' Each field part is a boundary line, a Content-Disposition with the name, a blank
            ' line, the value, then CRLF.
            Put(ms, "--J20b" & vbCrLf & "Content-Disposition: form-data; name=""" & aFields(i) & """" & vbCrLf & vbCrLf & aFields(i + 1) & vbCrLf)
        Next
        For i As Integer = 0 To aFiles.Length - 1 Step 3
            ' File parts add the file name and an octet-stream type. The bytes follow unchanged,
            ' then a CRLF before the next boundary.
            Put(ms, "--J20b" & vbCrLf & "Content-Disposition: form-data; name=""" & aFiles(i) & """; filename=""" & aFiles(i + 1) & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            ms.Write(CType(aFiles(i + 2), Byte()), 0, CType(aFiles(i + 2), Byte()).Length)
            Put(ms, vbCrLf)
        Next
        ' The closing boundary ends with two extra dashes.
        Put(ms, "--J20b--" & vbCrLf)
        Dim r As Job20Request = Run(sPage, sQuery, sCookie, ms.ToArray(), Nothing)
        ' Status, headers and UTF-8 body, in that order; callers index them as 0, 1 and 2.
        Return New String() {CStr(r.Status), r.Headers.ToString(), Text.Encoding.UTF8.GetString(r.Output.ToArray())}
    End Function

    Private Shared Sub Put(ByVal ms As MemoryStream, ByVal s As String)
        ' Part headers and field values are written as UTF-8 bytes.
        Dim a As Byte() = Text.Encoding.UTF8.GetBytes(s)
        ms.Write(a, 0, a.Length)
    End Sub

    Public Function GetBytes(ByVal sPage As String, ByVal sQuery As String, ByVal sCookie As String, Optional ByVal sAgent As String = Nothing) As Byte()
        ' With no body, the request is a GET.
        Dim r As Job20Request = Run(sPage, sQuery, sCookie, Nothing, sAgent)
        Headers = r.Headers.ToString()
        Return r.Output.ToArray()
    End Function

    Private Function Run(ByVal sPage As String, ByVal sQuery As String, ByVal sCookie As String, ByVal aBody As Byte(), ByVal sAgent As String) As Job20Request
        Dim r As New Job20Request(sPage, sQuery, sCookie, aBody)
        r.UserAgent = sAgent
        ' ProcessRequest can return before the response is complete, so Done is waited on for at
        ' most 60 seconds. r is then returned with whatever was written by that time.
        HttpRuntime.ProcessRequest(r)
        r.Done.WaitOne(60000)
        Return r
    End Function
End Class

Public Class Job20Request
    Inherits TestRequest
    Private mBody As Byte()
    Public Output As New MemoryStream
    Public UserAgent As String

    Public Sub New(ByVal sPage As String, ByVal sQuery As String, ByVal sCookie As String, ByVal aBody As Byte())
        ' The method follows the body: Nothing gives GET, and any array, even an empty one, gives
        ' POST.
        MyBase.New(sPage, sQuery, New StringWriter, If(aBody Is Nothing, "GET", "POST"), "", sCookie)
        mBody = aBody
    End Sub

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' The User-Agent is answered for every request, and is Nothing when not set.
        If index = HeaderUserAgent Then Return UserAgent
        ' The boundary J20b must match the one Post writes.
        If mBody IsNot Nothing AndAlso index = HeaderContentType Then Return "multipart/form-data; boundary=J20b"
        If mBody IsNot Nothing AndAlso index = HeaderContentLength Then Return CStr(mBody.Length)
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        ' The whole body is handed over at once, or an empty array when there is none.
        Return If(mBody, New Byte() {})
    End Function

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        ' Response bytes are collected raw, so GetBytes sees them unchanged.
        Output.Write(data, 0, length)
    End Sub
End Class
