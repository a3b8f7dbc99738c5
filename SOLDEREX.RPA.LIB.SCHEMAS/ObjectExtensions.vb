Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary

Public Module ObjectExtensions

    ''' <summary>
    ''' Indica se il metodo specificato è contenuto nella classe
    ''' </summary>
    ''' <param name="MethodName"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function HasMethod(obj As Object, MethodName As String) As Boolean
        ' GetMethod throws AmbiguousMatchException when several public overloads share the name,
        ' and that still means a method exists, so the result is True. Any other exception gives
        ' False, including the NullReferenceException raised when obj is Nothing. The name match
        ' is case-sensitive.
        Try
            Return (obj.GetType.GetMethod(MethodName) IsNot Nothing)
        Catch ex As AmbiguousMatchException
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function HasProperty(obj As Object, PropertyName As String) As Boolean
        ' Unlike HasMethod, every exception gives False here, including AmbiguousMatchException,
        ' so a name that matches more than one public property reports False.
        Try
            Return (obj.GetType.GetProperty(PropertyName) IsNot Nothing)
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region " Serializer/Deserializer "

    ''' <summary>
    ''' Deserializza le proprietà dell'oggetto specificato 
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeSerialize(someObject As Object, source As IEnumerable(Of xPropertyInfo)) As Object
        Dim oType As Type = someObject.GetType
        For Each _property As xPropertyInfo In source
            Dim value As Object = Nothing
            Dim PropType As Type = _property.Type.ToDotNetType
            ' Convert.ChangeType cannot produce enum values, so enums go through Enum.Parse, which
            ' accepts a member name such as "Red" or numeric text such as "2".
            If PropType.IsEnum Then
                value = System.Enum.Parse(PropType, _property.Value)
            Else
                value = Convert.ChangeType(_property.Value, PropType)
            End If
            oType.GetProperty(_property.Name).SetValue(someObject, value)
        Next
        ' The same instance that was modified is returned, so the call can be chained.
        Return someObject
    End Function

    ''' <summary>
    ''' esegue la serializzazione dell'oggetto specificato
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Serialize(source As Object, Optional bindingAttr As BindingFlags = BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public) As IEnumerable(Of xPropertyInfo)
        Dim result As New List(Of xPropertyInfo)

        ' With the default flags, only public instance properties declared on the runtime type
        ' itself are read; inherited ones are skipped.
        Dim props As PropertyInfo() = source.GetType().GetProperties(bindingAttr)

        For Each _property As PropertyInfo In props

            ' Only writable properties are kept, because DeSerialize replays the entries with
            ' SetValue.
            If _property.CanWrite AndAlso _property.PropertyType.IsSerializable Then
                Try
                    ' A value that cannot become a String makes ChangeType throw, and the empty
                    ' Catch then drops that property. A Nothing value converts to Nothing. Both
                    ' Nothing and "" are skipped, so DeSerialize leaves such properties at
                    ' whatever the target already holds.
                    Dim valueText As String = Convert.ChangeType(_property.GetValue(source), GetType(String))
                    If Not String.IsNullOrEmpty(valueText) Then
                        result.Add(New xPropertyInfo() With {
                                             .Name = _property.Name,
                                             .Type = _property.PropertyType.ToXType,
                                             .Value = valueText
                                       })
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

        Return result
    End Function

#End Region

#Region " Binary serializer/deserializer"

    ''' <summary>
    ''' Binary serializer
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ObjectToString(obj As [Object]) As String
        ' BinaryFormatter bytes are wrapped as Base64 text. StringToObject reverses the two steps.
        ' Nothing in gives String.Empty out.
        If obj IsNot Nothing Then
            Dim bytes As Byte() = ObjectToByteArray(obj)
            If bytes.Length > 0 Then
                Return (GetString(bytes))
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Binary deserializer
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function StringToObject(strObject As String) As Object
        ' Nothing or "" gives Nothing. Text that is not valid Base64 makes FromBase64String throw
        ' FormatException, which is not caught.
        If Not String.IsNullOrEmpty(strObject) Then
            Dim bytes() As Byte = GetBytes(strObject)
            If bytes.Length > 0 Then
                Return (ByteArrayToObject(bytes))
            End If
        End If
        Return Nothing
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Function GetBytes(str As String) As Byte()
        Return Convert.FromBase64String(str)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Function GetString(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Function ObjectToByteArray(obj As [Object]) As Byte()
        If obj Is Nothing Then
            Return Nothing
        End If

        Dim bf As New BinaryFormatter()
        Using ms As New MemoryStream()
            ' Every type in the object graph must be marked Serializable, or BinaryFormatter
            ' throws SerializationException.
            bf.Serialize(ms, obj)
            Return ms.ToArray()
        End Using
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Function ByteArrayToObject(arrBytes As Byte()) As [Object]
        Dim ms As New MemoryStream()
        Dim bf As New BinaryFormatter()
        ms.Write(arrBytes, 0, arrBytes.Length())
        ' Write leaves the stream position at the end, so it is moved back to 0 before Deserialize
        ' reads.
        ms.Seek(0, SeekOrigin.Begin)
        Return bf.Deserialize(ms)
    End Function

#End Region


End Module
