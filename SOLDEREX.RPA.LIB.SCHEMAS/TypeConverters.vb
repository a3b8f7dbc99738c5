' Two WPF value converters that double as XAML markup extensions, so they can be used inline in a
' binding without a resource entry. Each ProvideValue hands out one lazily created shared instance
' of its class. BoolToVisibilityConverter maps a Boolean to Visible or Collapsed, optionally
' inverted. xTypeConverter maps a type to the entry in xTypeInfo.SupportedTypes with the same full
' name.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup

<Markup.MarkupExtensionReturnType(GetType(IValueConverter))>
Public Class BoolToVisibilityConverter
    Inherits MarkupExtension
    Implements IValueConverter
    Private Shared _converter As BoolToVisibilityConverter
    Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
        If _converter Is Nothing Then
            _converter = New BoolToVisibilityConverter()
        End If
        Return _converter
    End Function
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' This is a late-bound comparison, so a ConverterParameter of 2, given as a number or as
        ' the string "2", inverts the value; for example, True with parameter 2 gives Collapsed.
        If parameter IsNot Nothing AndAlso parameter = 2 Then
            value = Not value
        End If
        If value Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

<Markup.MarkupExtensionReturnType(GetType(IValueConverter))>
Public Class xTypeConverter
    Inherits MarkupExtension
    Implements IValueConverter
    Private Shared _converter As xTypeConverter
    Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
        If _converter Is Nothing Then
            _converter = New xTypeConverter()
        End If
        Return _converter
    End Function
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing Then
            ' FullName is read late-bound, so value must expose that member. When no supported
            ' entry matches, the result is Nothing.
            Return xTypeInfo.SupportedTypes.Where(Function(t) t.FullName.Equals(value.FullName)).FirstOrDefault
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If value IsNot Nothing Then
            ' Uses the same lookup as Convert, so both directions return the supported entry
            ' rather than the incoming object.
            Return xTypeInfo.SupportedTypes.Where(Function(t) t.FullName.Equals(value.FullName)).FirstOrDefault
        End If
        Return Nothing
    End Function
End Class
