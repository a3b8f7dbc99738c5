' Holds one release of a plugin: its version text and build number, release details, the archive
' Signature, install state and the patches it needs. Each setter stores the value and calls
' NotifyChanged with the property name. FrameworkPlugin reads Version and Signature to place and
' verify the install, and writes Installed and InstalledDate back.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class FrameworkPluginVersion
    Inherits INPCBase

    ''' <summary>
    ''' Each new record gets a fresh GUID. The getter parses and re-formats the stored text, so
    ''' braces or upper-case hex come back in lower-case hyphenated form, and text that is not a
    ''' GUID throws on read.
    ''' </summary>
    Private pSysId As String = System.Guid.NewGuid.ToString
    <[ReadOnly](True)>
    Public Property SysId As String
        Get
            Return System.Guid.Parse(Me.pSysId).ToString
        End Get
        Set(value As String)
            Me.pSysId = value
            Me.NotifyChanged("SysId")
        End Set
    End Property

    Private pVersion As String
    <[ReadOnly](True)>
    Public Property Version As String
        Get
            Return Me.pVersion
        End Get
        Set(value As String)
            Me.pVersion = value
            Me.NotifyChanged("Version")
        End Set
    End Property

    Dim _BuildNumber As Integer = 0
    <[ReadOnly](True)>
    Public Property BuildNumber As Integer
        Get
            Return Me._BuildNumber
        End Get
        Set(value As Integer)
            Me._BuildNumber = value
            Me.NotifyChanged("BuildNumber")
        End Set
    End Property

    <[ReadOnly](True)>
    Public ReadOnly Property VersionWithBuildNumber As String
        Get
            ' Pads the build number to at least four digits: Version "2.1" with BuildNumber 7
            ' gives "2.1.0007", while 12345 prints in full as "2.1.12345".
            Return Version & "." & BuildNumber.ToString("D4")
        End Get
    End Property


    Private pReleaseDate As Date = Date.Now()
    <[ReadOnly](True)>
    Public Property ReleaseDate As Date
        Get
            Return Me.pReleaseDate
        End Get
        Set(value As Date)
            Me.pReleaseDate = value
            Me.NotifyChanged("ReleaseDate")
        End Set
    End Property

    Private pReleaseNotes As String
    <[ReadOnly](True)>
    Public Property ReleaseNotes As String
        Get
            Return Me.pReleaseNotes
        End Get
        Set(value As String)
            Me.pReleaseNotes = value
            Me.NotifyChanged("ReleaseNotes")
        End Set
    End Property

    Private pSignature As String
    <[ReadOnly](True), Browsable(False)>
    Public Property Signature As String
        Get
            Return Me.pSignature
        End Get
        Set(value As String)
            ' Upper-cased on assignment, so marker lookups compare against this form. Nothing
            ' cannot be assigned.
            Me.pSignature = value.ToUpper()
            Me.NotifyChanged("Signature")
        End Set
    End Property

    ''' <summary>
    ''' Holds Date's default value until an install sets it.
    ''' </summary>
    Private pInstalledDate As Date
    Public Property InstalledDate As Date
        Get
            Return Me.pInstalledDate
        End Get
        Set(value As Date)
            Me.pInstalledDate = value
            Me.NotifyChanged("InstalledDate")
        End Set
    End Property

    Private pInstalled As Boolean = False
    Public Property Installed As Boolean
        Get
            Return Me.pInstalled
        End Get
        Set(value As Boolean)
            Me.pInstalled = value
            Me.NotifyChanged("Installed")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, unlike the plugin's own Visible.
    ''' </summary>
    Private pVisible As Boolean = False
    Public Property Visible As Boolean
        Get
            Return Me.pVisible
        End Get
        Set(value As Boolean)
            Me.pVisible = value
            Me.NotifyChanged("Visible")
        End Set
    End Property


    ''' <summary>
    ''' Matched by ID against the host's dependencies during plugin sync. Each reference whose patch
    ''' is installed by that sync gets Installed and InstalledDate set.
    ''' </summary>
    Property References As New ObservableCollection(Of FrameworkPatchReference)
End Class
