' Defines an abstract base for automation objects that form a tree in a toolbox and process
' explorer view, and can run a method of their live value in a separate isolated process. Each
' object keeps identity and parent links, a child Items collection, and a parallel Descendants
' list that drives the tree view. AddItem wires a child into both lists and gives it menu entries,
' including a Delete entry handled by the parent. ApplyCriteria walks Descendants to filter the
' tree by name. ExecuteRemotely climbs Parent to the root, serializes the whole root with an
' XmlSerializer cached by type set, sends it to a helper service, and converts the reply.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports SOLDEREX.VISUALLANGUAGE.SCHEMAS
Imports System.Windows
Imports SOLDEREX.AXPERT_FORMS.CLASSES
Imports SOLDEREX.RPA.LIB.FILEOPERATIONS.CLASSES
Imports System.Reflection
Imports System.Windows.Input
Imports System.IO
Imports System.Xml
Imports SOLDEREX.RPA.LIB.ZIP
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel

Public MustInherit Class AutxObject
    Inherits DefaultBaseClass
    Implements IToolboxItem, IAutxObject, iVariablesHost

    ''' <summary>
    ''' Chooses which helper executable ExecuteRemotely launches, and forms part of the service name
    ''' postfix; only the root object's value is read.
    ''' </summary>
    <Serializable>
    <XmlType("SOLDEREX.RPA.LIB.SCHEMAS.IsolatedPlatforms")>
    Enum IsolatedPlatforms
        x86
        x64
    End Enum

    ''' <summary>
    ''' Current targets the session this process runs in; Parent targets the session returned by
    ''' SessionInfoModel.GetParentSessionIDForCurrentSession.
    ''' </summary>
    <Serializable>
    <XmlType("SOLDEREX.RPA.LIB.SCHEMAS.IsolatedSessions")>
    Enum IsolatedSessions
        Current
        Parent
    End Enum

    Public Delegate Sub OnMsgEventHandler(ByVal data As Object)
    Public Event OnMsg As OnMsgEventHandler

    ''' <summary>
    ''' Compared case-insensitively by CanRenameTo, matched by ApplyCriteria, and joined into
    ''' RootPath. The setter does no validation; only the inline-edit path checks CanRenameTo before
    ''' assigning.
    ''' </summary>
    Private pName As String
    <Category("General")>
    Public Property Name As String Implements IToolboxItem.Name
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            pName = value
            NotifyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' FindChildByID and DeleteItem call Equals on this value for every object they visit, so each
    ''' object reached by those searches needs a non-Nothing ID.
    ''' </summary>
    Private pID As String
    <Browsable(False)>
    Public Overrides Property ID As String Implements IAutxObject.ObjectID
        Get
            Return pID
        End Get
        Set(value As String)
            pID = value
            NotifyChanged("ID")
        End Set
    End Property

    Private pParentObjectID As String
    <Category("General")>
    <Browsable(False)>
    Public Property ParentID As String Implements IAutxObject.ParentID
        Get
            Return pParentObjectID
        End Get
        Set(value As String)
            pParentObjectID = value
            NotifyChanged("ParentID")
        End Set
    End Property

    Private _ActivityID As String
    Public Property ActivityID As String Implements IAutxObject.ActivityID
        Get
            Return _ActivityID
        End Get
        Set(value As String)
            _ActivityID = value
            NotifyChanged("ActivityID")
        End Set
    End Property

    Private _ProcessID As String
    Public Property ProcessID As String Implements IAutxObject.ProcessID
        Get
            Return _ProcessID
        End Get
        Set(value As String)
            _ProcessID = value
            NotifyChanged("ProcessID")
        End Set
    End Property

    ''' <summary>
    ''' Logical parent that GetRootObject climbs. It is separate from ParentToolboxItem, which
    ''' drives RootPath, and AddItem does not set it.
    ''' </summary>
    Private _Parent As AutxObject
    Public Property Parent As AutxObject Implements IAutxObject.Parent
        Get
            Return _Parent
        End Get
        Set(value As AutxObject)
            _Parent = value
            NotifyChanged("Parent")
        End Set
    End Property

    Private pConnectorConfig As MethodEditorDataTypeBaseClass = Nothing
    <Browsable(False)>
    Public Property ConnectorConfig As MethodEditorDataTypeBaseClass
        Get
            Return pConnectorConfig
        End Get
        Set(value As MethodEditorDataTypeBaseClass)
            pConnectorConfig = value
            NotifyChanged("ConnectorConfig")
        End Set
    End Property

    ''' <summary>
    ''' Read only on the root object, through CanRunInIsolation, to decide whether ExecuteRemotely
    ''' does anything.
    ''' </summary>
    Private pIsRemoteExecutionEnabled As Boolean = False
    <Browsable(False)>
    Public Overridable Property IsRemoteExecutionEnabled As Boolean
        Get
            Return pIsRemoteExecutionEnabled
        End Get
        Set(value As Boolean)
            pIsRemoteExecutionEnabled = value
            NotifyChanged("IsRemoteExecutionEnabled")
        End Set
    End Property

    Private pIsolationPlatform As IsolatedPlatforms
    <Browsable(False)>
    Public Overridable Property IsolationPlatform As IsolatedPlatforms
        Get
            Return pIsolationPlatform
        End Get
        Set(value As IsolatedPlatforms)
            pIsolationPlatform = value
            NotifyChanged("IsolationPlatform")
        End Set
    End Property

    Private pIsolationSessionType As IsolatedSessions
    <Browsable(False)>
    Public Overridable Property IsolationSessionType As IsolatedSessions
        Get
            Return pIsolationSessionType
        End Get
        Set(value As IsolatedSessions)
            pIsolationSessionType = value
            NotifyChanged("IsolationSessionType")
        End Set
    End Property

    ''' <summary>
    ''' ExecuteRemotely resolves this to a .NET type to find the plugin folder and assembly name
    ''' sent to the service; XmlIgnore keeps it out of the serialized context.
    ''' </summary>
    <XmlIgnore()>
    <Browsable(False)>
    Public Overridable Property Type As xTypeInfo Implements IToolboxItem.Type

    ''' <summary>
    ''' The live object behind this item. Dispose releases it when it implements IDisposable, and
    ''' GetConnectorTypes reflects over its type to find the method being run remotely.
    ''' </summary>
    <XmlIgnore()>
    <Browsable(False)>
    Public Overridable Property Value As Object Implements IToolboxItem.Value


    Public Property MenuItems As New ObservableCollection(Of MenuItem) Implements IToolboxItem.MenuItems

    ''' <summary>
    ''' AddItem casts each entry to Command to read its Name, so entries are expected to be Command
    ''' instances; entries with an empty Name get no menu item.
    ''' </summary>
    <XmlIgnore()>
    <Browsable(False)>
    Public Property ContextCommands As New ObservableCollection(Of ICommand)

    Private pIsEditingInline As Boolean = False
    Public Property IsEditingInline As Boolean
        Get
            Return pIsEditingInline
        End Get
        Set(ByVal value As Boolean)
            pIsEditingInline = value
            NotifyChanged("IsEditingInline")
        End Set
    End Property

    Private WithEvents pCmdStopInlineEditing As New Command
    Public ReadOnly Property CmdStopInlineEditing() As ICommand
        Get
            Return pCmdStopInlineEditing
        End Get
    End Property
    ''' <summary>
    ''' Ends inline editing first, then trims the text passed in and renames only when the result is
    ''' non-empty and CanRenameTo accepts it, so "  Invoice " becomes "Invoice" while a blank or
    ''' duplicate name keeps the old one.
    ''' </summary>
    Private Sub OnStopInlineEditing(ByVal param As Object) Handles pCmdStopInlineEditing.OnCommand
        IsEditingInline = False
        If param IsNot Nothing Then
            Dim newName As String = TryCast(param, String).Trim()
            If Not String.IsNullOrEmpty(newName) AndAlso CanRenameTo(newName) Then
                Name = newName
            End If
        End If
    End Sub
    ''' <summary>
    ''' Created with Parent pointing here; the setter below repoints Parent on any replacement
    ''' collection, so the value assigned must not be Nothing.
    ''' </summary>
    Private _Items As New ParentedObservableCollection(Of AutxObject) With {.Parent = Me}
    Public Overridable Property Items As ParentedObservableCollection(Of AutxObject) Implements IAutxObject.Items, iVariablesHost.Items
        Get
            Return _Items
        End Get
        Set(value As ParentedObservableCollection(Of AutxObject))
            value.Parent = Me
            _Items = value
            NotifyChanged("Items")
        End Set
    End Property

    <Browsable(False)>
    Public Overridable Function CanRenameTo(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        Dim itemToSearchUnder As IToolboxItem = Nothing

        If IToolBoxItemUtilities.IsGlobalFolderItem(Me) Then
            itemToSearchUnder = IToolBoxItemUtilities.GetParentByName(Me, "Global Objects")

        Else
            itemToSearchUnder = IToolBoxItemUtilities.GetParentOfType(Me, GetType(DesignDocument))

        End If

        If itemToSearchUnder IsNot Nothing Then
            Dim foundItems As List(Of IToolboxItem) = IToolBoxItemUtilities.GetAllDescendantsOfType(itemToSearchUnder, GetType(AutxObject))

            If foundItems IsNot Nothing AndAlso foundItems.Any(Function(foundItem)
                                                                   Return GetType(AutxObject).IsAssignableFrom(foundItem.GetType()) AndAlso
                                                               foundItem.Name.ToLower = name.ToLower AndAlso
                                                               CType(foundItem, AutxObject).ID <> Me.ID
                                                               End Function) Then Return False

        End If
        Return True
    End Function

    ''' <summary>
    ''' Starts from Me, so the result is never Nothing; the loop relies on the Parent chain having
    ''' no cycle.
    ''' </summary>
    Public Function GetRootObject() As AutxObject
        Dim root As AutxObject = Me
        While root.Parent IsNot Nothing
            root = root.Parent
        End While
        Return root
    End Function

    ''' <summary>
    ''' A child object runs remotely only when its top-most ancestor has remote execution enabled;
    ''' its own flag is not consulted.
    ''' </summary>
    Public Function CanRunInIsolation() As Boolean
        Dim root As AutxObject = GetRootObject()
        Return root IsNot Nothing AndAlso root.IsRemoteExecutionEnabled
    End Function


    Public Function FindObjectByID(ObjectID As String) As AutxObject Implements iVariablesHost.FindObjectByID
        Return FindChildByID(Me, ObjectID)
    End Function

    ''' <summary>
    ''' Checks the object itself, then all direct children, and only then recurses depth-first into
    ''' each child, so a direct child with a matching ID is returned ahead of any deeper match.
    ''' </summary>
    Public Shared Function FindChildByID(ByVal autxObject As AutxObject, ByVal objectID As String) As AutxObject
        If autxObject Is Nothing Then Return Nothing

        If autxObject.ID.Equals(objectID) Then Return autxObject

        Dim foundObject = autxObject.Items.Where(Function(o)
                                                     Return o.ID.Equals(objectID)
                                                 End Function).FirstOrDefault()
        If foundObject IsNot Nothing Then Return foundObject

        For Each childItem In autxObject.Items
            Dim child As AutxObject = FindChildByID(childItem, objectID)
            If child IsNot Nothing Then Return child
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing or empty collection returns Nothing; otherwise the same order applies: direct
    ''' entries first, then a recursive search under each entry.
    ''' </summary>
    Public Shared Function FindChildByID(ByVal Variables As ObservableCollection(Of AutxObject), ByVal objectID As String) As AutxObject
        If Variables Is Nothing OrElse Variables.Count <= 0 Then Return Nothing

        Dim foundObject = Variables.Where(Function(o)
                                              Return o.ID.Equals(objectID)
                                          End Function).FirstOrDefault()
        If foundObject IsNot Nothing Then Return foundObject

        For Each childItem In Variables
            Dim child As AutxObject = FindChildByID(childItem, objectID)
            If child IsNot Nothing Then Return child
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks only at the host's top-level Items and removes the first match; nested objects are not
    ''' searched, and Descendants is left unchanged.
    ''' </summary>
    Public Shared Sub DeleteItem(varHost As iVariablesHost, ByVal objectID As String)
        If varHost IsNot Nothing AndAlso varHost.Items IsNot Nothing Then
            Dim foundItem = varHost.Items.Where(Function(o)
                                                    Return o.ID.Equals(objectID)
                                                End Function).FirstOrDefault()

            If foundItem IsNot Nothing Then
                varHost.Items.Remove(foundItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared, so subscribers receive additions made through AddItem on every instance, not just
    ''' one object.
    ''' </summary>
    Public Shared Event AutxObjectAdded(obj As AutxObject)

    ''' <summary>
    ''' Besides adding to Items, this sets the tree fields, builds menu items from the child's named
    ''' context commands, and adds a Delete entry bound to this parent's command with the child as
    ''' parameter, so deletion runs on the parent. Calling it twice for the same item adds it and
    ''' its menu entries twice.
    ''' </summary>
    Public Sub AddItem(item As AutxObject) Implements IAutxObject.AddItem
        Items.Add(item)

        With CType(item, IToolboxItem)
            .ParentToolboxItem = Me
            .AllowDrag = True
            .AllowDrop = False
            .ParentToolboxItem = Me

            'Adding context menu
            If item.ContextCommands IsNot Nothing Then
                For Each contextCommand In item.ContextCommands
                    Dim menuCommand As Command = contextCommand
                    If Not String.IsNullOrEmpty(menuCommand.Name) Then
                        item.MenuItems.Add(New MenuItem With {.Header = menuCommand.Name,
                                                                 .Command = menuCommand})
                    End If

                Next
            End If

            .MenuItems.Add(New MenuItem With {.Header = "Delete",
                                            .Command = DeleteAutxObject,
                                            .CommandParameter = item})
            Descendants.Add(item)
        End With
        RaiseEvent AutxObjectAdded(item)
    End Sub

    ''' <summary>
    ''' Removes from both Items and Descendants, matching what AddItem added; an item in neither is
    ''' ignored.
    ''' </summary>
    Public Sub RemoveItem(item As AutxObject) Implements IAutxObject.RemoveItem
        If Items.Contains(item) Then Items.Remove(item)
        If Descendants.Contains(item) Then Descendants.Remove(item)
    End Sub

    Public Overridable Sub Initialize()

    End Sub
    ''' <summary>
    ''' Releases Value, then disposes children recursively. An exception is logged and ends the
    ''' whole pass, so children after the failing one are not disposed.
    ''' </summary>
    Public Overridable Sub Dispose()
        Try
            'dispose the object if there is value.
            If Value IsNot Nothing AndAlso GetType(IDisposable).IsAssignableFrom(Value.GetType) Then
                CType(Value, IDisposable).Dispose()
            End If
            If Items.Count > 0 Then
                For Each item In Items
                    item.Dispose()
                Next
            End If
        Catch ex As Exception
            Logger.Write(ex, $"An exception while trying to dispose connector '{Name}'.", False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by every instance rather than stored per object.
    ''' </summary>
    Public Shared Property ProjectDirectory As String

    ''' <summary>
    ''' Shared lookup keyed by string and used by all instances.
    ''' </summary>
    Public Shared ActionHandlers As New Dictionary(Of String, Func(Of Object, Object))


    ''' <summary>
    ''' Cache for Image. If the type has no ToolboxLoadBehaviour attribute it stays empty, and the
    ''' attribute lookup repeats on every read.
    ''' </summary>
    Dim imagePath As String = String.Empty
    ''' <summary>
    ''' Builds a WPF resource path from the declaring assembly name, so assembly "MyConnectors" with
    ''' Image "Images/x.png" yields "/MyConnectors;component/Images/x.png".
    ''' </summary>
    Public Overridable ReadOnly Property Image As String
        Get
            If String.IsNullOrEmpty(imagePath) Then
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(Me.GetType())
                If Not attributes Is Nothing AndAlso attributes.Count > 0 Then
                    Dim loadBehaviour = attributes.Where(Function(a)
                                                             Return a.GetType().Equals(GetType(ToolboxLoadBehaviour))
                                                         End Function).FirstOrDefault()

                    If loadBehaviour IsNot Nothing Then
                        imagePath = "/" + Me.GetType().Assembly.GetName().Name + ";component/" + CType(loadBehaviour, ToolboxLoadBehaviour).Image
                    End If
                End If
            End If
            Return imagePath
        End Get
    End Property

    <Browsable(False)>
    <XmlIgnore()>
    Public Property RootPathFromXml As String

    ''' <summary>
    ''' The getter ignores any stored value and rebuilds the path from the ParentToolboxItem chain
    ''' on each read. For chain Root &gt; Folder it builds "Root/Folder/", appends "/" to get
    ''' "Root/Folder//", then removes "//" to give "Root/Folder". The setter stores the value and
    ''' seeds RootPathFromXml only while that is still empty.
    ''' </summary>
    Public Property RootPath As String
        Get
            _rootPath = String.Empty
            Dim folderItem As IToolboxItem = ParentToolboxItem
            While folderItem IsNot Nothing
                _rootPath = folderItem.Name + "/" + _rootPath
                folderItem = folderItem.ParentToolboxItem
            End While
            If Not String.IsNullOrEmpty(_rootPath) Then
                _rootPath += "/"
                _rootPath = _rootPath.Replace("//", "")
            End If
            Return _rootPath
        End Get
        Set(value As String)
            _rootPath = value
            If String.IsNullOrEmpty(RootPathFromXml) Then
                RootPathFromXml = _rootPath
            End If
        End Set
    End Property
    Dim _rootPath As String

#Region "Process Explorer"
    Public Property AllowDrop As Boolean Implements IToolboxItem.AllowDrop
    Public Property AllowDrag As Boolean Implements IToolboxItem.AllowDrag
    Public Property AllowedDropItemTypes As Type() Implements IToolboxItem.AllowedDropItemTypes

    Public Event OnDrop(obj As IToolboxItem) Implements IToolboxItem.OnDrop


    ''' <summary>
    ''' Forwards the dropped item as the OnDrop argument, so the object passed in must be an
    ''' IToolboxItem.
    ''' </summary>
    Public Sub OnDropped(item As Object)
        RaiseEvent OnDrop(item)
    End Sub

    ''' <summary>
    ''' The setter exits early when the value is unchanged, so bindings are notified only on real
    ''' changes.
    ''' </summary>
    Private _isMatch As Boolean = True
    Public Property IsMatch As Boolean Implements IToolboxItem.IsMatch
        Get
            Return _isMatch
        End Get
        Set(ByVal value As Boolean)
            If _isMatch = value Then Exit Property
            _isMatch = value
            NotifyChanged("IsMatch")
        End Set
    End Property

    ''' <summary>
    ''' Expanding resets IsMatch on direct descendants, which makes children hidden by an earlier
    ''' filter visible again; collapsing leaves them as they are.
    ''' </summary>
    Private _isExpanded As Boolean = False
    Public Property IsExpanded As Boolean Implements IToolboxItem.IsExpanded
        Get
            Return _isExpanded
        End Get
        Set(ByVal value As Boolean)
            If _isExpanded = value Then Exit Property
            _isExpanded = value
            If _isExpanded Then
                For Each d In Descendants
                    d.IsMatch = True
                Next
            End If
            NotifyChanged("IsExpanded")
        End Set
    End Property

    ''' <summary>
    ''' Based on Descendants, the tree list, not Items.
    ''' </summary>
    Public ReadOnly Property IsLeaf As Boolean Implements IToolboxItem.IsLeaf
        Get
            Return Not Descendants.Any
        End Get
    End Property

    Public Property Descendants As ObservableCollection(Of IToolboxItem) Implements IToolboxItem.Descendants
        Get
            Return _descendants
        End Get
        Set(ByVal value As ObservableCollection(Of IToolboxItem))
            _descendants = value
            NotifyChanged("Descendants")
        End Set
    End Property
    Dim _descendants As New ObservableCollection(Of IToolboxItem)

    ''' <summary>
    ''' An empty criterion matches everything; otherwise a case-insensitive substring test, so "inv"
    ''' matches "Invoice".
    ''' </summary>
    Private Function IsCriteriaMatched(criteria As String) As Boolean
        If String.IsNullOrEmpty(criteria) Then Return True

        Return Name.ToLower().Contains(criteria.ToLower())
    End Function

    ''' <summary>
    ''' Depth-first walk in which the stack holds the path from the top to this object. A match
    ''' marks every ancestor as matched, and expands them for a non-empty criterion or collapses
    ''' them for an empty one. A non-match clears only this object's flag, which a deeper match sets
    ''' again through the stack. The push and pop leave the stack unchanged for the caller.
    ''' </summary>
    Public Sub ApplyCriteria(criteria As String, ancestors As Stack(Of IToolboxItem)) Implements IToolboxItem.ApplyCriteria
        If IsCriteriaMatched(criteria) Then
            IsMatch = True
            For Each ancestor As IToolboxItem In ancestors
                ancestor.IsMatch = True
                ancestor.IsExpanded = Not String.IsNullOrEmpty(criteria)
            Next
        Else
            IsMatch = False
        End If

        ancestors.Push(Me)
        For Each descendant As IToolboxItem In Descendants
            descendant.ApplyCriteria(criteria, ancestors)
        Next
        ancestors.Pop()

    End Sub

    ''' <summary>
    ''' Set by AddItem and walked by RootPath.
    ''' </summary>
    Public Property ParentToolboxItem As IToolboxItem Implements IToolboxItem.ParentToolboxItem
        Get
            Return _ParentToolboxItem
        End Get
        Set(ByVal value As IToolboxItem)
            _ParentToolboxItem = value
            NotifyChanged("ParentToolboxItem")
        End Set
    End Property
    Dim _ParentToolboxItem As IToolboxItem

    Public Function GetId() As String Implements IToolboxItem.GetId
        Return ID
    End Function

#End Region

    ''' <summary>
    ''' Empty by default; subclasses that can be opened override it.
    ''' </summary>
    Public Overridable Sub OpenDocument()

    End Sub

#Region "Remote execution"
    ''' <summary>
    ''' Shared, thread-safe cache of serializers, keyed by the list of types each one was built for.
    ''' </summary>
    Private Shared ReadOnly RemoteSerializers As New Concurrent.ConcurrentDictionary(Of String, XmlSerializer)

    ''' <summary>
    ''' Returns Nothing without any work when the root has not enabled remote execution. Otherwise
    ''' it resolves the target session and platform, starts the helper if it does not answer a ping,
    ''' serializes the whole root tree as context, calls the named method on the service, and maps
    ''' errors to exceptions and a DataTable reply back into a DataTable. overrideContext is passed
    ''' through to the service unchanged.
    ''' </summary>
    Public Function ExecuteRemotely(methodName As String, inParameterArray As List(Of Object), Optional ByRef outParamsArray As Object() = Nothing, Optional overrideContext As Boolean = True) As Object
        Dim retVal As Object = Nothing

        If CanRunInIsolation() Then
            Dim sessionId As String = Nothing
            Dim serverRunning As Boolean = False
            Logger.Write($"Resolving session names..", LogMsgType.Error, False)
            Dim rootObject = GetRootObject()

            If rootObject Is Nothing Then Throw New Exception("Autxobject is null.")

            ' Session choice follows the root's IsolationSessionType, not this object's.
            Select Case rootObject.IsolationSessionType
                Case IsolatedSessions.Current
                    sessionId = SessionInfoModel.CurrentSessionId
                Case IsolatedSessions.Parent
                    sessionId = SessionInfoModel.GetParentSessionIDForCurrentSession()
            End Select

            Logger.Write($"Attempting to execute{Name} in session {sessionId}", LogMsgType.Error, False)

            Dim remoteAppPath As String = Nothing

            Logger.Write($"Resolving platform..", LogMsgType.Error, False)
            ' The helper executable is expected under an Isolated\x86 or Isolated\x64 folder next
            ' to the running executable.
            Select Case rootObject.IsolationPlatform
                Case IsolatedPlatforms.x86
                    remoteAppPath = $"{Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)}\Isolated\x86\SOLDEREX.RPA.ISOLATEDROBOT-32.exe"
                Case IsolatedPlatforms.x64
                    remoteAppPath = $"{Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)}\Isolated\x64\SOLDEREX.RPA.ISOLATEDROBOT-64.exe"
            End Select

            ' Each session and platform pair gets its own service name, for example session "2"
            ' with x64 gives the postfix "2_x64".
            RemoteMethodInvokeClient.Current.SetServiceNamePostfix($"{sessionId}_{rootObject.IsolationPlatform.ToString()}")

            Logger.Write($"Pinging service..", LogMsgType.Error, False)
            ' A ping that throws is logged and treated as the service not running.
            Try
                serverRunning = RemoteMethodInvokeClient.Current.Ping()
            Catch ex As Exception
                Logger.Write(ex.Message + "||" + ex.StackTrace, LogMsgType.Verbose, False)
            End Try

            If Not serverRunning Then
                Logger.Write($"Launching SOLDEREX.RPA.ISOLATEDROBOT in session {sessionId}", LogMsgType.Error, False)

                ' Stray helper processes of the chosen platform in the target session are ended
                ' before a fresh one is started.
                Select Case rootObject.IsolationPlatform
                    Case IsolatedPlatforms.x86
                        For Each p In Process.GetProcessesByName("SOLDEREX.RPA.ISOLATEDROBOT-32")
                            If sessionId = p.SessionId Then
                                p.Kill()
                            End If
                        Next
                    Case IsolatedPlatforms.x64
                        For Each p In Process.GetProcessesByName("SOLDEREX.RPA.ISOLATEDROBOT-64")
                            If sessionId = p.SessionId Then
                                p.Kill()
                            End If
                        Next
                End Select

                ' Starts directly when the target is this process's session, and otherwise goes
                ' through SessionInfoModel to start it in the other session.
                If sessionId = Process.GetCurrentProcess().SessionId Then
                    Dim p As New Process With {.StartInfo = New ProcessStartInfo With {.FileName = remoteAppPath}}
                    p.Start()
                Else
                    SessionInfoModel.StartProgramInSession(remoteAppPath, Nothing, sessionId)
                End If

                Logger.Write($"Started remote execution service in session {sessionId}", LogMsgType.Error, False)
                ' The ping is retried with no pause between attempts. When none of four pings
                ' is answered, an exception is thrown.
                Dim i As Integer = 0
                Do
                    i += 1
                    serverRunning = RemoteMethodInvokeClient.Current.Ping()
                Loop While Not serverRunning AndAlso i <= 3

                If Not serverRunning Then
                    Logger.Write($"Failed to ping remote execution service", LogMsgType.Error, False)
                    Throw New Exception($"Failed to ping remote execution service")
                End If
            End If

            ' Each entry is read late-bound through Name and Value, so the objects passed in must
            ' expose both members.
            Dim inParams As New List(Of RemoteMethodParamInfo)

            If inParameterArray IsNot Nothing Then
                For Each param In inParameterArray
                    inParams.Add(New RemoteMethodParamInfo() With {.Name = param.Name, .Value = param.Value})
                Next
            End If

            ' Extra types the serializer and the service call must know about: string arrays and
            ' string lists, plus the connector's method and derived types, with duplicates
            ' filtered out.
            Dim convertableTypes As New List(Of Type) From {GetType(String()), GetType(List(Of String))}

            Dim assembly As Assembly = rootObject.GetType().Assembly
            convertableTypes.AddRange(GetConnectorTypes(assembly, Value.GetType(), methodName).Where(Function(t)
                                                                                                          Return Not convertableTypes.Contains(t)
                                                                                                      End Function))

            ' Built once for each root type and set of types and then reused, because a serializer
            ' with extra types generates an assembly that is never unloaded.
            Dim Serializer = RemoteSerializers.GetOrAdd(String.Join(";", convertableTypes.Prepend(rootObject.GetType()).Select(Function(t) t.AssemblyQualifiedName)), Function(key) New XmlSerializer(rootObject.GetType(), convertableTypes.ToArray()))
            ' The context is the entire root tree, not only this object; ObjectId below lets the
            ' service find this object inside it.
            Dim contextXml = ObjectToXML(Serializer, rootObject)

            Dim params As New RemoteMethodInfo With {
                .Context = contextXml,
                .MethodName = methodName,
                .PluginFolder = IO.Path.GetDirectoryName(Type.ToDotNetType().Assembly.Location),
                .AssemblyName = Type.ToDotNetType().Assembly.GetName().Name,
                .GlobalObjectType = rootObject.Type.ToDotNetType().ToString(),
                .InputParams = inParams,
                .ObjectId = ID,
                .RootObjectType = rootObject.GetType().ToString(),
                .RootObjectId = rootObject.ID,
                .OverrideContext = overrideContext
                }

            ' The service receives the same type array so it can deserialize the same set of
            ' types.
            Dim response As RemoteMethodInfo = RemoteMethodInvokeClient.Current.CallService(params, convertableTypes.ToArray())

            If response Is Nothing Then
                Throw New Exception("No response received from proxy.")
            End If

            ' A non-empty Error from the service becomes an exception here instead of a return
            ' value.
            If Not String.IsNullOrEmpty(response.Error) Then
                Throw New Exception(response.Error)
            End If

            outParamsArray = response?.OutParams

            ' When the reply asks for conversion and its type name resolves to DataTable in a
            ' loaded assembly, the returned value is XML text that is read into a new DataTable.
            If response.ReturnParam.ConvertToType AndAlso Not String.IsNullOrEmpty(response.ReturnParam.TypeNameToConvert) AndAlso
               AppDomain.CurrentDomain.GetAssemblies().Where(Function(asm)
                                                                 Return asm.GetType(response.ReturnParam.TypeNameToConvert) IsNot Nothing
                                                             End Function).First().GetType(response.ReturnParam.TypeNameToConvert) = GetType(DataTable) Then
                Dim dt As DataTable = New DataTable()
                Using reader As StringReader = New StringReader(response.ReturnParam.Value)
                    dt.ReadXml(reader)
                End Using
                response.ReturnParam.Value = dt
            End If

            retVal = response?.ReturnParam?.Value

        End If

        Return retVal
    End Function


    ''' <summary>
    ''' The stream is rewound before loading, because XmlDocument.Load reads from the current
    ''' position, which would otherwise be the end of the stream.
    ''' </summary>
    Private Function ObjectToXML(Serializer As XmlSerializer, Data As Object) As String
        Dim XMLDoc As New XmlDocument

        Using ms As New MemoryStream
            Serializer.Serialize(ms, Data)
            ms.Position = 0
            XMLDoc.Load(ms)
        End Using

        Return XMLDoc.InnerXml
    End Function

    ''' <summary>
    ''' Takes the first public, non-obsolete method with the given name on the value's type, adds
    ''' its parameter types (a by-reference type such as Int32&amp; becomes Int32) and its return
    ''' type unless Void, and then adds derived types when the assembly qualifies.
    ''' </summary>
    Private Function GetConnectorTypes(asm As Assembly, valueType As Type, methodName As String) As List(Of Type)
        Dim convertableTypes As New List(Of Type)

        Dim targetAssemblyName = GetType(ReflectionHelper).Assembly.GetName().Name

        Dim method = valueType.GetMethods().FirstOrDefault(Function(m)
                                                           Return m.Name = methodName AndAlso m.GetCustomAttributes(GetType(ObsoleteAttribute), True).Count = 0
                                                       End Function)

        If method IsNot Nothing Then
            Dim paramTypes = method.GetParameters().Where(Function(p)
                                                              Return Not convertableTypes.Contains(p.ParameterType) AndAlso
                                                                     Not p.ParameterType.Equals(GetType(Void))
                                                          End Function).Select(Function(p)
                                                                                   Dim t = p.ParameterType
                                                                                   If Not t.IsValueType AndAlso t.IsByRef Then
                                                                                       Return t.GetElementType()
                                                                                   End If
                                                                                   Return t
                                                                               End Function).ToList()
            convertableTypes.AddRange(paramTypes)
            If Not convertableTypes.Contains(method.ReturnType) AndAlso Not method.ReturnType.Equals(GetType(Void)) Then convertableTypes.Add(method.ReturnType)

        End If

        ' Only assemblies that reference the assembly holding ReflectionHelper are scanned for
        ' types derived from AutxObject, DefaultBaseClass or MatchRule.
        If asm IsNot Nothing AndAlso
            asm.GetReferencedAssemblies().Where(Function(a)
                                                    Return a.Name.Equals(targetAssemblyName)
                                                End Function).FirstOrDefault() IsNot Nothing Then

            Dim types = ReflectionHelper.FindDerivedTypes(asm, GetType(AutxObject), GetType(DefaultBaseClass), GetType(MatchRule))

            If types IsNot Nothing Then
                For Each t In types
                    If Not convertableTypes.Contains(t) Then
                        convertableTypes.Add(t)
                    End If
                Next
            End If
        End If

        Return convertableTypes
    End Function
#End Region

#Region "Delete Autx Object"

    ''' <summary>
    ''' AddItem binds each child's Delete menu entry to this parent's command with the child as
    ''' parameter. The handler asks for confirmation and then removes the child from this parent's
    ''' Items and Descendants.
    ''' </summary>
    WithEvents pDeleteAutxObject As New Command
    <Browsable(False)>
    Public ReadOnly Property DeleteAutxObject() As Command
        Get
            Return pDeleteAutxObject
        End Get
    End Property
    Private Sub OnDeleteAutxObject(ByVal item As IToolboxItem) Handles pDeleteAutxObject.OnCommand
        If MessageBox.Show("Are you sure you want to delete ?", "Confirmation", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            RemoveItem(item)
        End If
    End Sub

#End Region
End Class
