' The launcher's jobs: start.exe run as a user runs it, and DbFileManager's steps as Main joins them.
' The tests run one at a time (one class), each with a home folder of its own; the registry is
' a folder of this run's own, and each test writes the installation key it needs.
Public Class LauncherTests

    Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "launcher-tests-" & Guid.NewGuid().ToString("N"))
    Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"))
    End Sub

    ' A fresh home folder; the local application data under it is where the program copies go.
    Private Shared Function NewHome() As String
        Dim home As String = Path.Combine(root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(home)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, ".local", "share"))
        Return home
    End Function

    ' Writes the installation key, version 1.0, with each kind's program (the stand-in) and blank
    ' data template installed under home.
    Private Shared Sub Install(home As String, ParamArray kinds() As String)
        Dim installed As String = Path.Combine(home, "installed")
        Directory.CreateDirectory(installed)
        Registry.LocalMachine.DeleteSubKeyTree("Software\OpenTTM", False)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\OpenTTM")
        key.SetValue("InstallPath", installed)
        key.SetValue("DbSourcePath", installed)
        key.SetValue("Version", "1.0")
        Dim apps As RegistryKey = key.CreateSubKey("AppPath")
        Dim data As RegistryKey = key.CreateSubKey("AppDataPath")
        For Each kind As String In kinds
            File.Copy(Path.Combine(bin, "..", "..", "..", "..", "stubs", "program.mde"), Path.Combine(installed, kind & ".mde"))
            File.WriteAllText(Path.Combine(installed, kind & ".mdb"), "")
            apps.SetValue(kind, Path.Combine(installed, kind & ".mde"))
            data.SetValue(kind, Path.Combine(installed, kind & ".mdb"))
        Next
        For Each k As RegistryKey In {key, apps, data}
            k.Flush()
        Next
    End Sub

    ' Runs start.exe as a user would, with its own home and no display, and returns what it and the program it
    ' started printed.
    Private Shared Function Launch(home As String, ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(bin, "start.exe") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables.Remove("DISPLAY") ' so that an error dialog fails instead of waiting
        Using p As Process = Process.Start(info)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Shared Function Why(action As Action) As String
        Return Assert.Throws(Of ApplicationException)(action).Data("why")
    End Function

    <Fact>
    Sub ConstructorNeedsTheInstallationKey()
        Registry.LocalMachine.DeleteSubKeyTree("Software\OpenTTM", False)
        Assert.Contains("no registry keys were found", Why(Sub() Call New DbFileManager().ToString()))
    End Sub

    <Fact>
    Sub LaunchesAKind()
        Dim home As String = NewHome()
        Install(home, "ckc-obedience")
        Dim output As String = Launch(home, "ckc-obedience")
        Assert.Contains("Stand-in program started from " & Path.Combine(home, ".local", "share", "OpenTTM", "1.0", "ckc-obedience.mde"), output)
        Dim data As String = home & "\Total Trial Management\Obedience Trial Management - CKC\OTTMData.mdb"
        Assert.True(File.Exists(data))
        Assert.Equal(data & vbCrLf, File.ReadAllText(home & "\Total Trial Management\Obedience Trial Management - CKC\CKCObedienceloc.ini"))
    End Sub

    <Fact>
    Sub LaunchesAgilityWithNoArgument()
        Dim home As String = NewHome()
        Install(home, "agility")
        Assert.Contains("Defaulting to agility", Launch(home))
        Assert.True(File.Exists(home & "\Total Trial Management\Agility Trial Management - AKC\ATTMData.mdb"))
    End Sub

End Class
