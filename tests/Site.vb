Imports System.IO
Imports System.Threading
Imports System.Web.Hosting

' Drives the site's pages in-process, with ASP.NET's own hosting, on a copy of the site folder
' and a fresh database made from the SQL files that ship with the program.
Public Class Site
    Public Shared ReadOnly Root As String = Environment.GetEnvironmentVariable("PRM_ROOT")
    Private Shared mHost As SiteHost
    Public Shared DbFile As String
    Public Cookie As String = ""
    Public Status As Integer
    Public Headers As String

    ' One site for the whole run; each Site object is one browser with its own cookies.
    Public Shared Function Host() As SiteHost
        If mHost Is Nothing Then
            Dim sRun As String = Path.Combine(Path.GetDirectoryName(Environment.GetEnvironmentVariable("PRM_SITE")), "run")
            Dim sSite As String = Path.Combine(sRun, "prm")
            CopyFolder(Environment.GetEnvironmentVariable("PRM_SITE"), sSite)
            File.Copy(GetType(SiteHost).Assembly.Location, Path.Combine(sSite, "bin", Path.GetFileName(GetType(SiteHost).Assembly.Location)), True)
            DbFile = Path.Combine(sRun, "prm.db")
            Dim oPsi As New ProcessStartInfo("sh", "-c ""cat sql/schema.sql sql/system.sql | sqlite3 '" & DbFile & "'""")
            oPsi.WorkingDirectory = Path.Combine(Root, "006_seldenixweb")
            oPsi.UseShellExecute = False
            Process.Start(oPsi).WaitForExit()
            Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
            Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs/vbnc") & ":" & Environment.GetEnvironmentVariable("PATH"))
            Dim oLicense As New seldenix.license.clsLicense(Path.Combine(sRun, "promise.xml"))
            oLicense.SetSiteInfo("prm", "SQL SERVER", "prm", "127.0.0.1", DbFile, "sa", "", "", "", "admin", "")
            mHost = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/prm", sSite), SiteHost)
        End If
        Return mHost
    End Function

    Private Shared Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each f As String In Directory.GetFiles(sFrom)
            File.Copy(f, Path.Combine(sTo, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(sFrom)
            If Path.GetFileName(d) <> "obj" Then CopyFolder(d, Path.Combine(sTo, Path.GetFileName(d)))
        Next
    End Sub

    Public Const AdminGuid As String = "{00000000-0000-0000-0000-000000000001}"

    ' A form body from name and value pairs.
    Public Shared Function Form(ByVal ParamArray kv As String()) As String
        Dim a As New ArrayList
        For i As Integer = 0 To kv.Length - 1 Step 2
            a.Add(kv(i) & "=" & Uri.EscapeDataString(kv(i + 1)))
        Next
        Return String.Join("&", CType(a.ToArray(GetType(String)), String()))
    End Function

    ' What a valid licence leaves in the application state (the program's own start never does).
    Public Shared Sub PassLicence()
        Host()
        Dim oEnc As New seldenix.license.encrypt()
        Dim oValues As New Hashtable
        For Each kv As String() In New String()() {New String() {"MacUSN", ""}, New String() {"License", "test"}, _
                New String() {"LicenseTime", "2026-01-01"}, New String() {"LanguageNumber", "1"}, New String() {"SiteConn", "test"}, _
                New String() {"MaxOnline", "100"}, New String() {"MaxUser", "0"}, New String() {"MaxProj", "0"}, _
                New String() {"TimeOut", "False"}, New String() {"Expired", "False"}, New String() {"CreateDate", "2026-01-01"}, _
                New String() {"DbType", "SQL SERVER"}, New String() {"DbServer", "127.0.0.1"}, New String() {"DbUser", "sa"}, _
                New String() {"DbPassword", ""}, New String() {"DbDatabase", DbFile}}
            oValues(kv(0)) = oEnc.Encrypting(kv(1))
        Next
        Host().SetRegister(oValues)
    End Sub

    ' Behind the licence check, signed in as ADMIN (one session: the program lets a user in once).
    Private Shared mAdmin As Site
    Public Shared Function Admin() As Site
        If mAdmin Is Nothing Then mAdmin = New Site
        If Not mAdmin.Cookie.Contains("USERLOGIN=guid=%7b") Then
            mAdmin.GetPage("login.aspx")
            mAdmin.PostPage("login.aspx", "usercode=ADMIN&userpwd=admin", "action=login&u=")
        End If
        PassLicence()
        Return mAdmin
    End Function

    Public Function GetPage(ByVal sPage As String, Optional ByVal sQuery As String = "") As String
        Return Send(sPage, sQuery, "GET", "")
    End Function

    Public Function PostPage(ByVal sPage As String, ByVal sForm As String, Optional ByVal sQuery As String = "") As String
        Return Send(sPage, sQuery, "POST", sForm)
    End Function

    Private Function Send(ByVal sPage As String, ByVal sQuery As String, ByVal sVerb As String, ByVal sBody As String) As String
        Dim r As String() = Host().Run(sPage, sQuery, sVerb, sBody, Cookie)
        Status = CInt(r(0))
        Headers = r(1)
        For Each sLine As String In Headers.Split(ControlChars.Lf)
            If sLine.StartsWith("Set-Cookie: ") Then
                Dim sPair As String = sLine.Substring(12).Split(";"c)(0)
                Dim sName As String = sPair.Split("="c)(0)
                Dim aKept As New ArrayList
                For Each c As String In Cookie.Split(New String() {"; "}, StringSplitOptions.RemoveEmptyEntries)
                    If c.Split("="c)(0) <> sName Then aKept.Add(c)
                Next
                aKept.Add(sPair)
                Cookie = String.Join("; ", CType(aKept.ToArray(GetType(String)), String()))
            End If
        Next
        Return r(2)
    End Function
End Class

' Lives in the site's application domain.
Public Class SiteHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Run(ByVal sPage As String, ByVal sQuery As String, ByVal sVerb As String, ByVal sBody As String, ByVal sCookie As String) As String()
        Dim oOut As New StringWriter
        Dim oRequest As New TestRequest(sPage, sQuery, oOut, sVerb, sBody, sCookie)
        HttpRuntime.ProcessRequest(oRequest)
        oRequest.Done.WaitOne(60000)
        Return New String() {CStr(oRequest.Status), oRequest.Headers.ToString(), oOut.ToString()}
    End Function

    ' Makes a test's own object in the site's domain, with a request context around it.
    Public Function InSite(ByVal oType As Type) As Object
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("login.aspx", "", New StringWriter))
        Return Activator.CreateInstance(oType)
    End Function

    ' What the site writes to its server log (standard error) from now on; returns what it wrote since the last call.
    ' EndLog hands the log back to standard error.
    Private mLog As StringWriter
    Private ReadOnly mStdErr As TextWriter = Console.Error
    Public Function TakeLog() As String
        TakeLog = If(mLog Is Nothing, "", mLog.ToString())
        mLog = New StringWriter
        Console.SetError(mLog)
    End Function

    Public Sub EndLog()
        Console.SetError(mStdErr)
    End Sub

    Public Sub SetRegister(ByVal oValues As Hashtable)
        Run("help_en/register.htm", "", "GET", "", "")
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("login.aspx", "", New StringWriter))
        For Each k As String In oValues.Keys
            seldenix.common.utils.setAppInfo(seldenix.common.utils.CC_REGISTER, k, oValues(k))
        Next
        HttpContext.Current = Nothing
    End Sub
End Class

Public Class TestRequest
    Inherits SimpleWorkerRequest
    Private msVerb, msCookie, msPath As String
    Private mBody As Byte()
    Public Status As Integer = 200
    Public Headers As New System.Text.StringBuilder
    Public Done As New ManualResetEvent(False)

    Public Sub New(ByVal sPage As String, ByVal sQuery As String, ByVal oOut As TextWriter, ByVal sVerb As String, ByVal sBody As String, ByVal sCookie As String)
        MyBase.New(sPage, sQuery, oOut)
        msPath = HttpRuntime.AppDomainAppVirtualPath & "/" & sPage
        msVerb = sVerb
        msCookie = sCookie
        mBody = System.Text.Encoding.UTF8.GetBytes(sBody)
    End Sub

    ' The whole page path is the file path: pages sit in folders below the site.
    Public Overrides Function GetUriPath() As String
        Return msPath
    End Function

    Public Overrides Function GetFilePath() As String
        Return msPath
    End Function

    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return msVerb
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Select Case index
            Case HeaderCookie : Return msCookie
            Case HeaderContentType : Return If(msVerb = "POST", "application/x-www-form-urlencoded", Nothing)
            Case HeaderContentLength : Return If(msVerb = "POST", CStr(mBody.Length), Nothing)
        End Select
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return mBody
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        Headers.Append(GetKnownResponseHeaderName(index) & ": " & value & ControlChars.Lf)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Headers.Append(name & ": " & value & ControlChars.Lf)
    End Sub

    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Dim b As Byte() = File.ReadAllBytes(filename)
        SendResponseFromMemory(b, b.Length)
    End Sub

    Public Overrides Sub EndOfRequest()
        MyBase.EndOfRequest()
        Done.Set()
    End Sub
End Class
