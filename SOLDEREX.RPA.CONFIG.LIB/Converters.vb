Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace UI

    ''' <summary>
    ''' Two-way text converter of the auth control's text boxes and profile names: the text is shown and
    ''' written back as it is, Nothing as an empty string.
    ''' </summary>
    Public Class StringStarMarkConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(value, "").ToString()
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return If(value, "").ToString()
        End Function
    End Class

    ''' <summary>
    ''' Shows a profile's connection state as text: True is "Connected", anything else "Disconnected".
    ''' </summary>
    Public Class BooleanToStatusConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(TypeOf value Is Boolean AndAlso CBool(value), "Connected", "Disconnected")
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Visible when there is an orchestrator (the value is not Nothing), else Collapsed.
    ''' </summary>
    Public Class OrchestratorToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(value IsNot Nothing, Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
