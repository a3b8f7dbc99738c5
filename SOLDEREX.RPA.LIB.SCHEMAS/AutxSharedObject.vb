' Abstract base that adds no members to DefaultBaseClass.
Imports System.Xml.Serialization

Public MustInherit Class AutxSharedObject
    Inherits DefaultBaseClass
End Class
