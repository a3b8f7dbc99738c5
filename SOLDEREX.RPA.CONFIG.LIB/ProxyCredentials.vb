' Keeps a proxy address, user name and password, and applies them as the process-wide default web
' proxy. In memory the password is a SecureString. It is persisted only as ProtectedPassword: a
' Base64 string of DPAPI-encrypted UTF-16 bytes scoped to the current Windows user, so only that
' user can decrypt it. Setting SecurePassword re-encrypts immediately, while reading it decrypts
' lazily from ProtectedPassword.
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Xml.Serialization

Public Class ProxyCredentials
    Inherits INPCBase

    Private pAddress As String = String.Empty
    Public Property Address As String
        Get
            Return pAddress
        End Get
        Set(value As String)
            pAddress = value
            NotifyChanged("Address")
        End Set
    End Property
    Private pUsername As String = String.Empty
    Public Property Username As String
        Get
            Return pUsername
        End Get
        Set(value As String)
            pUsername = value
            NotifyChanged("Username")
        End Set
    End Property


    Private pSecurePassword As SecureString = Nothing
    <JsonIgnore(), XmlIgnore()>
    Public Property SecurePassword As SecureString
        Get
            ' Decrypts only when nothing is cached. A failure yields Nothing, so the next read
            ' tries again.
            If pSecurePassword Is Nothing Then
                pSecurePassword = UnprotectPassword()
            End If
            Return pSecurePassword
        End Get
        Set(value As SecureString)
            pSecurePassword = value
            ' Keeps the stored form in step with the password. A Nothing or empty password
            ' produces String.Empty.
            pProtectedPassword = ProtectPassword()
        End Set
    End Property
    Private Function ProtectPassword() As String
        Try
            If pSecurePassword IsNot Nothing AndAlso pSecurePassword.Length > 0 Then
                ' Passes Nothing as entropy, so the current-user scope is the only thing tying the
                ' data to an account.
                Dim protectedBytes As Byte() = ProtectedData.Protect(Encoding.Unicode.GetBytes(SecureStringToString(pSecurePassword)), Nothing, DataProtectionScope.CurrentUser)
                Return Convert.ToBase64String(protectedBytes)
            End If
        Catch ex As Exception
        End Try
        ' Any failure or an empty password returns an empty string, which UnprotectPassword later
        ' treats as no password.
        Return String.Empty
    End Function
    Private Function UnprotectPassword() As SecureString
        Try
            If Not String.IsNullOrEmpty(ProtectedPassword) Then
                Dim protectedBytes = Convert.FromBase64String(ProtectedPassword)
                Dim rawData = ProtectedData.Unprotect(protectedBytes, Nothing, DataProtectionScope.CurrentUser)
                Return StringToSecureString(Encoding.Unicode.GetString(rawData))
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Private pProtectedPassword As String
    ''' <summary>
    ''' This is the member that gets serialized. Its plain setter lets deserialization restore the
    ''' value without decrypting it.
    ''' </summary>
    Public Property ProtectedPassword As String
        Get
            Return pProtectedPassword
        End Get
        Set(value As String)
            pProtectedPassword = value
        End Set
    End Property

    Private Function SecureStringToString(value As SecureString) As String
        Dim ptr As IntPtr = IntPtr.Zero
        Try
            ptr = Marshal.SecureStringToGlobalAllocUnicode(value)
            ' Copies the text into a managed string. The Finally block zeroes and frees the
            ' unmanaged buffer.
            Return Marshal.PtrToStringUni(ptr)
        Finally
            Marshal.ZeroFreeGlobalAllocUnicode(ptr)
        End Try
    End Function

    Private Function StringToSecureString(Text As String) As SecureString
        ' Empty text gives Nothing rather than an empty SecureString.
        If Not String.IsNullOrEmpty(Text) Then

            Dim result As SecureString = New SecureString
            For Each c As Char In Text
                result.AppendChar(c)
            Next
            Return result
        Else

            Return Nothing
        End If
    End Function
    Public Sub SetProxy()
        ' Starts from the system proxy and default credentials, which are used unchanged when no
        ' address is set.
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        Dim credential As ICredentials = CredentialCache.DefaultCredentials
        If Not String.IsNullOrEmpty(Address) Then
            Try
                ' True makes the proxy bypass local addresses. An address that does not parse as a
                ' Uri throws, the Catch swallows it, and the defaults remain.
                proxy = New WebProxy(New Uri(Address), True)
                ' An explicit credential is used only when a user name and a non-empty password
                ' are both present. Otherwise the default credentials stay.
                If Not String.IsNullOrEmpty(Username) AndAlso SecurePassword IsNot Nothing AndAlso SecurePassword.Length > 0 Then
                    credential = New NetworkCredential(Username, SecurePassword)
                End If

            Catch ex As Exception
            End Try
        End If
        proxy.Credentials = credential
        ' Changes the default proxy for every later WebRequest in the process.
        WebRequest.DefaultWebProxy = proxy
    End Sub
End Class
