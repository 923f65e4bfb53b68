' One process record from a Toolhelp snapshot. dwSize must equal Size before Process32First fills
' it, and szExeFile holds the executable name in up to 260 characters. th32ParentProcessID is the
' value GetChildProcesses and MotherProcess compare.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Public Structure ProcessEntry32
    Dim dwSize As Integer
    Dim cntUsage As Integer
    Dim th32ProcessID As Integer
    Dim th32DefaultHeapID As IntPtr
    Dim th32ModuleID As Integer
    Dim cntThreads As Integer
    Dim th32ParentProcessID As Integer
    Dim pcPriClassBase As Integer
    Dim dwFlags As Integer
    <VBFixedString(260), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Dim szExeFile As String
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ProcessEntry32))
      End Get
    End Property
  End Structure
End Class
