' Stand-in for the install program (not part of the source): writes a site's settings into
' promise.xml through seldenix.license.clsLicense.SetSiteInfo, as the install did.
' install <promise.xml> <site name> <database file> [user] [password]
Module install
    Sub Main(ByVal args() As String)
        Dim oLicense As New seldenix.license.clsLicense(args(0))
        Dim sUser As String = If(args.Length > 3, args(3), "sa")
        Dim sPwd As String = If(args.Length > 4, args(4), "")
        oLicense.SetSiteInfo(args(1), "SQL SERVER", args(1), "127.0.0.1", args(2), sUser, sPwd, "", "", "admin", "")
    End Sub
End Module
