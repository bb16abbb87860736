' Hashes text with a chosen algorithm and returns the digest as Base64. Each public function
' creates the matching hash provider and hands it to HashData. HashData turns the text into ASCII
' bytes, hashes them and encodes the result.
Imports System.Text
Imports System.Security.Cryptography



Public Class XCrypto
    Private Shared Function HashData(ByVal algo As HashAlgorithm, ByVal data As String) As String
        ' ASCII encoding replaces characters outside 0–127 with '?', so strings that differ only
        ' in such characters hash the same.
        Dim bytes() As Byte = ASCIIEncoding.ASCII.GetBytes(data)
        Dim hash() As Byte = algo.ComputeHash(bytes)
        ' Encodes the whole digest; for example, SHA256's 32 bytes become 44 Base64 characters.
        Return Convert.ToBase64String(hash, 0, hash.Length)
    End Function

    Public Shared Function [SHA](ByVal txt As String) As String
        Dim algo As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
        Return XCrypto.HashData(algo, txt)
    End Function


    Public Shared Function [MD5](ByVal txt As String) As String
        Dim algo As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
        Return XCrypto.HashData(algo, txt)
    End Function

    Public Shared Function [SHA256](ByVal txt As String) As String
        Dim algo As SHA256Managed = New SHA256Managed
        Return XCrypto.HashData(algo, txt)
    End Function
    Public Shared Function [SHA384](ByVal txt As String) As String
        Dim algo As SHA384Managed = New SHA384Managed
        Return XCrypto.HashData(algo, txt)
    End Function
    Public Shared Function [SHA512](ByVal txt As String) As String
        Dim algo As SHA512Managed = New SHA512Managed
        Return XCrypto.HashData(algo, txt)
    End Function

End Class
