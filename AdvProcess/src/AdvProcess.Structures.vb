' Sequential layouts that mirror the native records which the AdvProcess calls fill or read:
' Toolhelp module and thread entries, the process parameters block, CreateProcess output, system
' information, startup data and the token user SID records. Fixed-size strings and arrays are
' marked ByValTStr or ByValArray so that Marshal.SizeOf, and therefore each Size property,
' includes their full inline length. IntPtr fields follow the running process's pointer size.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' szModule and szExePath are inline character arrays of 256 and 260 entries, so Size counts them
  ''' in full; dwSize is set to that Size before a Toolhelp module call.
  ''' </summary>
  Public Structure ModuleEntry32
    Dim dwSize As Integer
    Dim th32ModuleID As Integer
    Dim th32ProcessID As Integer
    Dim GlblcntUsage As Integer
    Dim ProccntUsage As Integer
    Dim modBaseAddr As IntPtr
    Dim modBaseSize As Integer
    Dim hModule As IntPtr
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Dim szModule As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260), VBFixedString(260)> Dim szExePath As String
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ModuleEntry32))
      End Get
    End Property
  End Structure

  Public Structure ThreadEntry32
    Dim dwSize As Integer
    Dim cntUsage As Integer
    Dim th32ThreadID As Integer
    Dim th32OwnerProcessID As Integer
    Dim tpBasePri As Integer
    Dim tpDeltaPri As Integer
    Dim dwFlags As Integer
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ThreadEntry32))
      End Get
    End Property
  End Structure

  ''' <summary>
  ''' The 16 reserved bytes and the 10 pointers pad ImagePathName out to its offset.
  ''' GetProcessParametersInfo copies this block out of the target at PEB.ProcessParameters. The two
  ''' strings still point into the target and need ReadProcessUnicodeString.
  ''' </summary>
  Public Structure RtlUserProcessParameters
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim Reserved1() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Dim Reserved2() As IntPtr
    Dim ImagePathName As UnicodeString
    Dim CommandLine As UnicodeString
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(RtlUserProcessParameters))
      End Get
    End Property
  End Structure


  ''' <summary>
  ''' Start has CreateProcess write this block to unmanaged memory and then copies it back. It keeps
  ''' only Id and closes both handles.
  ''' </summary>
  Public Structure ProcessInformation
    Dim Process As IntPtr
    Dim Thread As IntPtr
    Dim Id As UInt32
    Dim ThreadId As UInt32
  End Structure

  ''' <summary>
  ''' wProcessorArchitecture is the low 16 bits of dwOemId and wReserved the high. Each pointer
  ''' field takes the process's pointer size.
  ''' </summary>
  Public Structure SystemInfo
    Dim wProcessorArchitecture As UInt16
    Dim wReserved As UInt16
    Dim dwPageSize As UInt32
    Dim lpMinimumApplicationAddress As IntPtr
    Dim lpMaximumApplicationAddress As IntPtr
    Dim dwActiveProcessorMask As IntPtr
    Dim dwNumberOfProcessors As UInt32
    Dim dwProcessorType As UInt32
    Dim dwAllocationGranularity As UInt32
    Dim wProcessorLevel As UInt16
    Dim wProcessorRevision As UInt16
    ReadOnly Property dwOemId As UInt32
      Get
        ' Rebuilds the combined 32-bit value: architecture 9 with wReserved 1 gives 9 Or 65536 =
        ' 65545.
        Return wProcessorArchitecture Or (CUInt(wReserved) << 16)
      End Get
    End Property
  End Structure

  ''' <summary>
  ''' Start passes the startup block to CreateProcess only as the pointer
  ''' ProcessStartOption.StartupInfo. Nothing in AdvProcess marshals this structure itself.
  ''' </summary>
  Public Structure StartupInfo
    Dim cb As UInt32
    Dim Reserved As String
    Dim Desktop As String
    Dim Title As String
    Dim X As UInt32
    Dim Y As UInt32
    Dim XSize As UInt32
    Dim YSize As UInt32
    Dim XCountChars As UInt32
    Dim YCountChars As UInt32
    Dim FillAttributes As UInt32
    Dim Flags As UInt32
    Dim ShowWindow As UInt16
    Dim Reserved2 As UInt16
    Dim Reserved3 As IntPtr
    Dim StdInput As IntPtr
    Dim StdOutput As IntPtr
    Dim StdError As IntPtr
  End Structure

  Public Structure Sid
    Dim Revision As Byte
    Dim SubAuthorityCount As Byte
    Dim IdentifierAuthority As SidIdentifierAuthority
    Dim SubAuthority As UInt32
  End Structure

  ''' <summary>
  ''' Sid is an address inside the buffer that GetTokenInformation filled, so it is valid only while
  ''' that buffer is allocated.
  ''' </summary>
  Public Structure SidAndAttributes
    Dim Sid As IntPtr
    Dim Attributes As UInt32
  End Structure

  Public Structure SidIdentifierAuthority
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Dim Value() As Byte
  End Structure

  ''' <summary>
  ''' GetProcessDomainUsername reads this from the start of the TokenUser buffer and hands User.Sid
  ''' to LookupAccountSid.
  ''' </summary>
  Public Structure TokenUser
    Dim User As SidAndAttributes
  End Structure
End Class
