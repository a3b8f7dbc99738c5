Imports System.Reflection

Public Module TypeExtensions

#Region " Type Utilities "

    ''' <summary>
    ''' Costruisce un oggetto xTypeInfo sulla base del tipo specificato (serializzabile)
    ''' </summary>
    ''' <param name="Type">Uri completo del tipo da trasformare</param>
    ''' <returns>Oggetto xTypeInfo</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXType(Type As Type) As xTypeInfo
        Dim tName = String.Empty
        Dim tFullName = String.Empty
        If Type.FullName.EndsWith("&") Then
            tName = Type.Name.Replace("&", "")
            tFullName = Type.FullName.Replace("&", "")
        Else
            tName = Type.Name.Replace("&", "")
            tFullName = Type.FullName
        End If
        Return New xTypeInfo() With {.Name = tName, .FullName = tFullName, .Assembly = Type.Assembly.FullName}
    End Function

    ''' <summary>
    ''' Carica il tipo di dotnet (Type) relativo all'oggetto xTypeInfo specificato
    ''' </summary>
    ''' <param name="type">Oggetto xTypeInfo </param>
    ''' <returns>Tipo di DotNET (System.Type)</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDotNetType(type As xTypeInfo) As Type
        If type Is Nothing Then Return Nothing
        ' The shared TypesCache is keyed by the hash of the three fields joined together. Only
        ' successful lookups are stored, so a failing type is looked up again on every call.
        Dim cacheKey = (type.Name & type.FullName & type.Assembly).GetHashCode
        Dim LibType As Type = If(xTypeInfo.TypesCache.ContainsKey(cacheKey),
                                xTypeInfo.TypesCache.Item(cacheKey),
                                Nothing)
        If LibType IsNot Nothing Then
            Return LibType
        End If
        Dim Asm As Assembly = ReflectionHelper.GetAssembly(type)
        If Asm IsNot Nothing Then
            LibType = Asm.GetType(type.FullName)
            If LibType IsNot Nothing Then
                xTypeInfo.TypesCache(cacheKey) = LibType
                Return LibType
            Else
                ' If the assembly is found but the type is not, Object is returned rather than
                ' Nothing. Only a missing assembly yields Nothing, which is also logged.
                Return GetType(Object)
            End If
        Else
            Logger.Write("Could not load type '" & type.FullName & "' from library '" & type.Assembly & "'", LogMsgType.Error, False)
            Return Nothing
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetBrowsableProperty(Obj As Object, PropertyName As String, bIsBrowsable As Boolean)
        Dim attrib As ComponentModel.BrowsableAttribute
        ' The descriptor collection returns Nothing for an unknown name, which makes this line
        ' throw. The private Browsable field is then rewritten through reflection, and IgnoreCase
        ' lets "Browsable" match regardless of letter case.
        attrib = ComponentModel.TypeDescriptor.GetProperties(Obj)(PropertyName).Attributes(GetType(ComponentModel.BrowsableAttribute))
        attrib.GetType.GetField("Browsable", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase).SetValue(attrib, bIsBrowsable)
    End Sub

#End Region

End Module
