''' <summary>
''' Declares the assembly's WPF application type, adding nothing to System.Windows.Application.
''' </summary>
Friend Class Application
    Inherits System.Windows.Application
End Class
