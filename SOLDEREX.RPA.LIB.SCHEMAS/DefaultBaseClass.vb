' Assigns a new GUID string as ID whenever a derived object is constructed; the public,
' overridable setter lets later assignments replace that value.
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports SOLDEREX.VISUALLANGUAGE.SCHEMAS

Public MustInherit Class DefaultBaseClass
    Inherits INPCBase

#Region "ID"
    Private _ID As String
    <ComponentModel.ReadOnly(True)>
    <ComponentModel.Browsable(False)>
    Overridable Property ID As String
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property
#End Region

    Protected Sub New()
        ID = Guid.NewGuid.ToString
    End Sub

End Class
