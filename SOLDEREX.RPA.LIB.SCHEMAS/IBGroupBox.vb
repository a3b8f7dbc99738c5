' Content control with an extra Header value. Its look comes only from a style keyed by the
' IBGroupBox type, which the shared constructor registers as its default style key.
Imports System.Windows
Imports System.Windows.Controls

Public Class IBGroupBox
    Inherits ContentControl

    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Header", GetType(Object), GetType(IBGroupBox), New UIPropertyMetadata(Nothing))

    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    Shared Sub New()
        Call FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(IBGroupBox), New FrameworkPropertyMetadata(GetType(IBGroupBox)))
    End Sub

End Class
