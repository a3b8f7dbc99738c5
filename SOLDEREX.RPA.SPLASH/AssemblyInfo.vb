Imports System.Windows

' SplashScreenWindow's default style is in Themes/Generic.xaml of this assembly.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
