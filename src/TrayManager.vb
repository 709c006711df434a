' Works out which installed product this copy belongs to and opens that product's registry keys.
' On form load it asks the notification area to always show the icons of the programs named on the
' command line, and records whether that worked. GetWorkIDInfo matches WorkFolder against the
' folder values under the Product key to pick the product name, then loads that product's file
' names, URI and work ID into private fields. Once the service file name is loaded,
' GetRealProductCurrentUserRegPath redirects store paths into the product's own subtree, and both
' registry openers go through it. OpenCurrentUserReg triggers that loading, so local-machine
' lookups made before the first current-user open are not redirected.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Security.Cryptography

Partial Public Class TrayManager


    <runtime.interopservices.dllimport("kernel32.dll", entrypoint:="IsWow64Process", setlasterror:=True, callingconvention:=runtime.interopservices.callingconvention.StdCall)> _
    Public Shared Function IsWow64Process(ByVal hProcess As IntPtr, ByRef Wow64Process As Boolean) As Boolean
    End Function


    Friend Shared HadGetOP6432 As Boolean = False

    Friend Shared OPIs64 As Boolean = False


    ''' <summary>
    ''' Empty means not yet found, so the getter reads the registry again on each call until a
    ''' non-empty path is stored.
    ''' </summary>
    Private strWorkFolder As String = ""
    Public Property WorkFolder() As String
        Get
            ' The native path is tried first, then the WOW6432Node one; a missing key throws on
            ' GetValue and is swallowed. A value read here is returned as stored, and the trailing
            ' backslash is only added on later calls.
            If strWorkFolder = "" Then
                Try
                    strWorkFolder = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("PATH", ""))
                Catch ex As Exception
                End Try
                Try
                    If strWorkFolder = "" Then
                        strWorkFolder = CStr(OpenLocalMachineReg("SOFTWARE\Wow6432Node\OBSAZA\OmniStore\YoStore").GetValue("PATH", ""))
                    End If
                Catch ex As Exception
                End Try
                Return strWorkFolder
            Else
                If strWorkFolder.EndsWith("\") Then
                    Return strWorkFolder
                Else
                    Return strWorkFolder + "\"
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' A Nothing value is stored as "\", since concatenating Nothing with a string yields
            ' just that string.
            If value IsNot Nothing AndAlso value.EndsWith("\") Then
                strWorkFolder = value
            Else
                strWorkFolder = value + "\"
            End If
        End Set
    End Property


    ''' <summary>
    ''' The OS counts as 64-bit when the ProgramFilesDir (x86) value is found under either view; a
    ''' missing key throws on GetValue, leaving tstr empty.
    ''' </summary>
    Public ReadOnly Property System_OSPlatformIsX64() As Boolean
        Get
            Try
                Dim tstr As String = ""
                Try
                    tstr = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", False).GetValue("ProgramFilesDir (x86)", ""))
                Catch ex As Exception
                End Try
                If tstr = "" Then
                    Try
                        tstr = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion", False).GetValue("ProgramFilesDir (x86)", ""))
                    Catch ex As Exception
                    End Try
                    If tstr = "" Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the key is missing in every view tried. The whole path is uppercased,
    ''' so the prefix checks below compare uppercase text.
    ''' </summary>
    Public Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As RegistryKey
        RegPath = RegPath.ToUpper(Globalization.CultureInfo.InvariantCulture)
        If RegPath.StartsWith("SOFTWARE\OBSAZA\OmniStore\Product".ToUpper(Globalization.CultureInfo.InvariantCulture)) Then
        Else
            ' Paths outside the shared Product subtree are redirected to the current product's own
            ' subtree; the rewrite comes back lowercased, so it is uppercased again.
            RegPath = GetRealProductCurrentUserRegPath(RegPath).ToUpper(Globalization.CultureInfo.InvariantCulture)
        End If
        Dim tKey As RegistryKey = Nothing
        Try
            If System_OSPlatformIsX64 = True Then
                ' Windows version 6.0 opens the path as given; later 64-bit versions go to the
                ' WOW6432NODE branch.
                If Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 0 Then
                    Try
                        tKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                    Catch ex As Exception
                        tKey = Nothing
                    End Try
                Else
                    ' The rewrite keeps everything after the first eight characters, so
                    ' "SOFTWARE\ABC" becomes "SOFTWARE\WOW6432NODE\ABC". Paths outside SOFTWARE
                    ' are not opened here and go to the fallback below.
                    If RegPath.StartsWith("SOFTWARE") Then
                        If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then
                        Else
                            If RegPath = "SOFTWARE" Then
                            ElseIf RegPath.Length >= 9 Then
                                RegPath = RegPath.Substring(8)
                                RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                            End If
                            Try
                                tKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                            Catch ex As Exception
                                tKey = Nothing
                            End Try
                        End If
                    End If
                End If
            Else
                tKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            End If
        Catch ex As Exception
        End Try
        ' The fallback first opens the path as it stands now, which on 64-bit Windows other than
        ' 6.0 is already the WOW6432NODE form. It then rewrites the path only if it does not start
        ' with that prefix. Exceptions here are not caught.
        If tKey Is Nothing Then
            tKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            If tKey Is Nothing Then
                If RegPath.StartsWith("SOFTWARE") Then
                    If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then
                    Else
                        If RegPath = "SOFTWARE" Then
                        ElseIf RegPath.Length >= 9 Then
                            RegPath = RegPath.Substring(8)
                            RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                        End If
                        Try
                            tKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Catch ex As Exception
                            tKey = Nothing
                        End Try
                    End If
                End If
            End If
        End If
        Return tKey
    End Function


    Private strPanelAPFileName As String = ""
    Private strProductURI As String = ""
    Private strProductFullName As String = ""
    Private strWorkID As String = ""
    Private strProductName As String = ""
    ''' <summary>
    ''' Each value name under the Product key is a product name, and its data is that product's
    ''' folder. Both sides are lowercased and given a trailing backslash, so "C:\App" matches
    ''' "c:\app\". The last matching name wins. Any exception, such as a missing Product key, skips
    ''' all remaining reads.
    ''' </summary>
    Private Sub GetWorkIDInfo()
        Dim tRegKeys() As String
        Dim tRegKey As String = ""
        Dim RegPath As String
        Try
            If WorkFolder.Trim <> "" Then
                tRegKeys = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product").GetValueNames
                If Not tRegKeys Is Nothing Then
                    If tRegKeys.Length > 0 Then
                        Dim thisWorkFolder As String = WorkFolder.ToLower(Globalization.CultureInfo.CurrentCulture)
                        If thisWorkFolder.EndsWith("\") = False Then
                            thisWorkFolder = thisWorkFolder + "\"
                        End If
                        For Each tRegKey In tRegKeys
                            RegPath = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product").GetValue(tRegKey, "").ToString.ToLower(Globalization.CultureInfo.CurrentCulture)
                            If RegPath.EndsWith("\") = False Then
                                RegPath = RegPath + "\"
                            End If
                            If RegPath = thisWorkFolder Then
                                strProductName = tRegKey
                            End If
                        Next
                    End If
                End If
            End If
            ' With no folder match, sProductName supplies its default name, and the five values
            ' are read under that name. Each comes from the subkey named after the value it holds.
            If sProductName.Trim <> "" Then
                strWorkID = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\WORKID").GetValue(sProductName, ""))
                strPanelAPFileName = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\PNAME").GetValue(sProductName, ""))
                strProductFullName = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\PFNAME").GetValue(sProductName, ""))
                strServiceAPFileName = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\SNAME").GetValue(sProductName, ""))
                strProductURI = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\URI").GetValue(sProductName, ""))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' No rewrite happens until strServiceAPFileName has been loaded. A rewritten path comes back
    ''' lowercased, e.g. "SOFTWARE\OBSAZA\OmniStore\YoStore\X" becomes
    ''' "software\obsaza\omnistore\" + product + "\x".
    ''' </summary>
    Public Function GetRealProductCurrentUserRegPath(ByVal RegPath As String) As String
        Dim tResult As String = RegPath
        Dim RunProduct_RegPath As String = "SOFTWARE\OBSAZA\OmniStore"
        RunProduct_RegPath = RunProduct_RegPath.ToLower
        If strServiceAPFileName <> "" Then
            ' A path that already contains the product segment is returned unchanged and is not
            ' lowercased. The product name is inserted in its registered case.
            If RegPath.ToLower.IndexOf(RunProduct_RegPath + "\" + sProductName) < 0 Then
                If RegPath.ToLower.IndexOf(RunProduct_RegPath + "\yostore") >= 0 Then
                    tResult = RegPath.ToLower.Replace(RunProduct_RegPath + "\yostore", RunProduct_RegPath + "\" + sProductName)
                Else
                    tResult = RegPath.ToLower.Replace(RunProduct_RegPath, RunProduct_RegPath + "\" + sProductName)
                End If
            End If
        End If
        Return tResult
    End Function

    ''' <summary>
    ''' While WorkFolder is set and any of the three fields is still empty, product info is reloaded
    ''' on every call. CreateSubKey opens the key for read and write, creating it if absent.
    ''' </summary>
    Public Function OpenCurrentUserReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As RegistryKey
        If WorkFolder.Trim <> "" Then
            If strServiceAPFileName = "" Or strPanelAPFileName = "" Or strWorkID = "" Then
                GetWorkIDInfo()
            End If
        End If
        RegPath = GetRealProductCurrentUserRegPath(RegPath)
        Return Registry.CurrentUser.CreateSubKey(RegPath, _
        Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
    End Function

    ''' <summary>
    ''' This and the other file-name, URI and full-name properties fall back to a built-in default
    ''' when their field is empty. They never trigger GetWorkIDInfo themselves.
    ''' </summary>
    Public ReadOnly Property PanelAPFileName() As String
        Get
            If strPanelAPFileName = "" Then
                Return "BriveriaWSPanel.exe"
            Else
                Return strPanelAPFileName
            End If
        End Get
    End Property

    Public ReadOnly Property ProductURI() As String
        Get
            If strProductURI = "" Then
                Return "asuscloud://aws.launch/"
            Else
                Return strProductURI
            End If
        End Get
    End Property

    Public ReadOnly Property ProductFullName() As String
        Get
            If strProductFullName = "" Then
                Return "WebStorage"
            Else
                Return strProductFullName
            End If
        End Get
    End Property


    Public ReadOnly Property WorkID() As String
        Get
            Return strWorkID
        End Get
    End Property

    ''' <summary>
    ''' The default is written into the field, so once read it stays unless a folder match in
    ''' GetWorkIDInfo overwrites it.
    ''' </summary>
    Public ReadOnly Property sProductName() As String
        Get
            If strProductName = "" Then
                strProductName = "YoStore"
            End If
            Return strProductName
        End Get
    End Property


    ''' <summary>
    ''' Besides naming the service file, a non-empty value is what enables path redirection in
    ''' GetRealProductCurrentUserRegPath.
    ''' </summary>
    Private strServiceAPFileName As String = ""

    Public ReadOnly Property ServiceAPFileName() As String
        Get
            If strServiceAPFileName = "" Then
                Return "BriveriaWSService.exe"
            Else
                Return strServiceAPFileName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each non-blank command-line argument is a program file name whose tray icon should always
    ''' show. Registering the callback lets the tray report its icons through Notify, which raises
    ''' HadShowNotifyIconCount on each match.
    ''' </summary>
    Private Sub TrayManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim uw As New TrayManagerC.UnmanagedWrapper
        Try
            Dim i As Integer
            For i = 0 To My.Application.CommandLineArgs.Count - 1
                If String.IsNullOrEmpty(My.Application.CommandLineArgs(i).Trim) = False Then
                    uw.AddShowNotifyIconAppName(My.Application.CommandLineArgs(i).Trim)
                End If
            Next
            uw.ShowNotifyIcons()
        Catch ex As Exception
        End Try

        ' The count is polled up to 501 times with 10 ms sleeps, about five seconds. If COM
        ' creation failed, the count stays zero, the full wait runs, and False is recorded.
        Dim tnum As Int64 = 0
        While uw.HadShowNotifyIconCount = 0
            tnum += 1
            If tnum > 500 Then
                Exit While
            End If
            System.Threading.Thread.Sleep(10)
        End While
        If uw.HadShowNotifyIconCount = 0 Then
            Me.HadRunRunTrayManager = False
        Else
            Me.HadRunRunTrayManager = True
        End If
        ' The form only performs this one pass, so the application exits as soon as the result is
        ' saved.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Stored as the string "1" or "0" in the HRTM value of the product's current-user key, which
    ''' OpenCurrentUserReg creates if missing. A missing value reads as "0", and any other text
    ''' reads as True.
    ''' </summary>
    Public Property HadRunRunTrayManager() As Boolean
        Get
            Dim tValue As String
            Using tKey As RegistryKey = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore")
                tValue = tKey.GetValue("HRTM", "0")
            End Using
            If tValue = "0" Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            Using tKey As RegistryKey = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True)
                If value = True Then
                    tKey.SetValue("HRTM", "1")
                Else
                    tKey.SetValue("HRTM", "0")
                End If
            End Using
        End Set
    End Property

End Class
