' Wraps Windows DPAPI (ProtectedData) so strings can be encrypted to Base64 text and read back,
' either in memory or through a file. Protect turns the text into UTF-8 bytes, encrypts them and
' Base64-encodes the result. Unprotect undoes those steps in reverse order. The file functions
' only add a write or a read around them. Decryption works only with the same entropy string and
' scope used to encrypt; with CurrentUser, it also needs the same Windows user.
Imports System.Security.Cryptography
Imports System.Text
Public Module DataProtectionExtensions

    Public Function Protect(ByVal ClearText As String,
                             Optional ByVal OptionalEntropy As String = Nothing,
                             Optional ByVal Scope As DataProtectionScope = DataProtectionScope.CurrentUser) As String

        If ClearText Is Nothing Then Throw New ArgumentNullException("clearText")

        Dim clearBytes As Byte() = Encoding.UTF8.GetBytes(ClearText)

        Dim entropyBytes As Byte()
        ' Nothing and an empty string are treated alike, so no extra entropy is passed in either
        ' case.
        If String.IsNullOrEmpty(OptionalEntropy) Then
            entropyBytes = Nothing
        Else
            entropyBytes = Encoding.UTF8.GetBytes(OptionalEntropy)
        End If

        ' DPAPI output is binary, so it is Base64-encoded to be stored as text.
        Return Convert.ToBase64String(ProtectedData.Protect(clearBytes, entropyBytes, Scope))
    End Function

    Public Function Unprotect(ByVal encryptedText As String,
                               Optional ByVal OptionalEntropy As String = Nothing,
                               Optional ByVal Scope As DataProtectionScope = DataProtectionScope.CurrentUser) As String

        If encryptedText Is Nothing Then Throw New ArgumentNullException("encryptedText")

        ' Throws FormatException when the text isn't valid Base64.
        Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedText)

        Dim entropyBytes As Byte()
        If String.IsNullOrEmpty(OptionalEntropy) Then
            entropyBytes = Nothing
        Else
            entropyBytes = Encoding.UTF8.GetBytes(OptionalEntropy)
        End If

        ' Throws CryptographicException when the entropy, scope or user differ from those used by
        ' Protect.
        Dim clearBytes As Byte() = ProtectedData.Unprotect(encryptedBytes, entropyBytes, Scope)
        Return Encoding.UTF8.GetString(clearBytes)
    End Function

    Public Function ProtectDataToFile(ByVal FileName As String,
                                       ByVal ClearText As String,
                                       Optional ByVal OptionalEntropy As String = Nothing,
                                       Optional ByVal Scope As DataProtectionScope = DataProtectionScope.CurrentUser) As Boolean

        Dim protectedText As String
        protectedText = Protect(ClearText, OptionalEntropy, Scope)

        ' False overwrites any existing file, so the file holds only this Base64 text.
        My.Computer.FileSystem.WriteAllText(FileName, protectedText, False)

        ' Always True. A failure surfaces as an exception from Protect or from the write instead.
        Return True
    End Function

    Public Function UnprotectDataFromFile(ByVal FileName As String,
                                           Optional ByVal OptionalEntropy As String = Nothing,
                                           Optional ByVal Scope As DataProtectionScope = DataProtectionScope.CurrentUser) As String

        Dim cipherText As String = My.Computer.FileSystem.ReadAllText(FileName)

        Return Unprotect(cipherText, OptionalEntropy, Scope)
    End Function

End Module
