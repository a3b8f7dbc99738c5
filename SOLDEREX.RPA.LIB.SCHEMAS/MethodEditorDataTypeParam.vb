' Describes one data port of a method-editor node: its name, an xTypeInfo type, a sensitivity
' flag, a runtime value kept in the port's type and a designer check state. Value and IsChecked
' are skipped by XML serialization. Name and Type change without raising notifications.
Imports System.ComponentModel
Imports System.Windows
Imports System.Xml.Serialization
Imports SOLDEREX.VISUALLANGUAGE.SCHEMAS

Public Class MethodEditorDataTypeParam
Inherits DefaultBaseClass

#Region "Ports"
    'Port Name
    Private _Name As String
    <Browsable(False)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _Type As xTypeInfo
    <Browsable(False)>
    Public Property Type As xTypeInfo
        Get
            Return _Type
        End Get
        Set(value As xTypeInfo)
            _Type = value
        End Set
    End Property

    Private _Sensitive As Boolean = False
    <Browsable(False)>
    Public Property Sensitive As Boolean
        Get
            Return _Sensitive
        End Get
        Set(value As Boolean)
            _Sensitive = value
            NotifyChanged("Sensitive")
        End Set
    End Property

    Private _value As Object = Nothing
    <Browsable(False)>
    <XmlIgnore>
    Public Property Value As Object
        Get
            Return _value
        End Get
        Set(value As Object)
            Try
                _value = CTypeDynamic(value, Type.ToDotNetType)
            Catch ex As Exception
                _value = value
            End Try
            NotifyChanged("Value")
        End Set
    End Property

#Region "Designer"
    Private _IsChecked As Boolean = False
    <Browsable(False)>
    <XmlIgnore> _
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            NotifyChanged("IsChecked")
        End Set
    End Property
#End Region
#End Region
End Class
