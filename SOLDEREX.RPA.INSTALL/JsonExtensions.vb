Imports Newtonsoft.Json.Linq

Friend Module JsonExtensions

    ''' <summary>
    ''' Returns Nothing for an absent key, else the token converted with Value(Of T) and boxed as
    ''' Object.
    ''' </summary>
    Public Function GetValue(Of T)(ByVal token As JToken, ByVal param As String) As Object

        If (Not token(param) Is Nothing) Then
            Return token(param).Value(Of T)()
        End If


        Return Nothing

    End Function

    ''' <summary>
    ''' String form of the lookup above.
    ''' </summary>
    Public Function GetValue(token As JToken, param As String) As Object

        If (Not token(param) Is Nothing) Then
            Return token(param).Value(Of String)()
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' An absent key is added with a string value; an existing value token is overwritten in place,
    ''' keeping its position.
    ''' </summary>
    Public Sub SetValue(token As JToken, param As String, value As String)

        If (token(param) Is Nothing) Then
            token(param) = value
        Else
            Dim valueToken As JValue = token(param)

            If (valueToken IsNot Nothing) Then
                valueToken.Value = value
            End If
        End If

    End Sub


End Module
