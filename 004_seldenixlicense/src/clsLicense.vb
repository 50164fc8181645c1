Imports System.Xml
Imports System.IO
Imports System.Management
''' <summary>
''' The ProgId attribute gives COM clients a name to create this class by, and the public members
''' below are what such clients call.
''' </summary>
<System.Runtime.InteropServices.ProgId("PRM.ServerConfig")> _
Public Class clsLicense
    Private sCompanyCode As String = ""
    Private sCompanyName As String = ""


    ''' <summary>
    ''' Held only in memory; nothing in this class writes companyCode or companyName into the
    ''' configuration file.
    ''' </summary>
    Public Property companyCode() As String
        Get
            Return sCompanyCode
        End Get
        Set(ByVal Value As String)
            sCompanyCode = Value
        End Set
    End Property
    Public Property companyName() As String
        Get
            Return sCompanyName
        End Get
        Set(ByVal Value As String)
            sCompanyName = Value
        End Set
    End Property
    Public mstrCName As String
    ''' <summary>
    ''' Path of the encrypted configuration file; every method that changes the document saves the
    ''' whole document back to this path.
    ''' </summary>
    Private msXMLPath As String

    '设置路径即读取该站点配置文件
    Public Property XMLPath() As String
        Get
            Return msXMLPath
        End Get
        Set(ByVal Value As String)
            ' Assigning a path reloads objXML from that file, or creates the file with a default
            ' document, so any unsaved changes in the current document are dropped.
            setXmlPath(Value)
        End Set
    End Property

    ''' <summary>
    ''' Cache for MacUSN; an empty value means the property has not produced a non-empty result yet.
    ''' </summary>
    Private msMAC As String = ""
    Private msSiteName As Integer
    Private msDBType As String
    Private msDSN As String
    Private msServer As String
    Private msDBName As String
    Private msUser As String
    Private msPwd As String
    Private msAccessPath As String
    Private msWebFilesPath As String
    Private msAdmin As String
    Private msAdminPwd As String
    ''' <summary>
    ''' The one in-memory configuration document that every getter reads and every setter changes
    ''' and saves. It is a public field, so a caller can set it to Nothing, which is why each method
    ''' checks for that first.
    ''' </summary>
    Public objXML As New XmlDocument

    ''' <summary>
    ''' msXMLPath must be set before anything else, because the default branch saves through the
    ''' XMLPath property, which returns that field.
    ''' </summary>
    Public Sub New(ByVal strFilePath As String)
        msXMLPath = strFilePath
        If File.Exists(strFilePath) Then
            ' An existing file is never read as plain XML; it goes through readXML to be decrypted
            ' first.
            objXML.LoadXml(readXML(strFilePath))
        Else
            ' The default document has an empty LICENSE, today's AppDate built without zero
            ' padding (a single-digit month or day stays one digit), and an empty SITELIST. It is
            ' written to disk at once, so the file exists after construction.
            objXML.LoadXml("" & _
                            "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                                "<configuration>" & _
                                "<LICENSE value="""" />" & _
                                "<AppDate value=""" & Year(Now().Date) & "-" & _
                                                Month(Now.Date) & "-" & _
                                                Day(Now.Date) & """ />" & _
                                "<SITELIST></SITELIST>" & _
                                "</configuration>")
            ' Create SITELIST
            saveXML(XMLPath, objXML.OuterXml)
        End If
    End Sub
    ''' <summary>
    ''' Leaves objXML as an empty document with no path, so XMLPath must be assigned before any
    ''' license or site method is used; until then the LICENSE and SITELIST lookups find no element.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Reverses saveXML: it reads the whole file, drops the trailing marker, and decrypts the rest
    ''' with the DES-based encrypt helper, returning the plain XML text.
    ''' </summary>
    Public Function readXML(ByVal strXmlPath As String) As String
        Dim vStr As String
        Dim objE As New encrypt(encrypt.SymmProvEnum.DES)
        Dim objS As StreamReader
        Try
            objS = New StreamReader(strXmlPath)
            vStr = objS.ReadToEnd()
            ' Removes the four characters that saveXML appends after the ciphertext, so the file
            ' must be at least four characters long.
            vStr = Left(vStr, Len(vStr) - 4)
        Finally
            If objS IsNot Nothing Then objS.Close()
        End Try
        ' Decryption runs only after the reader is closed in the Finally block, so the file is
        ' released even when reading fails.
        vStr = objE.Decrypting(vStr)
        readXML = vStr
        objE = Nothing
    End Function

    ''' <summary>
    ''' Encrypts the text, adds a four-character marker, and writes it to the file. With Append left
    ''' False the file is overwritten, so the whole document must always be passed.
    ''' </summary>
    Public Function saveXML(ByVal FilePath As String, ByVal FileContent As String, Optional ByVal Append As Boolean = False) As Boolean
        Dim objE As New encrypt(encrypt.SymmProvEnum.DES)
        ' The marker added here is what readXML strips off, so the two methods must change
        ' together.
        FileContent = objE.Encrypting(FileContent) & "4.0U"
        Dim objWriter As System.IO.StreamWriter

        Try
            ' Open or create file
            objWriter = New System.IO.StreamWriter(FilePath, Append)
            ' Write to the file
            objWriter.Write(FileContent)
            ' Returns True only if the write did not throw; every caller in this class ignores the
            ' result, so a failed save leaves the in-memory document out of step with the file.
            saveXML = True
        Catch ex As Exception
            saveXML = False
        Finally
            If objWriter IsNot Nothing Then objWriter.Close()
            objE = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same load-or-create logic as the path constructor, run again each time the XMLPath property
    ''' is assigned.
    ''' </summary>
    Public Function setXmlPath(ByVal strXmlPath As String)
        msXMLPath = strXmlPath
        If File.Exists(strXmlPath) Then
            objXML.LoadXml(readXML(strXmlPath))
        Else
            objXML.LoadXml("" & _
                            "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                                "<configuration>" & _
                                "<LICENSE value="""" />" & _
                                "<AppDate value=""" & Year(Now().Date) & "-" & _
                                                Month(Now.Date) & "-" & _
                                                Day(Now.Date) & """ />" & _
                                "<SITELIST></SITELIST>" & _
                                "</configuration>")
            ' Create SITELIST
            saveXML(XMLPath, objXML.OuterXml)
        End If
    End Function

    ''' <summary>
    ''' Returns -1 when there is no document and 0 once the value is stored; this is the reverse of
    ''' the 0/1 pattern that the getters use.
    ''' </summary>
    Public Function SetLicense(ByVal strLicense As String) As Long
        SetLicense = -1
        If objXML Is Nothing Then Exit Function
        ' Writes into the first LICENSE element's value attribute. The document is assumed to
        ' contain that element, as the default document does.
        objXML.GetElementsByTagName("LICENSE").Item(0).Attributes.GetNamedItem("value").Value = strLicense
        ' Saves the whole document, so any pending site changes in memory are written to disk too.
        saveXML(XMLPath, objXML.OuterXml)
        ' save to... file
        SetLicense = 0
    End Function

    ''' <summary>
    ''' Returns 1 with the stored license text, or 0 with an empty string when there is no document.
    ''' An empty license still returns 1.
    ''' </summary>
    Public Function GetLicense(ByRef strLicense As String) As Long
        GetLicense = 0
        If objXML Is Nothing Then
            strLicense = "" : Exit Function
        End If
        ' Takes the first LICENSE element only; any later ones are ignored.
        strLicense = objXML.GetElementsByTagName("LICENSE").Item(0).Attributes.GetNamedItem("value").Value
        GetLicense = 1
    End Function

    ''' <summary>
    ''' Same 0/1 contract as GetLicense, but it reads the AppDate value that was written when the
    ''' file was first created.
    ''' </summary>
    Public Function GetAppDate(ByRef strAppDate As String) As Long
        GetAppDate = 0
        If objXML Is Nothing Then
            strAppDate = "" : Exit Function
        End If
        strAppDate = objXML.GetElementsByTagName("AppDate").Item(0).Attributes.GetNamedItem("value").Value       'AppDate
        GetAppDate = 1
    End Function

    ' strUSN         :企业系列号：
    ' strExpireDate  :授权截止时间；
    ' strTimeOutDate :授权使用时间；
    ' iOnlineUsers   :在线并发用户数；
    ' iMaxProj       :建立项目数限制；
    ' iMaxUser       :建立用户数限制；
    ' iAccessNumb    :数据库条目限制；
    ' iMssqlNumb     :数据库条目限制；
    ' iExpireDay     :授权的剩余天数；
    ' iToolPermit    :工具箱使用许可；
    ' bIFTimeOut     :是否超过使用期限；
    ' bIFExpire      :是否授权已过期。
    Public Function AnalysisLicense(ByVal strLicense As String, ByRef strUSN As String, _
            ByRef strExpireDate As String, ByRef strTimeOutDate As String, _
            ByRef lOnlineUsers As Long, ByRef lMaxProj As Long, ByRef lMaxUser As Long, _
            ByRef lAccessNumb As Long, ByRef lMssqlNumb As Long, ByRef lExpireDay As Long, _
            ByRef lToolPermit As Long, ByRef bIFTimeOut As Boolean, _
            ByRef bIFExpire As Boolean _
            ) As Long
        ' Passes every argument straight through to clsAnalyse.AnalysisLicense2 and returns its
        ' result unchanged; the ByRef outputs are filled by that call.
        Dim tAnalyse As New clsAnalyse
        AnalysisLicense = 0
        AnalysisLicense = tAnalyse.AnalysisLicense2(strLicense, strUSN, strExpireDate, strTimeOutDate, _
                lOnlineUsers, lMaxProj, lMaxUser, lAccessNumb, lMssqlNumb, lExpireDay, lToolPermit, _
                bIFTimeOut, bIFExpire)
        tAnalyse = Nothing
    End Function

    ' plOnlineUsers   :在线并发用户数；
    ' plMaxUsers      :建立用户数限制；
    ' plMaxProj       :建立项目数限制；
    ' pbIFTimeOut     :是否超过使用期限；
    ' pbIFExpire      :是否授权已过期。
    Public Function AnalysisLicenseThin(ByRef plOnlineUsers As Long, ByRef plMaxUsers As Long, _
        ByRef plMaxProj As Long, ByRef pbIFTimeOut As Boolean, ByRef pbIFExpire As Boolean) As Long
        ' Analyses the license stored in this file rather than one passed in, and keeps only five
        ' of the outputs; the other outputs go to locals that are discarded.
        Dim strLicense As String = ""
        Dim tAnalyse As New clsAnalyse
        Dim usn As String
        Dim expDate As String
        Dim timeOutDate As String
        Dim accessNumb As Integer
        Dim expireDay As Integer
        Dim mssqlNumb As Integer
        Dim toolPermit As Integer
        AnalysisLicenseThin = 0
        ' GetLicense returns a Long, which VB treats as True when it is nonzero, so analysis
        ' happens only when a document exists.
        If Me.GetLicense(strLicense) Then
            ' An empty license returns 0 without calling the analyser, which leaves the ByRef
            ' outputs as the caller passed them.
            If strLicense = "" Then AnalysisLicenseThin = 0 : Exit Function
            ' Arguments follow AnalysisLicense2's order (online users, max projects, max users),
            ' not this method's own parameter order, so plMaxProj and plMaxUsers appear swapped
            ' here on purpose.
            AnalysisLicenseThin = tAnalyse.AnalysisLicense2(strLicense, usn, expDate, timeOutDate, _
                    plOnlineUsers, plMaxProj, plMaxUsers, accessNumb, mssqlNumb, expireDay, toolPermit, _
                    pbIFTimeOut, pbIFExpire)
        End If
        tAnalyse = Nothing

    End Function


    ''' <summary>
    ''' Adds a site or updates one, keyed by site name. It returns 1 in both cases and 0 only when
    ''' there is no document.
    ''' </summary>
    Public Function SetSiteInfo(ByVal mstrSiteName As String, _
        ByVal sDBType As String, _
            ByVal mstrDSN As String, _
            ByVal mstrServer As String, _
            ByVal mstrDbName As String, _
            ByVal mstrUser As String, _
            ByVal mstrPwd As String, _
            ByVal mstrAccessPath As String, _
            ByVal mstrWebFilesPath As String, _
            ByVal mstrAdmin As String, _
            ByVal mstrAdminPwd As String) As Long
        SetSiteInfo = 0
        If objXML Is Nothing Then Exit Function
        Dim objAttr As XmlAttribute
        ' Only the first SITEINF with a matching sitename is found, so adding a name that already
        ' exists updates that site rather than creating a second one.
        Dim objElmt As XmlNode = getSiteListChildNode(mstrSiteName)
        ' The update changes ten attributes but leaves sitename and EstablishTime as they were, so
        ' a site's creation date survives later edits. Each attribute must already exist on the
        ' node.
        If Not objElmt Is Nothing Then
            ' reset siteinfo
            objElmt.Attributes.GetNamedItem("dbtype").Value = sDBType
            objElmt.Attributes.GetNamedItem("dsn").Value = mstrDSN
            objElmt.Attributes.GetNamedItem("server").Value = mstrServer
            objElmt.Attributes.GetNamedItem("dbname").Value = mstrDbName
            objElmt.Attributes.GetNamedItem("user").Value = mstrUser
            objElmt.Attributes.GetNamedItem("pwd").Value = mstrPwd
            objElmt.Attributes.GetNamedItem("accesspath").Value = mstrAccessPath
            objElmt.Attributes.GetNamedItem("webfilespath").Value = mstrWebFilesPath
            objElmt.Attributes.GetNamedItem("admin").Value = mstrAdmin
            objElmt.Attributes.GetNamedItem("adminpwd").Value = mstrAdminPwd
            saveXML(XMLPath, objXML.OuterXml)
            SetSiteInfo = 1
            Exit Function
        End If
        'Add new site info
        objElmt = objXML.CreateElement("SITEINF")
        ' Create sitename's attribute(Must be a string)
        objAttr = objXML.CreateAttribute("sitename")
        ' The new element gets all twelve attributes that GetSiteInfo and GetSiteList later read;
        ' leaving one out would make those readers fail on this site.
        objAttr.Value = mstrSiteName
        ' append sitename to childnode
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("dbtype")
        objAttr.Value = sDBType
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("dsn")
        objAttr.Value = mstrDSN
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("server")
        objAttr.Value = mstrServer
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("dbname")
        objAttr.Value = mstrDbName
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("user")
        objAttr.Value = mstrUser
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("pwd")
        objAttr.Value = mstrPwd
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("accesspath")
        objAttr.Value = mstrAccessPath
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("webfilespath")
        objAttr.Value = mstrWebFilesPath
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("admin")
        objAttr.Value = mstrAdmin
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("adminpwd")
        objAttr.Value = mstrAdminPwd
        objElmt.Attributes.Append(objAttr)
        objAttr = objXML.CreateAttribute("EstablishTime")
        ' The creation date is zero-padded as yyyy-MM-dd; for example, month 3 becomes
        ' Right("003", 2) = "03". This differs from the unpadded AppDate.
        objAttr.Value = Right("0000" & Year(Now()), 4) & "-" & _
                                    Right("00" & Month(Now()), 2) & "-" & _
                                    Right("00" & Day(Now()), 2)
        objElmt.Attributes.Append(objAttr)
        ' addchildelement to parents
        objXML.GetElementsByTagName("SITELIST").Item(0).AppendChild(objElmt)
        ' The new element is attached to the first SITELIST before the save, so it reaches the
        ' file in the same write.
        saveXML(XMLPath, objXML.OuterXml)
        SetSiteInfo = 1
    End Function

    'get siteinfo
    Public Function GetSiteInfo(ByVal sWebName As String, ByRef arrSiteInfo() As String) As Long
        ' Returns 1 and a 12-slot array for a known site; for an unknown site it returns 0 and
        ' sets the array to Nothing.
        GetSiteInfo = 0
        If objXML Is Nothing Then Exit Function
        Dim objElmt As XmlNode = getSiteListChildNode(sWebName)
        ' ReDim(11) gives indexes 0 to 11. The slot order matches the attribute order used in
        ' SetSiteInfo, with the site name at 0 and EstablishTime at 11.
        ReDim arrSiteInfo(11)

        If Not objElmt Is Nothing Then
            arrSiteInfo(0) = sWebName
            arrSiteInfo(1) = objElmt.Attributes.GetNamedItem("dbtype").Value
            arrSiteInfo(2) = objElmt.Attributes.GetNamedItem("dsn").Value
            arrSiteInfo(3) = objElmt.Attributes.GetNamedItem("server").Value
            arrSiteInfo(4) = objElmt.Attributes.GetNamedItem("dbname").Value
            arrSiteInfo(5) = objElmt.Attributes.GetNamedItem("user").Value
            arrSiteInfo(6) = objElmt.Attributes.GetNamedItem("pwd").Value
            arrSiteInfo(7) = objElmt.Attributes.GetNamedItem("accesspath").Value
            arrSiteInfo(8) = objElmt.Attributes.GetNamedItem("webfilespath").Value
            arrSiteInfo(9) = objElmt.Attributes.GetNamedItem("admin").Value
            arrSiteInfo(10) = objElmt.Attributes.GetNamedItem("adminpwd").Value
            arrSiteInfo(11) = objElmt.Attributes.GetNamedItem("EstablishTime").Value

            GetSiteInfo = 1
        Else
            ' Callers must test for Nothing before indexing, because the array sized just above is
            ' thrown away here.
            arrSiteInfo = Nothing
        End If
    End Function

    'get all site infoes
    Public Function GetSiteList(ByRef arrSiteList() As String) As Long
        ' Flattens all sites into one array with twelve fields per site, in the same field order
        ' as GetSiteInfo.
        GetSiteList = 0
        If objXML Is Nothing Then Exit Function
        Dim i As Long = 0

        ' Needs a SITELIST element, and every child of it must be an element that carries all
        ' twelve attributes.
        Dim objE As System.Collections.IEnumerator = objXML.GetElementsByTagName("SITELIST").Item(0).ChildNodes.GetEnumerator
        Dim objItem As Xml.XmlNode
        If objXML.GetElementsByTagName("SITELIST").Item(0).ChildNodes.Count > 0 Then
            ' Site k's field f sits at index 12*k+f. For example, two sites give ReDim(23), which
            ' is 24 slots, and the second site's dbtype is at index 13.
            ReDim arrSiteList(12 * objXML.GetElementsByTagName("SITELIST").Item(0).ChildNodes.Count - 1)
            While objE.MoveNext
                ' The cast to XmlElement requires that SITELIST has only element children; a text
                ' or comment node there would make it throw.
                objItem = CType(objE.Current, XmlElement)
                arrSiteList(i) = objItem.Attributes.GetNamedItem("sitename").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("dbtype").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("dsn").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("server").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("dbname").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("user").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("pwd").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("accesspath").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("webfilespath").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("admin").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("adminpwd").Value
                i += 1
                arrSiteList(i) = objItem.Attributes.GetNamedItem("EstablishTime").Value
                i += 1
            End While
        Else
            arrSiteList = Nothing
        End If
        ' Returns 1 even when there are no sites, so callers must tell the empty case apart by
        ' checking the array for Nothing.
        GetSiteList = 1
    End Function

    ' Get ChildNode
    Public Function getSiteListChildNode(ByVal sWebName As String) As XmlNode
        ' A linear scan of SITELIST's children that returns the first node whose sitename equals
        ' the given name, or Nothing when there is no match or no SITELIST. Every per-site method
        ' looks sites up through here.
        getSiteListChildNode = Nothing
        If objXML Is Nothing Then Exit Function
        Dim objElmt As XmlNode

        ' Checking the count first avoids calling Item(0) on a missing SITELIST.
        If objXML.GetElementsByTagName("SITELIST").Count > 0 Then
            Dim objE As System.Collections.IEnumerator = objXML.GetElementsByTagName("SITELIST").Item(0).ChildNodes.GetEnumerator
            While objE.MoveNext
                objElmt = CType(objE.Current, XmlElement)
                ' Each child is assumed to have a sitename attribute; the comparison uses the VB =
                ' operator on strings.
                If objElmt.Attributes.GetNamedItem("sitename").Value = sWebName Then
                    objElmt = CType(objE.Current, XmlElement)
                    Return objElmt
                End If
            End While
        End If
        getSiteListChildNode = Nothing
    End Function

    ''' <summary>
    ''' Returns 1 after removing the first matching site and saving, or 0 when the name is not
    ''' found.
    ''' </summary>
    Public Function DelSitInfo(ByVal sWebName As String) As Long
        DelSitInfo = 0
        If objXML Is Nothing Then Exit Function
        Dim objElmt As XmlNode = getSiteListChildNode(sWebName)
        If Not objElmt Is Nothing Then
            ' The node is removed through its own parent, which is SITELIST for any node
            ' getSiteListChildNode returns.
            objElmt.ParentNode.RemoveChild(objElmt)
            saveXML(XMLPath, objXML.OuterXml)
            DelSitInfo = 1
        End If
    End Function

    'set password
    Public Function SetPassword(ByVal sWebName As String, ByVal sPassword As String) As Long
        ' Changes only the pwd attribute and saves; returns 0 when the site is unknown.
        SetPassword = 0
        If objXML Is Nothing Then Exit Function
        Dim objElmt As XmlNode = getSiteListChildNode(sWebName)
        If Not objElmt Is Nothing Then
            ' This is the same pwd value that getSiteConnection puts into the PWD part of the
            ' connection string.
            objElmt.Attributes.GetNamedItem("pwd").Value = sPassword
            saveXML(XMLPath, objXML.OuterXml)
            SetPassword = 1
        End If
    End Function

    'get Connection
    Public Function getSiteConnection(ByVal sWebName As String) As String
        ' Returns an empty string for an unknown site or a missing document, and otherwise a
        ' DSN-based connection string.
        getSiteConnection = ""
        If objXML Is Nothing Then Exit Function
        Dim objElmt As XmlNode = getSiteListChildNode(sWebName)
        If Not objElmt Is Nothing Then
            ' Only the dsn, user, pwd and dbname attributes are used, inserted as they are. For
            ' example, dsn "D1", user "u", pwd "p" and dbname "db" give
            ' "DSN=D1;UID=u;PWD=p;database=db".
            getSiteConnection = "DSN=" + objElmt.Attributes.GetNamedItem("dsn").Value + ";UID=" + objElmt.Attributes.GetNamedItem("user").Value + ";PWD=" + objElmt.Attributes.GetNamedItem("pwd").Value + ";database=" + objElmt.Attributes.GetNamedItem("dbname").Value
        End If
    End Function

    ''' <summary>
    ''' Alternative name for getSiteConnection with the same result.
    ''' </summary>
    Public Function siteConnection(ByVal sWebName As String) As String
        Return getSiteConnection(sWebName)
    End Function

    ''' <summary>
    ''' Alternative name for getEstablishTime with the same result.
    ''' </summary>
    Public Function establishTime(ByVal sWebName As String) As String
        Return getEstablishTime(sWebName)
    End Function

    Public ReadOnly Property License() As String
        Get
            ' The property's own return variable is passed ByRef, so GetLicense fills it; it is
            ' empty when there is no document.
            GetLicense(License)
        End Get
    End Property

    Public ReadOnly Property licenseTime() As String
        Get
            ' Filled the same way from GetAppDate, so it holds the date written when the file was
            ' created.
            GetAppDate(licenseTime)
        End Get
    End Property

    '字段混入码编码（旧）
    Public Function DordatraEncode2(ByVal sInput As String, ByVal sKey As String) As String
        ' Uses the caller's key instead of the one used for the configuration file, so text
        ' encoded here can only be decoded with the same key.
        Return New encrypt(encrypt.SymmProvEnum.DES).Encrypting(sInput, sKey)
    End Function

    '字段混入码解码（旧）
    Public Function DordatraDecode2(ByVal sOutput As String, ByVal sKey As String) As String
        ' An empty input returns empty without calling the decryptor at all.
        If sOutput = "" Then Return ""
        Return New encrypt(encrypt.SymmProvEnum.DES).Decrypting(sOutput, sKey)
    End Function

    ''' <summary>
    ''' Returns the zero-padded date stored when the site was first added, or an empty string for an
    ''' unknown site.
    ''' </summary>
    Public Function getEstablishTime(ByVal sWebName As String) As String
        getEstablishTime = ""
        If objXML Is Nothing Then Exit Function
        Dim objElmt As XmlNode = getSiteListChildNode(sWebName)
        If Not objElmt Is Nothing Then
            getEstablishTime = objElmt.Attributes.GetNamedItem("EstablishTime").Value
        End If
    End Function

    ''' <summary>
    ''' Returns the same new GUID both through sGuid and as the result, so either can be used.
    ''' </summary>
    Public Function GetGuid(ByRef sGuid As String) As String
        ' The braces are added around the GUID's default 36-character form, which gives a
        ' 38-character string.
        Dim crtGuid As String = "{" & System.Guid.NewGuid().ToString & "}"
        GetGuid = crtGuid
        sGuid = crtGuid
    End Function

    ''' <summary>
    ''' Builds a machine-derived code from a network adapter's MAC address, works it out once, and
    ''' caches it in msMAC for later reads.
    ''' </summary>
    Public ReadOnly Property MacUSN() As String
        Get
            ' An empty result is not cached, so when no MAC address is found, every read queries
            ' WMI again.
            If msMAC = "" Then
                Dim strMAC As String
                ' Without WMI there is no machine id, as in clsAnalyse.CheckUSN.
                Try
                    ' If the WMI query throws, strMAC is set to empty and the property returns an
                    ' empty string.
                    Dim MncMC As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
                    Dim MocMC As ManagementObjectCollection = MncMC.GetInstances
                    Dim MocItem As ManagementObject
                    For Each MocItem In MocMC
                        ' Each IP-enabled adapter overwrites strMAC, so the last one enumerated
                        ' wins; the colons are removed and the letters uppercased.
                        If CBool(MocItem.Item("IPEnabled")) Then
                            strMAC = UCase(Replace(MocItem.Item("MacAddress").ToString, ":", ""))
                        End If
                    Next
                Catch ex As Exception
                    strMAC = ""
                End Try
                Dim i As Long
                Dim s As String

                MacUSN = ""
                ' Moves each hex character up by one within its own range: 0-8 become 1-9, 9 wraps
                ' to 0, A-E become B-F, and F wraps to A. Other characters pass through unchanged.
                ' For example, "09AF" becomes "10BA".
                For i = 1 To Len(strMAC)
                    s = Mid(strMAC, i, 1)
                    If s >= "0" And s <= "9" Then
                        s = Chr(Asc(s) + 1)
                        ' A digit that was 9 becomes ":" (ASCII 58) after the shift, so it is
                        ' reset to "0". Because the result is always a digit, it cannot also match
                        ' the A-F branch below.
                        If Asc(s) > 57 Then s = "0"
                    End If
                    ' Done as a separate If, so letters are checked after digits; digits never
                    ' reach this branch because they stay digits.
                    If s >= "A" And s <= "F" Then
                        s = Chr(Asc(s) + 1)
                        If Asc(s) > 70 Then s = "A"
                    End If
                    MacUSN = MacUSN & s
                Next
                ' Stores the result so later reads skip both the WMI query and the character
                ' shift.
                msMAC = MacUSN
            Else
                MacUSN = msMAC
            End If

        End Get
    End Property


End Class
