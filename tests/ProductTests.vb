Imports Microsoft.Win32
Imports Xunit

' The product found from HKLM, its details, and HRTM in its HKCU key
Public Class ProductTests
    Inherits RegistryTest

    ' Installs product Acme at C:\Program Files\Acme under the given SOFTWARE form, with its Product
    ' value at ProductPath and each detail named after its subkey
    Private Shared Sub InstallAcme(ByVal Software As String, ByVal ProductPath As String)
        SetMachineValue(Software & "\OBSAZA\OmniStore\YoStore", "PATH", "C:\Program Files\Acme")
        SetMachineValue(Software & "\OBSAZA\OmniStore\Product", "Other", "C:\Program Files\Other\")
        SetMachineValue(Software & "\OBSAZA\OmniStore\Product", "Acme", ProductPath)
        For Each tDetail As String In {"WORKID", "PNAME", "PFNAME", "SNAME", "URI"}
            SetMachineValue(Software & "\OBSAZA\OmniStore\Product\" & tDetail, "Acme", "Acme " & tDetail)
        Next
    End Sub

    <Fact>
    Public Sub HrtmIsRecordedUnderTheInstalledProductWithItsDetails()
        InstallAcme("SOFTWARE", "c:\program files\acme\")
        Dim tManager As New Global.TrayManager.TrayManager
        tManager.HadRunRunTrayManager = True
        Assert.Equal("1", Registry.CurrentUser.OpenSubKey("software\obsaza\omnistore\acme").GetValue("HRTM"))
        Assert.Null(Registry.CurrentUser.OpenSubKey("software\obsaza\omnistore\yostore"))
        Assert.True(tManager.HadRunRunTrayManager)
        Assert.Equal({"Acme", "Acme WORKID", "Acme PNAME", "Acme PFNAME", "Acme SNAME", "Acme URI"}, _
            {tManager.sProductName, tManager.WorkID, tManager.PanelAPFileName, tManager.ProductFullName, tManager.ServiceAPFileName, tManager.ProductURI})
    End Sub

    <Fact>
    Public Sub NoMatchingProductGivesTheDefaultsAndKeepsHrtmUnderYoStore()
        InstallAcme("SOFTWARE", "C:\Program Files\Acme Old")
        Dim tManager As New Global.TrayManager.TrayManager
        tManager.HadRunRunTrayManager = True
        Assert.Equal("1", Registry.CurrentUser.OpenSubKey("software\obsaza\omnistore\yostore").GetValue("HRTM"))
        Assert.Equal({"YoStore", "", "BriveriaWSPanel.exe", "WebStorage", "BriveriaWSService.exe", "asuscloud://aws.launch/"}, _
            {tManager.sProductName, tManager.WorkID, tManager.PanelAPFileName, tManager.ProductFullName, tManager.ServiceAPFileName, tManager.ProductURI})
    End Sub

    ' The product's install is found through the Wow6432Node form too
    <Fact>
    Public Sub WorkFolderAndProductFallBackToTheWow6432NodeForm()
        InstallAcme("SOFTWARE\Wow6432Node", "C:\Program Files\Acme")
        Dim tManager As New Global.TrayManager.TrayManager
        tManager.HadRunRunTrayManager = True
        Assert.Equal("C:\Program Files\Acme\", tManager.WorkFolder)
        Assert.Equal("1", Registry.CurrentUser.OpenSubKey("software\obsaza\omnistore\acme").GetValue("HRTM"))
    End Sub

    ' 64-bit Windows, told by ProgramFilesDir (x86), reads SOFTWARE paths from their WOW6432NODE form
    <Fact>
    Public Sub OpenLocalMachineRegReadsTheWow6432NodeFormOn64BitWindows()
        SetMachineValue("SOFTWARE\OBSAZA\OmniStore\YoStore", "PATH", "C:\Plain")
        SetMachineValue("SOFTWARE\Wow6432Node\OBSAZA\OmniStore\YoStore", "PATH", "C:\Wow")
        SetMachineValue("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion", "ProgramFilesDir (x86)", "C:\Program Files (x86)")
        Assert.True(New Global.TrayManager.TrayManager().System_OSPlatformIsX64)
        Assert.Equal("C:\Wow", New Global.TrayManager.TrayManager().OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("PATH"))
        ' Once the product is loaded, a path moved into its subtree is read in the same form
        InstallAcme("SOFTWARE\Wow6432Node", "C:\Program Files\Acme")
        SetMachineValue("SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Acme", "PATH", "C:\Wow\Acme")
        Dim tManager As New Global.TrayManager.TrayManager
        tManager.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore")
        Assert.Equal("C:\Wow\Acme", tManager.OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("PATH"))
    End Sub

    ' Once the product's details are loaded, a YoStore path and a path with no product part both
    ' move into the product's subtree; before that, paths stay as they are
    <Fact>
    Public Sub OmniStorePathsMoveIntoTheProductOnceItIsLoaded()
        InstallAcme("SOFTWARE", "C:\Program Files\Acme")
        Dim tManager As New Global.TrayManager.TrayManager
        Assert.Equal("SOFTWARE\OBSAZA\OmniStore\YoStore\X", tManager.GetRealProductCurrentUserRegPath("SOFTWARE\OBSAZA\OmniStore\YoStore\X"))
        tManager.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore")
        Assert.Equal("software\obsaza\omnistore\Acme\x", tManager.GetRealProductCurrentUserRegPath("SOFTWARE\OBSAZA\OmniStore\YoStore\X"))
        Assert.Equal("software\obsaza\omnistore\Acme\x", tManager.GetRealProductCurrentUserRegPath("SOFTWARE\OBSAZA\OmniStore\X"))
    End Sub

End Class
