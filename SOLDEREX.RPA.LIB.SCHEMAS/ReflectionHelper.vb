Imports System.Reflection

''' <summary>
''' Shared helpers that find already loaded assemblies and types, create subclass instances, and
''' read or write properties chosen by name at run time.
''' </summary>
Public Class ReflectionHelper

#Region " Properties "

    Public Shared Property RuntimeTypes As New List(Of Type)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Lookup first compares the stored full display name with each loaded assembly. It never loads
    ''' an assembly: when no match is found it logs and returns Nothing.
    ''' </summary>
    Public Shared Function GetAssembly(type As xTypeInfo) As Assembly
        If type Is Nothing Then
            Return Nothing
        End If
        Dim asm As Assembly = AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(assembly As System.Reflection.Assembly) assembly.FullName.Equals(type.Assembly))
        If asm IsNot Nothing Then
            Return asm
        End If
        Dim AsmName As String = type.Assembly.Substring(0, type.Assembly.IndexOf(","))
        asm = AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(assembly As System.Reflection.Assembly) (assembly.GetName.Name.Equals(AsmName)))
        If asm Is Nothing Then
            Logger.Write("Error trying to load type '" & type.Name & "'. Assembly '" & type.Assembly & "' could not be loaded.", LogMsgType.Error, False)
            Return Nothing
        End If
        Return asm
    End Function

    ''' <summary>
    ''' Exact full-name match among loaded assemblies only. Nothing is returned if the assembly is
    ''' not loaded.
    ''' </summary>
    Public Shared Function FindAssembly(FullName As String) As Assembly
        Return AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(assembly As System.Reflection.Assembly) assembly.GetName.FullName.Equals(FullName))
    End Function

    Public Shared Function LoadAssembly(strFilePath As String) As Assembly
        If My.Computer.FileSystem.FileExists(strFilePath) Then
            ' The identity is read from the file, and the assembly is then loaded through that
            ' AssemblyName. A missing file is logged and gives Nothing.
            Dim asmName As AssemblyName = AssemblyName.GetAssemblyName(strFilePath)
            If asmName Is Nothing Then Return Nothing
            Return Assembly.Load(asmName)
        End If
        Logger.Write("An error loading assembly '" & strFilePath & "'. File does not exists.", LogMsgType.Error, False)
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is the union of concrete classes that derive, directly or indirectly, from any of
    ''' the given bases, with no duplicates. IsSubclassOf excludes the base itself and does not
    ''' count interfaces. Order follows the base list, then the order of GetTypes.
    ''' </summary>
    Public Shared Function FindDerivedTypes(assembly As Assembly, ParamArray baseType() As Type) As List(Of Type)
        Dim list As New List(Of Type)
        For Each baseClass In baseType
            Dim subclasses = From t In assembly.GetTypes
                             Where t.IsClass AndAlso Not t.IsAbstract AndAlso t.IsSubclassOf(baseClass)
            If subclasses IsNot Nothing AndAlso subclasses.Count > 0 Then
                For Each subclass As Type In subclasses
                    If Not list.Contains(subclass) Then
                        list.Add(subclass)
                    End If
                Next
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Same filter as the assembly overload, applied to a caller-supplied sequence of types.
    ''' </summary>
    Public Shared Function FindDerivedTypes(types As IEnumerable(Of Type), ParamArray baseType() As Type) As List(Of Type)
        Dim list As New List(Of Type)
        For Each baseClass In baseType
            Dim subclasses = From t In types
                             Where t.IsClass AndAlso Not t.IsAbstract AndAlso t.IsSubclassOf(baseClass)
            If subclasses IsNot Nothing AndAlso subclasses.Count > 0 Then
                For Each subclass As Type In subclasses
                    If Not list.Contains(subclass) Then
                        list.Add(subclass)
                    End If
                Next
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Runs the assembly overload on every loaded assembly. No return type is declared, so callers
    ''' receive the List as Object.
    ''' </summary>
    Public Shared Function FindTypesFromAppDomain(ParamArray baseType() As Type)
        Dim list As New List(Of Type)
        Dim assemblies = System.AppDomain.CurrentDomain.GetAssemblies
        If assemblies Is Nothing Then Return list
        For Each assembly In assemblies
            Dim derivedTypes = FindDerivedTypes(assembly, baseType)
            If derivedTypes IsNot Nothing Then
                list.AddRange(derivedTypes)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Only T's own assembly is searched, and each concrete subclass is built with the same
    ''' constructor arguments. Activator throws if a subclass has no matching constructor. The list
    ''' is then ordered through T's IComparable implementation.
    ''' </summary>
    Public Shared Function GetEnumerableOfType(Of T As {Class, IComparable(Of T)})(ParamArray constructorArgs As Object()) As IEnumerable(Of T)
        Dim objects As New List(Of T)
        For Each type As Type In From myType As Type In System.Reflection.Assembly.GetAssembly(GetType(T)).GetTypes
                                 Where myType.IsClass AndAlso
                       Not myType.IsAbstract AndAlso
                       myType.IsSubclassOf(GetType(T))
            objects.Add(DirectCast(Activator.CreateInstance(type, constructorArgs), T))
        Next
        objects.Sort()
        Return objects
    End Function

#End Region

#Region " Property utilities "

    ''' <summary>
    ''' Copies public property values by case-sensitive name wherever the target has a property of
    ''' exactly the same type. The copy is shallow: reference values end up shared by both objects.
    ''' </summary>
    Public Shared Sub MapObjects(source As Object, target As Object)
        For Each pInfo In source.GetType().GetProperties()
            Dim _prop = (From p As PropertyInfo In target.GetType.GetProperties
                         Where p.Name.Equals(pInfo.Name)).FirstOrDefault
            If _prop IsNot Nothing AndAlso _prop.PropertyType.Equals(pInfo.PropertyType) Then
                _prop.SetValue(target, pInfo.GetValue(source))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The name is matched case-insensitively through ToLower, and the first match wins. _Type lets
    ''' the caller search a different type's properties. A missing property and a property whose
    ''' value is Nothing both return Nothing.
    ''' </summary>
    Public Shared Function GetPropertyValue(obj As Object, PropertyName As String, Optional _Type As Type = Nothing) As Object
        If obj Is Nothing Then
            Return Nothing
        End If
        If _Type Is Nothing Then
            _Type = obj.GetType
        End If
        PropertyName = PropertyName.ToLower
        Dim _prop = (From p As PropertyInfo In _Type.GetProperties
                     Where p.Name.ToLower.Equals(PropertyName)).FirstOrDefault
        If _prop IsNot Nothing Then
            Return _prop.GetValue(obj)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same case-insensitive lookup as GetPropertyValue. An unknown name or a Nothing obj
    ''' is silently ignored.
    ''' </summary>
    Public Shared Sub SetPropertyValue(obj As Object, PropertyName As String, Value As Object, Optional _Type As Type = Nothing)
        If obj Is Nothing Then
            Exit Sub
        End If
        If _Type Is Nothing Then
            _Type = obj.GetType
        End If
        PropertyName = PropertyName.ToLower
        Dim _prop = (From p As PropertyInfo In _Type.GetProperties
                     Where p.Name.ToLower.Equals(PropertyName)).FirstOrDefault
        If _prop IsNot Nothing Then
            _prop.SetValue(obj, Value)
        End If
    End Sub

#End Region


End Class
