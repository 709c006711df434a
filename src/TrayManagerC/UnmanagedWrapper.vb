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

End Namespace
