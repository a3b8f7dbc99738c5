Imports System.IO
Imports SOLDEREX.RPA.INSTALL

''' <summary>
''' 002: loads the plugin configuration of the instance at the given address, syncs its mandatory plugins
''' and prints the folder each plugin's latest version is installed in.
''' </summary>
Module InstallExample
    Sub Run(instanceUrl As String)
        Dim host = FrameworkHost.GetRemoteConfig(instanceUrl)
        If host Is Nothing Then Throw New Exception("No plugin configuration from " & instanceUrl)
        Console.WriteLine("synced: " & host.Sync())
        For Each plugin In host.Plugins
            If host.IsPluginInstalled(plugin.ID, plugin.LatestPluginVersion) Then
                Console.WriteLine($"{plugin.Name} {plugin.LatestVersion}: {Path.Combine(host.RuntimePath, plugin.ID, plugin.LatestVersion)}")
            Else
                Console.WriteLine($"{plugin.Name} {plugin.LatestVersion}: not installed {plugin.StatusMessage}")
            End If
        Next
    End Sub
End Module
