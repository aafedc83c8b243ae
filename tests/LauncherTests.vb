' The launcher's jobs: start.exe run as a user runs it, and DbFileManager's steps as Main joins them.
' The tests run one at a time (one class), each with a home folder of its own. The registry is a
' folder of this run's own, where each test adds the kinds it needs to one installation: Mono keeps
' the key that the constructor opens as it first read it, so the test with no key runs start.exe.
Public Class LauncherTests

    Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "launcher-tests-" & Guid.NewGuid().ToString("N"))
    Shared ReadOnly registryFolder As String = Path.Combine(root, "registry")
    Shared ReadOnly installed As String = Path.Combine(root, "installed")
    Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registryFolder)
    End Sub

    ' A fresh home folder; the local application data under it is where the program copies go.
    Private Shared Function NewHome() As String
        Dim home As String = Path.Combine(root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(home)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, ".local", "share"))
        Return home
    End Function

    ' Writes the installation key, version 1.0, and installs each kind's program (the stand-in)
    ' and blank data template afresh.
    Private Shared Sub Install(ParamArray kinds() As String)
        Directory.CreateDirectory(installed)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\OpenTTM")
        key.SetValue("InstallPath", installed)
        key.SetValue("DbSourcePath", installed)
        key.SetValue("Version", "1.0")
        Dim apps As RegistryKey = key.CreateSubKey("AppPath")
        Dim data As RegistryKey = key.CreateSubKey("AppDataPath")
        For Each kind As String In kinds
            File.Copy(Path.Combine(bin, "..", "..", "..", "..", "stubs", "program.mde"), Path.Combine(installed, kind & ".mde"), True)
            File.WriteAllText(Path.Combine(installed, kind & ".mdb"), "")
            apps.SetValue(kind, Path.Combine(installed, kind & ".mde"))
            data.SetValue(kind, Path.Combine(installed, kind & ".mdb"))
        Next
        For Each k As RegistryKey In {key, apps, data}
            k.Flush()
        Next
    End Sub

    ' Runs start.exe as a user would, with its own home and registry and no display, and returns
    ' what it and the program it started printed.
    Private Shared Function Launch(home As String, registryPath As String, ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(bin, "start.exe") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registryPath
        info.EnvironmentVariables.Remove("DISPLAY") ' so that an error dialog fails instead of waiting
        Using p As Process = Process.Start(info)
            Return p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
        End Using
    End Function

    ' A DbFileManager as Main makes it, for the given kinds, with a fresh home that also stands
    ' for Documents.
    Private Shared Function Manager(ParamArray kinds() As String) As DbFileManager
        Dim home As String = NewHome()
        Install(kinds)
        Manager = New DbFileManager()
        Manager.documents_dir = home
    End Function

    Private Shared Function Why(action As Action) As String
        Return Assert.Throws(Of ApplicationException)(action).Data("why")
    End Function

    <Fact>
    Sub LaunchesAKind()
        Dim home As String = NewHome()
        Install("ckc-obedience")
        Dim output As String = Launch(home, registryFolder, "ckc-obedience")
        Assert.Contains("Stand-in program started from " & Path.Combine(home, ".local", "share", "OpenTTM", "1.0", "ckc-obedience.mde"), output)
        Dim data As String = home & "\Total Trial Management\Obedience Trial Management - CKC\OTTMData.mdb"
        Assert.True(File.Exists(data))
        Assert.Equal(data & vbCrLf, File.ReadAllText(home & "\Total Trial Management\Obedience Trial Management - CKC\CKCObedienceloc.ini"))
    End Sub

    <Fact>
    Sub LaunchesAgilityWithNoArgument()
        Dim home As String = NewHome()
        Install("agility")
        Assert.Contains("Defaulting to agility", Launch(home, registryFolder))
        Assert.True(File.Exists(home & "\Total Trial Management\Agility Trial Management - AKC\ATTMData.mdb"))
    End Sub

    <Fact>
    Sub LaunchWithNoInstallationKeyShowsTheApplicationErrorDialog()
        ' With no display the dialog fails as it opens, which shows its call; the other dialog,
        ' with no why text, first prints "caught it".
        Dim output As String = Launch(NewHome(), Path.Combine(root, "no registry"), "agility")
        Assert.Contains("Interaction.MsgBox", output)
        Assert.DoesNotContain("caught it", output)
    End Sub

    <Fact>
    Sub ConstructorTakesGivenValuesOverTheInstallationKey()
        Dim home As String = NewHome()
        Install()
        Dim dbm As New DbFileManager("prog", "source", "9.9")
        Assert.Equal({"prog", "source", "9.9"}, {dbm.prog_dir, dbm.db_source_dir, dbm.version})
        Assert.True(Directory.Exists(Path.Combine(home, ".local", "share", "OpenTTM", "9.9")))
    End Sub

    <Fact>
    Sub EnsureApplicationCopiesWhenMissingOrOlder()
        Dim dbm As DbFileManager = Manager("herding")
        Dim src As String = dbm.app_src_path("herding")
        Dim dst As String = dbm.app_dst_path("herding")
        dbm.ensure_application("herding")
        Assert.Equal(File.ReadAllText(src), File.ReadAllText(dst))
        File.WriteAllText(dst, "local")
        File.SetLastWriteTime(src, #1/1/2020#)
        File.SetLastWriteTime(dst, #1/1/2020#)
        dbm.ensure_application("herding")
        Assert.Equal("local", File.ReadAllText(dst))
        File.SetLastWriteTime(dst, #12/31/2019#)
        dbm.ensure_application("herding")
        Assert.Equal(File.ReadAllText(src), File.ReadAllText(dst))
    End Sub

    <Fact>
    Sub EnsureApplicationRejectsAMissingInstall()
        Dim dbm As DbFileManager = Manager("agility")
        Assert.Contains("""rally"" does not appear to be installed", Why(Sub() dbm.ensure_application("rally")))
        File.Delete(dbm.app_src_path("agility"))
        Assert.Contains("could not find the following path for the database: " & dbm.app_src_path("agility"), Why(Sub() dbm.ensure_application("agility")))
    End Sub

    <Fact>
    Sub EnsureDataFileNamesEachKindsFiles()
        Dim kinds(,) As String = {
            {"agility", "Agility Trial Management - AKC", "ATTMData.mdb", "AKCAgilityloc.ini"},
            {"obedience", "Obedience Trial Management - AKC", "OTTMData.mdb", "AKCObedienceloc.ini"},
            {"ckc-agility", "Agility Trial Management - CKC", "ATTMData.mdb", "CKCAgilityloc.ini"},
            {"ckc-obedience", "Obedience Trial Management - CKC", "OTTMData.mdb", "CKCObedienceloc.ini"},
            {"herding", "Herding Trial Management - AKC", "HTTMData.mdb", "AKCHerdingloc.ini"},
            {"conformation", "Conformation Trial Management - AKC", "CTTMData.mdb", "AKCConformationloc.ini"}}
        Dim dbm As DbFileManager = Manager("agility", "obedience", "ckc-agility", "ckc-obedience", "herding", "conformation")
        For i As Integer = 0 To kinds.GetUpperBound(0)
            dbm.ensure_data_file(kinds(i, 0))
            Dim folder As String = Path.Combine(dbm.documents_dir, "Total Trial Management", kinds(i, 1))
            Assert.True(File.Exists(Path.Combine(folder, kinds(i, 2))), kinds(i, 0))
            Assert.True(File.Exists(Path.Combine(folder, kinds(i, 3))), kinds(i, 0))
        Next
    End Sub

    <Fact>
    Sub EnsureDataFileKeepsExistingFilesAndRejectsAnUnknownKind()
        Dim dbm As DbFileManager = Manager("agility")
        Dim folder As String = Path.Combine(dbm.documents_dir, "Total Trial Management", "Agility Trial Management - AKC")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "ATTMData.mdb"), "user data")
        File.WriteAllText(Path.Combine(folder, "AKCAgilityloc.ini"), "user edit")
        dbm.ensure_data_file("agility")
        Assert.Equal("user data", File.ReadAllText(Path.Combine(folder, "ATTMData.mdb")))
        Assert.Equal("user edit", File.ReadAllText(Path.Combine(folder, "AKCAgilityloc.ini")))
        Assert.Contains("argument provided:" & vbCrLf & "     rally", Why(Sub() dbm.ensure_data_file("rally")))
    End Sub

    <Fact>
    Sub StartApplicationNamesTheCopyItCouldNotStart()
        Dim dbm As DbFileManager = Manager("agility")
        Assert.Contains("The data file we tried to load was """ & dbm.app_dst_path("agility") & """", Why(Sub() dbm.start_application("agility")))
    End Sub

End Class
