Imports System.Diagnostics
Imports System.IO
Imports Xunit

' The built TrayManager.exe, started as its product starts it, against the tray's stand-in
Public Class TrayTests
    Inherits RegistryTest

    ' Runs TrayManager.exe with these names against a tray holding these icons (preference, tab,
    ' program path, tab, tip), and gives the icon lines afterwards
    Private Shared Function RunTrayManager(ByVal Icons As String(), ParamArray Names As String()) As String()
        Dim tIcons As String = Path.GetTempFileName()
        File.WriteAllLines(tIcons, Icons)
        Dim tStart As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TrayManager.exe") & """ """ & String.Join(""" """, Names) & """")
        tStart.UseShellExecute = False
        tStart.EnvironmentVariables("LD_LIBRARY_PATH") = AppDomain.CurrentDomain.BaseDirectory
        tStart.EnvironmentVariables("TRAYNOTIFY_ICONS") = tIcons
        Using tRun As Process = Process.Start(tStart)
            Assert.True(tRun.WaitForExit(60000))
        End Using
        Return File.ReadAllLines(tIcons)
    End Function

    <Fact>
    Public Sub NamedProgramsIconsAreAlwaysShown()
        Dim tIcons As String() = RunTrayManager({"0" & vbTab & "C:\Program Files\Acme\AcmePanel.exe" & vbTab & "Acme", "0" & vbTab & "C:\Other\Thing.exe" & vbTab & "Thing"}, "AcmePanel.exe")
        Assert.Equal({"2" & vbTab & "C:\Program Files\Acme\AcmePanel.exe" & vbTab & "Acme", "0" & vbTab & "C:\Other\Thing.exe" & vbTab & "Thing"}, tIcons)
        Assert.True(New Global.TrayManager.TrayManager().HadRunRunTrayManager)
    End Sub

    <Fact>
    Public Sub NoIconShownWaitsAboutFiveSecondsAndRecordsFalse()
        Dim tWatch As Stopwatch = Stopwatch.StartNew()
        Dim tIcons As String() = RunTrayManager({"1" & vbTab & "C:\Other\Thing.exe" & vbTab & "Thing"}, "AcmePanel.exe")
        Assert.InRange(tWatch.Elapsed.TotalSeconds, 5, 30)
        Assert.Equal({"1" & vbTab & "C:\Other\Thing.exe" & vbTab & "Thing"}, tIcons)
        Assert.False(New Global.TrayManager.TrayManager().HadRunRunTrayManager)
    End Sub

    ' Only the file name after the last backslash counts, in any case; blank names are skipped,
    ' so an icon with no file name stays as it is
    <Fact>
    Public Sub OnlyTheFileNameMatchesAndBlankNamesAreSkipped()
        Dim tIcons As String() = RunTrayManager({"0" & vbTab & "C:\Program Files\Acme\AcmePanel.exe" & vbTab & "Acme", _
            "1" & vbTab & "C:\AcmePanel.exe\Other.exe" & vbTab & "Other", _
            "0" & vbTab & "C:\Tools\MyAcmePanel.exe" & vbTab & "Mine", _
            "0" & vbTab & "C:\Tools\" & vbTab & "None"}, "", " ", " ACMEPANEL.EXE ")
        Assert.Equal({"2", "1", "0", "0"}, Array.ConvertAll(tIcons, Function(tLine) tLine.Split(vbTab(0))(0)))
    End Sub

End Class
