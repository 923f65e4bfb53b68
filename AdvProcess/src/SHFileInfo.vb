' Output block for SHGetFileInfo in SmallIcon. hIcon is an icon handle that SmallIcon releases
' with DestroyIcon after drawing.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Private Structure SHFileInfo
    Dim hIcon As IntPtr
    Dim iIcon As IntPtr
    Dim Attributes As UInt32
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Dim DisplayName As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Dim TypeName As String
  End Structure
End Class
