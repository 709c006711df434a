Imports System.IO
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts with no OBSAZA keys: HKLM is a registry of the tests' own (Mono keeps it under
' MONO_REGISTRY_PATH), HKCU is the user's ($HOME/.mono/registry), and the program that a test
' starts inherits both.
Public MustInherit Class RegistryTest

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "traymanager-tests-" & Guid.NewGuid().ToString("N")))
    End Sub

    Protected Sub New()
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE", False)
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\OBSAZA", False)
    End Sub

    Protected Shared Sub SetMachineValue(ByVal RegPath As String, ByVal Name As String, ByVal Value As String)
        Registry.LocalMachine.CreateSubKey(RegPath).SetValue(Name, Value)
    End Sub

End Class
