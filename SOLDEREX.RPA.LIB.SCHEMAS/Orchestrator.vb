' Holds process-wide settings for talking to an orchestrator service: address, robot and process
' identifiers, credentials and certificate, current queue and work item, project type and
' authentication mode. One shared instance, created by the class's shared initializer, is reached
' through Current. The constructor is public, so any other instance keeps its own separate values.
' Most setters raise PropertyChanged through NotifyChanged. JobId, AuthToken, DomainID,
' IsRunningFromStudio and AuthenticationMode store silently, so bound views do not see those
' changes.
Imports System.ComponentModel
Imports System.Xml.Serialization
Public Class Orchestrator
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every reader of Current gets this one object, so a value written through Current in one
    ''' place is what all other code reading Current sees.
    ''' </summary>
    Private Shared _current As Orchestrator = New Orchestrator
    Public Shared ReadOnly Property Current As Orchestrator
        Get
            Return _current
        End Get
    End Property

    Private _URL As String = String.Empty
    Public Property URL As String
        Get
            Return _URL
        End Get
        Set(value As String)
            _URL = value
            NotifyChanged("URL")
        End Set
    End Property

    Private _RoboID As String = String.Empty
    Public Property RoboID As String
        Get
            Return _RoboID
        End Get
        Set(value As String)
            _RoboID = value
            NotifyChanged("RoboID")
        End Set
    End Property

    Private _AuthCert As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing
    Public Property AuthCert As System.Security.Cryptography.X509Certificates.X509Certificate
        Get
            Return _AuthCert
        End Get
        Set(value As System.Security.Cryptography.X509Certificates.X509Certificate)
            _AuthCert = value
            NotifyChanged("AuthCert")
        End Set
    End Property

    Private _ProcessID As String = String.Empty
    Public Property ProcessID As String
        Get
            Return _ProcessID
        End Get
        Set(value As String)
            _ProcessID = value
            NotifyChanged("ProcessID")
        End Set
    End Property

    Private _ProcessAccessID As String = String.Empty
    Public Property ProcessAccessID As String
        Get
            Return _ProcessAccessID
        End Get
        Set(value As String)
            _ProcessAccessID = value
            NotifyChanged("ProcessAccessID")
        End Set
    End Property

    ''' <summary>
    ''' Has no initializer, so JobId starts as Nothing, unlike the other string settings here, which
    ''' start as String.Empty.
    ''' </summary>
    Private _jobId As String
    Public Property JobId As String
        Get
            Return _jobId
        End Get
        Set(value As String)
            _jobId = value
        End Set
    End Property

    Private _ClientSecret As String = String.Empty
    Public Property ClientSecret As String
        Get
            Return _ClientSecret
        End Get
        Set(value As String)
            _ClientSecret = value
            NotifyChanged("ClientSecret")
        End Set
    End Property

    Private _RobotType As String = String.Empty

    Public Property RobotType As String
        Get
            Return _RobotType
        End Get
        Set(value As String)
            _RobotType = value
            NotifyChanged("RobotType")
        End Set
    End Property

    Private _CurrentQueue As String = String.Empty
    Public Property CurrentQueue As String
        Get
            Return _CurrentQueue
        End Get
        Set(value As String)
            _CurrentQueue = value
            NotifyChanged("CurrentQueue")
        End Set
    End Property

    Private _CurrentWorkItem As Object = Nothing
    ''' <summary>
    ''' Untyped, so any object can be stored; readers must cast it back to whatever type the writer
    ''' used.
    ''' </summary>
    Public Property CurrentWorkItem As Object
        Get
            Return _CurrentWorkItem
        End Get
        Set(value As Object)
            _CurrentWorkItem = value
            NotifyChanged("CurrentWorkItem")
        End Set
    End Property

    Private _CurrentWorkItemID As String = String.Empty
    Public Property CurrentWorkItemID As String
        Get
            Return _CurrentWorkItemID
        End Get
        Set(value As String)
            _CurrentWorkItemID = value
            NotifyChanged("CurrentWorkItemID")
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing, so code reading AuthToken before a token is assigned must handle that
    ''' case.
    ''' </summary>
    Private pAuthToken As OrchAuthToken
    Public Property AuthToken As OrchAuthToken
        Get
            Return pAuthToken
        End Get
        Set(ByVal value As OrchAuthToken)
            pAuthToken = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to NOTHINGASZERO, the zero member, which is also what a never-assigned ProjectTypes
    ''' value holds.
    ''' </summary>
    Private pProcessType As ProjectTypes = ProjectTypes.NOTHINGASZERO
    ''' <summary>
    ''' The type of processes.
    ''' </summary>
    Public Property ProcessType() As ProjectTypes
        Get
            Return pProcessType
        End Get
        Set(ByVal value As ProjectTypes)
            pProcessType = value
            NotifyChanged("ProcessType")
        End Set
    End Property

    Private pDomainID As String = String.Empty
    Public Property DomainID As String
        Get
            Return pDomainID
        End Get
        Set(value As String)
            pDomainID = value
        End Set
    End Property


    Private pIsImpersonationEnabled As Boolean = False
    Public Property IsImpersonationEnabled As Boolean
        Get
            Return pIsImpersonationEnabled
        End Get
        Set(value As Boolean)
            pIsImpersonationEnabled = value
            NotifyChanged("IsImpersonationEnabled")
        End Set
    End Property

    Private pIsRunningFromStudio As Boolean = False
    ''' <summary>
    ''' Tells whether a process/application was launched from studio
    ''' with debug/execute buttons or from the robot executor.
    ''' </summary>
    Public Property IsRunningFromStudio As Boolean
        Get
            Return pIsRunningFromStudio
        End Get
        Set(ByVal value As Boolean)
            pIsRunningFromStudio = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to OAuth, and later changes raise no notification.
    ''' </summary>
    Private _AuthenticationMode As AuthenticationModes = AuthenticationModes.OAuth
    Public Property AuthenticationMode As AuthenticationModes
        Get
            Return _AuthenticationMode
        End Get
        Set(value As AuthenticationModes)
            _AuthenticationMode = value
        End Set
    End Property


#Region "NOTIFY CHANGED"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises one PropertyChanged per name in the order given: NotifyChanged("URL", "RoboID")
    ''' raises two events, and a call with no names raises none. Names are not checked against real
    ''' properties.
    ''' </summary>
    Public Overridable Sub NotifyChanged(ParamArray propertyNames As String())
        For Each propertyName As String In propertyNames
            OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

    ''' <summary>
    ''' Every notification passes through here, so an override intercepts all of them; with no
    ''' subscribers RaiseEvent does nothing.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

#End Region

    ''' <summary>
    ''' Explicit numbers keep each member's value fixed regardless of declaration order; zero
    ''' belongs to NOTHINGASZERO, the ProcessType default.
    ''' </summary>
    Public Enum ProjectTypes
        NOTHINGASZERO = 0
        RPA = 1
        DPA = 2
        SKILL = 3
        CHATBOT = 4
    End Enum
End Class
