' Holds the ports of a method-editor node: static ports, input and output data ports and
' control-out ports, plus a name, a name-override flag and an in-memory object instance. Six
' Command objects are exposed read-only and hidden from XML serialization and property grids.
' WithEvents and Handles bind them to overridable handlers that add or remove ports. Add handlers
' name the new port from the command parameter, or "Name" when it is Nothing. ClearData wipes
' runtime port values but keeps the port definitions.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports SOLDEREX.VISUALLANGUAGE.SCHEMAS
Public Class MethodEditorDataTypeBaseClass
Inherits DefaultBaseClass


#Region "Automation Object Instance"
    ''' <summary>
    ''' XmlIgnore keeps this out of the serialized form, so after XML deserialization it is Nothing
    ''' until something assigns it again.
    ''' </summary>
    Private _AutxObjectInstance As Object = Nothing
    <XmlIgnore>
    Public Property AutxObjectInstance As Object
        Get
            Return _AutxObjectInstance
        End Get
        Set(value As Object)
            _AutxObjectInstance = value
        End Set
    End Property
#End Region

#Region "Static Ports"
    ''' <summary>
    ''' Each port collection is created with the object, so Add works on a fresh instance. Its
    ''' setter swaps the whole collection without NotifyChanged, unlike Name and OverrideMethodName.
    ''' </summary>
    Private _StaticPorts As ObservableCollection(Of MethodEditorStaticTypeParam) = New ObservableCollection(Of MethodEditorStaticTypeParam)
    Public Property StaticPorts As ObservableCollection(Of MethodEditorStaticTypeParam)
        Get
            Return _StaticPorts
        End Get
        Set(value As ObservableCollection(Of MethodEditorStaticTypeParam))
            _StaticPorts = value
        End Set
    End Property

#End Region

#Region "Input Ports"
    Private _InputPorts As ObservableCollection(Of MethodEditorDataTypeParam) = New ObservableCollection(Of MethodEditorDataTypeParam)
    Public Property InputPorts As ObservableCollection(Of MethodEditorDataTypeParam)
        Get
            Return _InputPorts
        End Get
        Set(value As ObservableCollection(Of MethodEditorDataTypeParam))
            _InputPorts = value
        End Set
    End Property

    ''' <summary>
    ''' Compares with String.Equals, which is exact and case-sensitive. With duplicate names the
    ''' first port in list order wins, and with no match it returns Nothing. Every port's Name must
    ''' be non-Nothing because Equals is called on it.
    ''' </summary>
    Protected Friend Function GetInputPortByName(Name As String) As MethodEditorDataTypeParam
        Return InputPorts.Where(Function(p) p.Name.Equals(Name)).FirstOrDefault
    End Function

#End Region

#Region "Output Ports"
    Private _OutputPorts As ObservableCollection(Of MethodEditorDataTypeParam) = New ObservableCollection(Of MethodEditorDataTypeParam)
    Public Property OutputPorts As ObservableCollection(Of MethodEditorDataTypeParam)
        Get
            Return _OutputPorts
        End Get
        Set(value As ObservableCollection(Of MethodEditorDataTypeParam))
            _OutputPorts = value
        End Set
    End Property

    ''' <summary>
    ''' Same lookup rules as GetInputPortByName, applied to OutputPorts.
    ''' </summary>
    Protected Friend Function GetOutputPortByName(Name As String) As MethodEditorDataTypeParam
        Return OutputPorts.Where(Function(p) p.Name.Equals(Name)).FirstOrDefault
    End Function

#End Region
#Region "Control Out Ports"
    ''' <summary>
    ''' Control-out ports are created with a name only; unlike data ports they get no type here.
    ''' </summary>
    Private _ControlOutPorts As ObservableCollection(Of MethodEditorControlTypeParam) = New ObservableCollection(Of MethodEditorControlTypeParam)
    Public Property ControlOutPorts As ObservableCollection(Of MethodEditorControlTypeParam)
        Get
            Return _ControlOutPorts
        End Get
        Set(value As ObservableCollection(Of MethodEditorControlTypeParam))
            _ControlOutPorts = value
        End Set
    End Property

#End Region

#Region "Override Name"
    ''' <summary>
    ''' Both setters raise PropertyChanged, so bound views refresh when the override flag or the
    ''' name changes.
    ''' </summary>
    Private _OverrideMethodName As Boolean = False
    Public Property OverrideMethodName As Boolean
        Get
            Return _OverrideMethodName
        End Get
        Set(value As Boolean)
            _OverrideMethodName = value
            NotifyChanged("OverrideMethodName")
        End Set
    End Property

    Private _Name As String = String.Empty
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyChanged("Name")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Goes through each port's Value setter, which converts and notifies. Any exception from one
    ''' port is swallowed, so the remaining ports are still cleared. Names, types and the
    ''' collections themselves stay as they are.
    ''' </summary>
    Public Sub ClearData()
        For Each p As MethodEditorDataTypeParam In Me.InputPorts
            Try
                p.Value = Nothing
            Catch ex As Exception

            End Try
        Next
        For Each p As MethodEditorDataTypeParam In Me.OutputPorts
            Try
                p.Value = Nothing
            Catch ex As Exception

            End Try
        Next
    End Sub

#Region "COMMANDS"

#Region "Add Input Port"
    ''' <summary>
    ''' Names are not checked for uniqueness: two parameterless adds create two input ports both
    ''' called "Name", and GetInputPortByName("Name") then returns the first. The new port starts
    ''' with the Object type from GetType(Object).ToXType.
    ''' </summary>
    Public Overridable Sub OnAddInputPortCommand(param As Object) Handles pCmdAddInputPort.OnCommand
        Dim portName As String = String.Empty
        If Not IsNothing(param) Then
            portName = CType(param, String)
        Else
            portName = "Name"
        End If
        Me.InputPorts.Add(New MethodEditorDataTypeParam With {.Name = portName, .Type = GetType(Object).ToXType})
    End Sub
#End Region
#Region "Delete Input Port"
    ''' <summary>
    ''' Removes the given port object from InputPorts. A port not in the list leaves it unchanged,
    ''' and a parameter that is not a MethodEditorDataTypeParam fails the cast.
    ''' </summary>
    Public Overridable Sub OnDeleteInputPortCommand(param As Object) Handles pCmdDeleteInputPort.OnCommand
        If Not IsNothing(param) Then
            Me.InputPorts.Remove(CType(param, MethodEditorDataTypeParam))
        End If
    End Sub
#End Region

#Region "Add Output Port"
    ''' <summary>
    ''' Same naming rules as OnAddInputPortCommand, adding to OutputPorts.
    ''' </summary>
    Public Overridable Sub OnAddOutputPortCommand(param As Object) Handles pCmdAddOutputPort.OnCommand
        Dim portName As String = String.Empty
        If Not IsNothing(param) Then
            portName = CType(param, String)
        Else
            portName = "Name"
        End If
        Me.OutputPorts.Add(New MethodEditorDataTypeParam With {.Name = portName, .Type = GetType(Object).ToXType})
    End Sub
#End Region
#Region "Delete Output Port"
    ''' <summary>
    ''' Same removal rules as OnDeleteInputPortCommand, applied to OutputPorts.
    ''' </summary>
    Public Overridable Sub OnDeleteOutputPortCommand(param As Object) Handles pCmdDeleteOutputPort.OnCommand
        If Not IsNothing(param) Then
            Me.OutputPorts.Remove(CType(param, MethodEditorDataTypeParam))
        End If
    End Sub
#End Region

#Region "Add ControlOut Port"
    ''' <summary>
    ''' Control-out ports take the same default name "Name" but no type.
    ''' </summary>
    Public Overridable Sub OnAddControlOutPortCommand(param As Object) Handles pCmdAddControlOutPort.OnCommand
        Dim portName As String = String.Empty
        If Not IsNothing(param) Then
            portName = CType(param, String)
        Else
            portName = "Name"
        End If
        Me.ControlOutPorts.Add(New MethodEditorControlTypeParam With {.Name = portName})
    End Sub
#End Region
#Region "Delete ControlOut Port"
    ''' <summary>
    ''' Removes from ControlOutPorts; the parameter must be a MethodEditorControlTypeParam.
    ''' </summary>
    Public Overridable Sub OnDeleteControlOutPortCommand(param As Object) Handles pCmdDeleteControlOutputPort.OnCommand
        If Not IsNothing(param) Then
            Me.ControlOutPorts.Remove(CType(param, MethodEditorControlTypeParam))
        End If
    End Sub
#End Region

#Region "Cmd Add Input Port"
    ''' <summary>
    ''' OnAddInputPortCommand's Handles clause listens to this WithEvents field's OnCommand event.
    ''' The read-only property hands that same Command to bindings, while XmlIgnore and
    ''' Browsable(False) keep it out of serialization and property grids.
    ''' </summary>
    Private WithEvents pCmdAddInputPort As New Command
    <XmlIgnore>
    <Browsable(False)>
    Public ReadOnly Property CmdAddInputPort As Command
        Get
            Return pCmdAddInputPort
        End Get
    End Property

#End Region

#Region "Cmd Delete Input Port"
    Private WithEvents pCmdDeleteInputPort As New Command
    <XmlIgnore>
    <Browsable(False)>
    Public ReadOnly Property CmdDeleteInputPort As Command
        Get
            Return pCmdDeleteInputPort
        End Get
    End Property

#End Region

#Region "Cmd Add Output Port"
    Private WithEvents pCmdAddOutputPort As New Command
    <XmlIgnore>
    <Browsable(False)>
    Public ReadOnly Property CmdAddOutputPort As Command
        Get
            Return pCmdAddOutputPort
        End Get
    End Property

#End Region

#Region "Cmd Delete Output Port"
    Private WithEvents pCmdDeleteOutputPort As New Command
    <XmlIgnore>
    <Browsable(False)>
    Public ReadOnly Property CmdDeleteOutputPort As Command
        Get
            Return pCmdDeleteOutputPort
        End Get
    End Property

#End Region

#Region "Cmd Add ControlOut Port"
    Private WithEvents pCmdAddControlOutPort As New Command
    <XmlIgnore>
    <Browsable(False)>
    Public ReadOnly Property CmdAddControlOutPort As Command
        Get
            Return pCmdAddControlOutPort
        End Get
    End Property

#End Region

#Region "Cmd Delete ControlOut Port"
    ''' <summary>
    ''' Its OnCommand event drives OnDeleteControlOutPortCommand, even though this field's name says
    ''' "Output".
    ''' </summary>
    Private WithEvents pCmdDeleteControlOutputPort As New Command
    <XmlIgnore>
    <Browsable(False)>
    Public ReadOnly Property CmdDeleteControlOutputPort As Command
        Get
            Return pCmdDeleteControlOutputPort
        End Get
    End Property

#End Region
#End Region
End Class
