Imports SOLDEREX.COMMON.LOG
Imports System.IO
Imports SOLDEREX.RPA.LIB.ZIP
Imports System.IO.Packaging
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports Newtonsoft.Json

Public Class Utils

    Public Shared Function IsServerAccessible()
        Dim server As String = If(System.Configuration.ConfigurationManager.AppSettings("PingServer"), "packages.example")
        Dim isAccessible As Boolean = False

        Dim pinger As System.Net.NetworkInformation.Ping
        pinger = New System.Net.NetworkInformation.Ping()

        Try
            Dim reply As System.Net.NetworkInformation.PingReply

            reply = pinger.Send(server, 3000)

            If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                isAccessible = True
            End If

        Catch ex As Exception
            ' pinger.Send will throw when DNS hostname does not exist
        Finally
            pinger.Dispose()
        End Try

        Return isAccessible
    End Function

    Public Shared Function GetChecksumBuffered(filePath As String) As String
        Using fileStream As FileStream = File.OpenRead(filePath)
            Using bufferedStream As New BufferedStream(fileStream, 1024 * 32)
                Using sha256 As New Security.Cryptography.SHA256Managed()
                    Dim sha256Checksum As Byte() = sha256.ComputeHash(bufferedStream)
                    Return BitConverter.ToString(sha256Checksum).Replace("-", String.Empty)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Extract the project from the zip file. Return signature validation status and the updated project file location in case an updated .ibot or .ibot.zip file is found
    ''' </summary>
    ''' <param name="projectFolderPath">Local project folder</param>
    ''' <param name="projectZipFilePath">Project zip file downloaded from the server/USB and placed in the project folder</param>
    ''' <param name="codeSigningRequired">Check with Admin config if plugin requires signature validation</param>
    ''' <param name="ignoreCertificateExpiry">Check with Admin config if plugin signature validation needs to be performed even after certificate expiry</param>
    ''' <param name="isSignatureValidated">Stays False if codeSigningRequired is False. Else, value is decided on the basis of success/failure of signature validation</param>
    ''' <param name="automationFilePath">Project file path can change after an updated .ibot or .ibot.zip file is found while extracting the downloaded plugin file</param>
    ''' <remarks></remarks>
    Public Shared Sub ExtractAutomationProject(ByVal projectFolderPath As String, ByVal projectZipFilePath As String, ByVal codeSigningRequired As Boolean, ByVal ignoreCertificateExpiry As Boolean, ByRef isSignatureValidated As Boolean, ByRef automationFilePath As String)

        'Set default signature validation value as failed
        isSignatureValidated = False
        automationFilePath = String.Empty

        'Create a new file object for the needful file to track file in the inner extract loop
        Dim availableAutomationFileInfo As FileInfo = Nothing

        'Extract zip file
        'Continue extracting zip file loop till needful file is not found in the extract loop
        'If needful file is not found then initiate the extract loop for the new updated zip file downloaded while extracting
        For level As Integer = 0 To 2
            'No need to execute file signature validation if file signature has already been validated
            If codeSigningRequired And isSignatureValidated = False Then
                'Check if zip file signature is valid
                isSignatureValidated = ValidateFileSignature(projectZipFilePath, ignoreCertificateExpiry)
            End If

            'Extract ibot/zip file from the directory
            Using availableAutomationZipFile As New ZipFile(projectZipFilePath)
                availableAutomationZipFile.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                availableAutomationZipFile.ExtractAll(projectFolderPath)
            End Using

            'Find if .ibot file is extracted form the zip file.
            availableAutomationFileInfo = (New DirectoryInfo(projectFolderPath)).EnumerateFiles("*.ibot").OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault

            'Exit loop if self project needful file found
            If availableAutomationFileInfo IsNot Nothing Then Exit For

            'Find if .zip file is extracted form the zip file.
            Dim updatedZipFile As FileInfo = (New DirectoryInfo(projectFolderPath)).EnumerateFiles("*.zip").OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault

            'Exit loop if no updated zip file found
            If updatedZipFile Is Nothing Then Exit For

            'Updated zip file found. Continue extracting the zip file
            'Create a new project folder to avoid overwrite issues while extracting zip files multiple level deep
            projectFolderPath = Path.Combine(projectFolderPath, "__FILES_" & Date.Now.ToString("HHmmss"))
            projectZipFilePath = updatedZipFile.FullName
        Next

        'Automation file available. Set automation file path
        If availableAutomationFileInfo IsNot Nothing Then
            automationFilePath = availableAutomationFileInfo.FullName
        End If

    End Sub

    ''' <summary>
    ''' Validate zip file signature against the certificates available in the Personal store
    ''' </summary>
    ''' <param name="zipFilePath">Zip file location path</param>
    ''' <param name="IgnoreCertificateExpiry">If the zip validation should be considered if certificate was expired but the package was signed before expiry</param>
    ''' <returns>Boolean:True - zip signature is valid</returns>
    ''' <remarks></remarks>
    Private Shared Function ValidateFileSignature(zipFilePath As String, IgnoreCertificateExpiry As Boolean) As Boolean
        Using pkg As Package = Package.Open(zipFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim manager As New PackageDigitalSignatureManager(pkg)
            If manager.IsSigned = True Then
                Dim signature As PackageDigitalSignature = manager.Signatures(0)

                'Check certificate in every available certificate in the Personal certificate store to see if needful certificate is available for the signature validation
                Dim verifyResult As VerifyResult = VerifyResult.InvalidSignature
                Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)

                For Each c As X509Certificate2 In store.Certificates
                    '1. If the validation should be considered if certificate was expired but the package was signed before expiry
                    '2. If certificate is still valid
                    If IgnoreCertificateExpiry Or (Date.Now >= c.NotBefore And Date.Now <= c.NotAfter) Then
                        verifyResult = signature.Verify(c)

                        'validation success. No need to verify more certificates. 
                        If verifyResult = VerifyResult.Success Then
                            Exit For
                        End If

                    End If
                Next

                Return (verifyResult = VerifyResult.Success)
            End If
        End Using

        Return False
    End Function

    Public Shared Function JsonDeserialize(data As String, objType As Type)
        Return JsonConvert.DeserializeObject(data, objType)
    End Function

End Class
