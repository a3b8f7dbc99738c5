''' <summary>
''' Base of the match rules; ExecuteRemotely hands every subclass to the serializer as an extra type.
''' </summary>
Public MustInherit Class MatchRule
End Class
