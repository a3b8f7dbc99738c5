Imports System.Dynamic

''' <summary>
''' Property bag for late-bound access. Member names are stored lowercased, so Name and NAME
''' share one value.
''' </summary>
Public Class DynamicType
    Inherits DynamicObject

    Dim dictionary As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Counts distinct lowercased names, including names set to Nothing.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return dictionary.Count
        End Get
    End Property

    ' If you try to get a value of a property 
    ' not defined in the class, this method is called.
    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        ' Converting the property name to lowercase
        ' so that property names become case-insensitive.
        Dim name As String = binder.Name.ToLower()
        ' An unset name returns False, so the late-bound read fails instead of giving Nothing.
        Return dictionary.TryGetValue(name, result)
    End Function

    ' If you try to set a value of a property that is
    ' not defined in the class, this method is called.
    Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
        ' Converting the property name to lowercase
        ' so that property names become case-insensitive.
        dictionary(binder.Name.ToLower()) = value
        Return True
    End Function

End Class
