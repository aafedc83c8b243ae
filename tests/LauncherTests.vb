' The launcher's jobs: start.exe run as a user runs it, and DbFileManager's steps as Main joins them.
' The tests run one at a time (one class), each with a home folder of its own; the registry is
' a folder of this run's own, and each test writes the installation key it needs.
Public Class LauncherTests

    Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "launcher-tests-" & Guid.NewGuid().ToString("N"))

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"))
    End Sub

    Private Shared Function Why(action As Action) As String
        Return Assert.Throws(Of ApplicationException)(action).Data("why")
    End Function

    <Fact>
    Sub ConstructorNeedsTheInstallationKey()
        Registry.LocalMachine.DeleteSubKeyTree("Software\OpenTTM", False)
        Assert.Contains("no registry keys were found", Why(Sub() Call New DbFileManager().ToString()))
    End Sub

End Class
