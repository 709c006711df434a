Namespace TrayManagerC

#Region "NOTIFYITEM declare"
    ' If you're creating your own instance of NOTIFYITEM struct,
    ' make sure you preload these two with your values
    Public Structure GUID
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Dim a As Int32
        <System.Runtime.InteropServices.FieldOffset(1)> _
        Dim b As Int16
        <System.Runtime.InteropServices.FieldOffset(2)> _
        Dim c As Int16
        <System.Runtime.InteropServices.FieldOffset(3)> _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> _
        Dim d() As Byte
    End Structure

    ' Represents the internal unmanaged class responsible for
    ' holding these icons
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Structure NOTIFYITEM
        ''' <summary>
        ''' Sequential layout maps these fields, in declared order, onto the native structure, so do
        ''' not reorder or insert fields. With CharSet.Auto the strings marshal as Unicode on
        ''' NT-based Windows.
        ''' </summary>
        Public pszExeName As String
        Public pszTip As String
        Public hIcon As IntPtr
        Public hWnd As IntPtr
        Public dwPreference As UInt32
        Public uID As UInt32
        Public GuidItem As GUID
    End Structure
#End Region

#Region "TrayNotify declare"
    ' Explorer's notification area, created through COM
    <System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("25DEAD04-1EAC-4911-9E3A-AD0A4AB560FD")> _
    Public Class TrayNotify
    End Class

    ' Only the members called here, in their vtable order
    <System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("FB852B2C-6BAD-4605-9551-F15F87830935"), _
    System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ITrayNotify
        Sub RegisterCallback(ByVal callback As INotificationCB)
        Sub SetPreference(<System.Runtime.InteropServices.In()> ByRef notifyItem As NOTIFYITEM)
    End Interface

    ' The tray calls Notify for each icon it knows, and again as icons come and change
    <System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("D782CCBA-AFB0-43F1-94DB-FDA3779EACCB"), _
    System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface INotificationCB
        Sub Notify(ByVal nEvent As UInt32, <System.Runtime.InteropServices.In()> ByRef notifyItem As NOTIFYITEM)
    End Interface
#End Region

    ' Sets the tray icons of the added programs (by file name) to always show
    Public Class UnmanagedWrapper
        Implements INotificationCB

        Public HadShowNotifyIconCount As Integer = 0
        Private ShowNotifyIconAppNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private Tray As ITrayNotify

        Public Sub AddShowNotifyIconAppName(ByVal AppName As String)
            ShowNotifyIconAppNames.Add(AppName)
        End Sub

        Public Sub ShowNotifyIcons()
            Tray = CType(New TrayNotify, ITrayNotify)
            Tray.RegisterCallback(Me)
        End Sub

        Public Sub Notify(ByVal nEvent As UInt32, ByRef notifyItem As NOTIFYITEM) Implements INotificationCB.Notify
            If ShowNotifyIconAppNames.Contains(notifyItem.pszExeName.Substring(notifyItem.pszExeName.LastIndexOf("\") + 1)) Then
                ' 2 = always show
                notifyItem.dwPreference = 2
                Tray.SetPreference(notifyItem)
                HadShowNotifyIconCount += 1
            End If
        End Sub
    End Class

End Namespace
