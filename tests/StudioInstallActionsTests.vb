Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class StudioInstallActionsTests
    Const JreKey = "software/javasoft/java runtime environment/"

    ''' <summary>A fresh folder holding an install folder (the action's assembly, 008's and some JAB files) and a registry store.</summary>
    Private Shared Function NewInstall(ByRef root As String) As String
        root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim install = Directory.CreateDirectory(Path.Combine(root, "install", "JAB")).Parent.FullName
        For Each dll In {"SOLDEREX.RPA.STUDIO.INSTALLACTIONS.dll", "SOLDEREX.COMMON.LOG.dll"}
            File.Copy(Path.Combine(BinDir, dll), Path.Combine(install, dll))
        Next
        For Each jab In {"JavaAccessBridge-64.dll", "access-bridge-64.jar", "JavaAccessBridge-32.dll"}
            File.WriteAllText(Path.Combine(install, "JAB", jab), jab)
        Next
        Return Path.Combine(install, "SOLDEREX.RPA.STUDIO.INSTALLACTIONS.dll")
    End Function

    ''' <summary>Writes a string value under LocalMachine into Mono's registry store (the folder MONO_REGISTRY_PATH names).</summary>
    Private Shared Sub SetRegistryValue(root As String, key As String, name As String, value As String)
        Dim dir = Directory.CreateDirectory(Path.Combine(root, "registry", "LocalMachine", key))
        File.WriteAllText(Path.Combine(dir.FullName, "values.xml"), $"<values><value name=""{name}"" type=""string"">{value}</value></values>")
    End Sub

    ''' <summary>
    ''' A fake 64-bit-only java and a jabswitch in jre\bin, linked where Mono looks for the code's quoted
    ''' "jre\bin\x.exe": under the working directory, by that name first as written, then with / for \.
    ''' A shell makes the links, as Mono's IO mapping here would turn \ into /.
    ''' </summary>
    Private Shared Sub AddFakeJavaTools(root As String, jre As String)
        File.WriteAllText(Path.Combine(jre, "bin", "java.exe"), "#!/bin/sh" & vbLf &
            "[ ""$1"" = -d32 ] && echo ""Error: This Java instance does not support a 32-bit JVM."" >&2 || echo ""java $*"" >&2" & vbLf)
        File.WriteAllText(Path.Combine(jre, "bin", "jabswitch.exe"), "#!/bin/sh" & vbLf & "echo ""jabswitch $*""" & vbLf)
        File.WriteAllText(Path.Combine(root, "fakes.sh"), "chmod +x ""$1""/bin/*.exe; mkdir -p ""\""$1/bin""" & vbLf &
            "for n in java.exe jabswitch.exe; do ln -s ""$1/bin/$n"" ""\""$1/bin/$n\""""; ln -s ""$1/bin/$n"" ""\""$1\\bin\\$n\""""; done" & vbLf)
        Using p = Process.Start(New ProcessStartInfo("sh", $"fakes.sh ""{jre}""") With {.UseShellExecute = False, .WorkingDirectory = root})
            p.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub CommitCopiesTheBridgeForTheArchitectureJavaReportsAndRunsJabswitch()
        Dim root As String = Nothing, assembly = NewInstall(root)
        Dim jre = Directory.CreateDirectory(Path.Combine(root, "jre", "lib", "ext")).Parent.Parent.FullName
        Directory.CreateDirectory(Path.Combine(jre, "bin"))
        SetRegistryValue(root, JreKey & "1.8", "JavaHome", jre)
        AddFakeJavaTools(root, jre)
        RunInstallerHost(root, Path.Combine(root, "registry"), {assembly}, $">{jre}</E>", "Found JRE for x64", ">jabswitch -enable")
        Assert.True(File.Exists(Path.Combine(jre, "bin", "JavaAccessBridge-64.dll")))
        Assert.True(File.Exists(Path.Combine(jre, "lib", "ext", "access-bridge-64.jar")))
        Assert.False(File.Exists(Path.Combine(jre, "bin", "JavaAccessBridge-32.dll")))
    End Sub

    <Fact>
    Public Sub CommitReadsEachJreOnceAndLogsWhatItCannotUse()
        Dim root As String = Nothing, assembly = NewInstall(root)
        RunInstallerHost(root, Path.Combine(root, "registry"), {assembly}, "TYP=""Error"">Failed to find JRE installation directory</E>")

        Dim jre = Directory.CreateDirectory(Path.Combine(root, "jre")).FullName, missing = Path.Combine(root, "missing")
        SetRegistryValue(root, JreKey & "1.8", "JavaHome", jre)
        SetRegistryValue(root, JreKey & "1.8.0_1/msi", "INSTALLDIR", jre & "\")
        SetRegistryValue(root, JreKey & "9", "JavaHome", missing)
        ' No java or jabswitch in the JRE that exists: each failure is logged and the commit goes on.
        Dim log = RunInstallerHost(root, Path.Combine(root, "registry"), {assembly}, $">{jre}</E>", $">{missing}</E>", "Java directory does not exist or is misconfigured",
                                   "Failed to check JRE architecure at " & jre, "Failed to enable Java Access Bridge for JRE at  " & jre)
        Assert.Single(Regex.Matches(log, ">" & Regex.Escape(jre) & "\\*</E>"))
    End Sub

    <Fact>
    Public Sub UninstallDisablesTheBridgeAndDeletesTheInstallFolder()
        Dim root As String = Nothing, assembly = NewInstall(root)
        Dim jre = Directory.CreateDirectory(Path.Combine(root, "jre", "bin")).Parent.FullName
        SetRegistryValue(root, JreKey & "1.8", "JavaHome", jre)
        AddFakeJavaTools(root, jre)
        RunInstallerHost(root, Path.Combine(root, "registry"), {assembly, "/u"}, $">{jre}</E>", ">jabswitch -disable")
        Assert.False(Directory.Exists(Path.GetDirectoryName(assembly)))
    End Sub
End Class
