''' <summary>
''' Holds the splash screen's bindable state. Each setter stores its value and then raises
''' PropertyChanged for that property, even when the value is unchanged. IsIndeterminate and
''' Progress also set ShowProgress, so whichever of them was set last decides whether progress is
''' visible.
''' </summary>
Public Class SplashScreenModel
    Inherits INPCBase


    Private _message As String = String.Empty
    Public Property Message As String
        Get
            Return _message
        End Get
        Set
            _message = Value
            NotifyChanged("Message")
        End Set
    End Property

    Private _ProgressMessage As String = String.Empty
    Public Property ProgressMessage As String
        Get
            Return _ProgressMessage
        End Get
        Set
            _ProgressMessage = Value
            NotifyChanged("ProgressMessage")
        End Set
    End Property

    Private _ShowAnimation As Boolean = False
    Public Property ShowAnimation As Boolean
        Get
            Return _ShowAnimation
        End Get
        Set
            _ShowAnimation = Value
            NotifyChanged("ShowAnimation")
        End Set
    End Property

    Private _IsIndeterminate As Boolean = False
    Public Property IsIndeterminate As Boolean
        Get
            Return _IsIndeterminate
        End Get
        Set
            _IsIndeterminate = Value
            NotifyChanged("IsIndeterminate")
            ' Setting IsIndeterminate to True shows progress. Setting it to False hides progress,
            ' even while Progress is still between 1 and 99.
            ShowProgress = Value
        End Set
    End Property

    Private _ShowProgress As Boolean = False
    Public Property ShowProgress As Boolean
        Get
            Return _ShowProgress
        End Get
        Set
            _ShowProgress = Value
            NotifyChanged("ShowProgress")
        End Set
    End Property

    Private _InstanceDetails As String = String.Empty
    Public Property InstanceDetails As String
        Get
            Return _InstanceDetails
        End Get
        Set
            _InstanceDetails = Value
            NotifyChanged("InstanceDetails")
        End Set
    End Property

    Private _Progress As Integer = 0

    Public Property Progress As Integer
        Get
            Return _Progress
        End Get
        Set(value As Integer)
            ' Example: 0 leaves ShowProgress as it was, 40 turns it on, and 100 or more ends with
            ' it off. Negative values are stored without touching ShowProgress.
            _Progress = value
            If value > 0 AndAlso Not ShowProgress Then
                ShowProgress = True
            End If
            If value >= 100 AndAlso ShowProgress Then
                ShowProgress = False
            End If
            ' This fires after any ShowProgress change, so listeners see the visibility update
            ' before the new Progress value.
            NotifyChanged("Progress")
        End Set
    End Property
End Class
