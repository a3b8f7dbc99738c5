Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection

''' <summary>
''' Stand-in for Windows Installer running an assembly's installer custom actions (Mono's installutil
''' cannot: its InstallContext stays empty and it refuses name=value options).
''' Usage: InstallerHost.exe assembly.dll [/u] [name=value ...]
''' Loads the assembly, gives each RunInstaller(True) class an InstallContext built from the name=value
''' arguments and calls Install then Commit with one state dictionary, or Uninstall with /u.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: InstallerHost.exe assembly.dll [/u] [name=value ...]")
            Return 2
        End If
        Dim uninstall = args.Contains("/u")
        ' Built here: Mono's InstallContext(logFile, args) keeps the "/" of names and lower-cases values.
        Dim context As New InstallContext()
        For Each argument In args.Skip(1).Where(Function(a) a.Contains("="))
            context.Parameters(argument.Substring(0, argument.IndexOf("="c))) = argument.Substring(argument.IndexOf("="c) + 1)
        Next
        Dim installerTypes = Assembly.LoadFrom(args(0)).GetTypes().Where(Function(t) GetType(Installer).IsAssignableFrom(t) AndAlso
            t.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute)().Any(Function(a) a.RunInstaller))
        For Each installerType In installerTypes
            Using installer = CType(Activator.CreateInstance(installerType), Installer)
                installer.Context = context
                If uninstall Then
                    ' Mono's Installer.Uninstall is empty: raise the events around it as .NET Framework's does.
                    Raise(installer, "OnBeforeUninstall")
                    installer.Uninstall(Nothing)
                    Raise(installer, "OnAfterUninstall")
                Else
                    Dim state As New Hashtable
                    installer.Install(state)
                    installer.Commit(state)
                End If
                Console.WriteLine($"{installerType.FullName}: {If(uninstall, "uninstalled", "installed and committed")}")
            End Using
        Next
        ' Windows Installer lives on after an action returns: wait until the thread pool, where the
        ' actions may have queued work, has stayed idle for half a second (ten seconds at most).
        Dim workers, ports, maxWorkers, idle As Integer
        For i = 1 To 100
            Threading.Thread.Sleep(100)
            Threading.ThreadPool.GetAvailableThreads(workers, ports)
            Threading.ThreadPool.GetMaxThreads(maxWorkers, ports)
            idle = If(workers = maxWorkers, idle + 1, 0)
            If idle = 5 Then Exit For
        Next
        Return 0
    End Function

    Private Sub Raise(installer As Installer, method As String)
        GetType(Installer).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(installer, {Nothing})
    End Sub
End Module
