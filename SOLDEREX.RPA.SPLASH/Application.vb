''' <summary>
''' WPF application class that adds nothing beyond System.Windows.Application.
''' </summary>
Class Application
    Inherits System.Windows.Application
End Class
