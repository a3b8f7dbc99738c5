''' <summary>
''' Holds a reference to an installed patch: two GUID identifiers, a name, and when and whether it
''' was installed, with each setter raising a change notification through INPCBase. SysId and ID
''' start as fresh GUIDs, so a new instance is unique before any stored value is assigned.
''' </summary>
Public Class FrameworkPatchReference
    Inherits INPCBase
    ''' <summary>
    ''' reference id into db
    ''' </summary>
    Private pSysId As String = Guid.NewGuid().ToString()
    <System.ComponentModel.ReadOnly(True)>
    Public Property SysId() As String
        Get
            ' Each read reparses the stored text, so the value comes back in lowercase hyphenated
            ' form, and a value that is not a GUID makes the getter throw.
            Return Guid.Parse(pSysId).ToString
        End Get
        Set(value As String)
            pSysId = value
            NotifyChanged("SysId")
        End Set
    End Property

    Private pID As String = Guid.NewGuid().ToString()
    <System.ComponentModel.ReadOnly(True)>
    Public Property ID() As String
        Get
            Return Guid.Parse(pID).ToString
        End Get
        Set(value As String)
            pID = value
            NotifyChanged("ID")
        End Set
    End Property
    Private pName As String
    <System.ComponentModel.ReadOnly(True)>
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(value As String)
            pName = value
            NotifyChanged("Name")
        End Set
    End Property

    Private pInstalledDate As Date
    Public Property InstalledDate() As Date
        Get
            Return pInstalledDate
        End Get
        Set(value As Date)
            pInstalledDate = value
            NotifyChanged("InstalledDate")
        End Set
    End Property
    Private pInstalled As Boolean = False
    Public Property Installed() As Boolean
        Get
            Return pInstalled
        End Get
        Set(value As Boolean)
            pInstalled = value
            NotifyChanged("Installed")
        End Set
    End Property

End Class
