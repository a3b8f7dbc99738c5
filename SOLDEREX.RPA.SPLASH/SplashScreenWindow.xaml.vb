' Lookless control whose static constructor makes it take the default style keyed to its own type.
Imports System.Windows


Public Class SplashScreenWindow
    Inherits System.Windows.Controls.ContentControl



    Shared Sub New()


        DefaultStyleKeyProperty.OverrideMetadata(GetType(SplashScreenWindow), New FrameworkPropertyMetadata(GetType(SplashScreenWindow)))


    End Sub

End Class
