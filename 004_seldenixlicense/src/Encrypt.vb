Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class encrypt

    Public Enum SymmProvEnum
        DES
        RC2
        Rijndael
        TripleDES
    End Enum

    Private mobjCryptoService As SymmetricAlgorithm

    Private sKey As String = "YOUR_ENCRYPTION_KEY"

    Sub New()
        Me.New(SymmProvEnum.DES)
    End Sub

    Sub New(ByVal NetSelected As SymmProvEnum)
        Select Case NetSelected
            Case SymmProvEnum.DES
                mobjCryptoService = New DESCryptoServiceProvider
            Case SymmProvEnum.RC2
                mobjCryptoService = New RC2CryptoServiceProvider
            Case SymmProvEnum.Rijndael
                mobjCryptoService = New RijndaelManaged
            Case SymmProvEnum.TripleDES
                mobjCryptoService = New TripleDESCryptoServiceProvider
        End Select

    End Sub

    Public Sub SymmCrypto(ByVal ServiceProvider As SymmetricAlgorithm)

        mobjCryptoService = ServiceProvider

    End Sub

    Private Function GetLegalKey(ByVal Key As String) As Byte()
        'Trim key if length exceeds maximum key length
        'Pad key with space if length too short
        'Convert key to a byte array

        Dim sTemp As String = Key
        Dim iKeyLen As Integer

        mobjCryptoService.GenerateKey()
        Dim bytTemp() As Byte = mobjCryptoService.Key
        iKeyLen = bytTemp.Length
        If sTemp.Length > iKeyLen Then
            sTemp = sTemp.Substring(0, iKeyLen)
        ElseIf sTemp.Length < iKeyLen Then
            sTemp = sTemp.PadRight(iKeyLen, " ")
        End If

        Return ASCIIEncoding.ASCII.GetBytes(sTemp)
    End Function

    Private Function GetLegalIV() As Byte()
        'Trim IV if length exceeds maximum IV length
        'Pad IV with space if length too short
        'Convert IV to byte array
        Dim sTemp As String = "YOUR_ENCRYPTION_IV"
        Dim iKeyLen As Integer

        mobjCryptoService.GenerateIV()
        Dim bytTemp() As Byte = mobjCryptoService.IV
        iKeyLen = bytTemp.Length
        If sTemp.Length > iKeyLen Then
            sTemp = sTemp.Substring(0, iKeyLen)
        ElseIf sTemp.Length < iKeyLen Then
            sTemp = sTemp.PadRight(iKeyLen, " ")
        End If

        Return ASCIIEncoding.ASCII.GetBytes(sTemp)
    End Function

    Public Function Encrypting(ByVal Source As String, ByVal Key As String) _
    As String

        'Convert strings into byte arrays
        Dim bytIn() As Byte = System.Text.Encoding.UTF8.GetBytes(Source)

        'Create a MemoryStream so that the process can be 
        'done without I/O files
        Dim ms As New System.IO.MemoryStream
        Dim bytOut() As Byte

        'set the private key
        mobjCryptoService.Key = GetLegalKey(Key)
        mobjCryptoService.IV = GetLegalIV()

        'Create objects for encryption
        Dim icTran As ICryptoTransform
        icTran = mobjCryptoService.CreateEncryptor()

        Dim cs As New System.Security.Cryptography.CryptoStream(ms, icTran, CryptoStreamMode.Write)
        cs.Write(bytIn, 0, bytIn.Length)
        cs.FlushFinalBlock()
        ms.Close()

        bytOut = ms.ToArray

        'Convert into Base64 so that the result can be used in xml
        Return System.Convert.ToBase64String(bytOut)
    End Function

    Public Function Encrypting(ByVal Source As String) As String
        Return Encrypting(Source, sKey)
    End Function

    Public Function Decrypting(ByVal Source As String, ByVal Key As String) As String
        'Convert base64-encoded string to a byte array
        Dim bytIn As Byte() = Convert.FromBase64String(Source)

        'Create a MemoryStream so that the process can be done
        'without any I/O files
        Dim ms As New System.IO.MemoryStream(bytIn, 0, bytIn.Length)
        Dim cs As CryptoStream
        Dim icTran As ICryptoTransform

        'set the private key
        mobjCryptoService.Key = GetLegalKey(Key)
        mobjCryptoService.IV = GetLegalIV()

        'Create objects for decryption
        icTran = mobjCryptoService.CreateDecryptor()
        cs = New System.Security.Cryptography.CryptoStream(ms, icTran, Security.Cryptography.CryptoStreamMode.Read)
        'Return the results of string from the reading the stream
        Dim sr As New System.IO.StreamReader(cs)
        Return sr.ReadToEnd()

    End Function

    Public Function Decrypting(ByVal Source As String) As String
        Return Decrypting(Source, sKey)
    End Function

End Class
