' Turns Win32 process calls into per-process snapshot objects. Shared functions list processes
' from Toolhelp snapshots, start, terminate, suspend and resume them, and read another process's
' memory in a fixed chain: NtQueryInformationProcess yields PebBaseAddress, ReadProcessMemory
' copies the PEB, and its Ldr and ProcessParameters pointers lead to the loader module list and
' the process parameters, whose UnicodeString buffers take one more read. AdvProcessInfo runs that
' chain in its constructor and caches the results. IsDebugged, MotherProcess, Platform and
' SmallIcon query again on every access. Many calls share the scratch length RefLen.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Holds the native entry points. Declare statements without a charset modifier marshal strings
  ''' as ANSI, which is why the string-taking calls use the A variants or StringBuilder buffers.
  ''' Most return zero for failure and nonzero for success.
  ''' </summary>
  Protected Class AdvProcessAPI

    ''' <summary>
    ''' StartupInfo and ProcessInformation are raw pointers, so the caller allocates both blocks. A
    ''' nonzero result means success. Its strings, like LookupAccountSid's SystemName, may be
    ''' Nothing, so they go as plain LPStr pointers that nothing copies back.
    ''' </summary>
    Declare Function CreateProcess Lib "kernel32.dll" Alias "CreateProcessA" ( _
    <MarshalAs(UnmanagedType.LPStr)> ByVal ApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal CommandLine As String, _
    ByVal ProcessAttributes As IntPtr, ByVal ThreadAttributes As IntPtr, _
    ByVal InheritHandles As Boolean, ByVal CreationFlags As UInt32, _
    ByVal Environment As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal CurrentDirectory As String, _
    ByVal StartupInfo As IntPtr, ByVal ProcessInformation As IntPtr) As Integer

    ''' <summary>
    ''' HandleCount receives the number of open handles in the target; the handle needs query
    ''' rights.
    ''' </summary>
    Declare Function GetProcessHandleCount Lib "kernel32.dll" ( _
    ByVal Process As IntPtr, ByRef HandleCount As UInt32) As Integer

    ''' <summary>
    ''' Reports the machine's real architecture even when called from a 32-bit process on 64-bit
    ''' Windows, which GetSystemArchitecture relies on.
    ''' </summary>
    Declare Sub GetNativeSystemInfo Lib "kernel32.dll" ( _
    ByRef SystemInfo As SystemInfo)

    ''' <summary>
    ''' The out flag is True for a 32-bit process running under WOW64; Platform reads True as x86
    ''' whatever the parameter is called.
    ''' </summary>
    Declare Function IsWow64Process Lib "kernel32.dll" ( _
    ByVal Process As IntPtr, ByRef Is64BitProcess As Boolean) As Integer

    ''' <summary>
    ''' Size is the buffer capacity in characters; the result is the length written, or zero on
    ''' failure.
    ''' </summary>
    Declare Function GetSystemDirectory Lib "kernel32.dll" ( _
    ByVal Buffer As Text.StringBuilder, ByVal Size As Integer) As Integer

    Declare Function GetWindowsDirectory Lib "kernel32.dll" ( _
    ByVal Buffer As Text.StringBuilder, ByVal Size As Integer) As Integer


    ''' <summary>
    ''' This overload and the one below differ only in the exit code type. The shared Terminate
    ''' passes a UInt32 and AdvProcessInfo.Terminate an Integer.
    ''' </summary>
    Declare Function TerminateProcess Lib "kernel32.dll" (ByVal Process As IntPtr, ByVal ExitCode As UInt32) As Integer
    ''' <summary>
    ''' With SnapshotFlags.Process the ProcessId argument is ignored and every process is listed;
    ''' the snapshot must be released with CloseHandle.
    ''' </summary>
    Declare Function CreateToolhelp32Snapshot Lib "kernel32.dll" (ByVal Flags As SnapshotFlags, ByVal ProcessId As Integer) As Integer
    Declare Function CloseHandle Lib "kernel32.dll" (ByVal Handle As IntPtr) As Integer
    ''' <summary>
    ''' Returns a zero handle on failure, which every caller here tests before use; a nonzero handle
    ''' must be closed with CloseHandle.
    ''' </summary>
    Declare Function OpenProcess Lib "kernel32.dll" (ByVal Access As ProcessAccess, ByVal Inherit As Boolean, ByVal ProcessId As UInt32) As IntPtr
    Declare Function TerminateProcess Lib "kernel32.dll" (ByVal Process As IntPtr, ByVal ExitCode As Integer) As Integer
    ''' <summary>
    ''' PE32.dwSize must already equal ProcessEntry32.Size. First and Next return zero when there is
    ''' no entry left to copy.
    ''' </summary>
    Declare Function Process32First Lib "kernel32.dll" (ByVal Snapshot As IntPtr, ByRef PE32 As ProcessEntry32) As Integer
    Declare Function Process32Next Lib "kernel32.dll" (ByVal Snapshot As IntPtr, ByRef PE32 As ProcessEntry32) As Integer
    ''' <summary>
    ''' Returns zero on failure, which ProcessPriorityInfo stores as is.
    ''' </summary>
    Declare Function GetPriorityClass Lib "kernel32.dll" (ByVal Process As IntPtr) As Integer
    ''' <summary>
    ''' Both masks are pointer-sized: processors 0 to 31 in a 32-bit process, 0 to 63 in a 64-bit one.
    ''' </summary>
    Declare Function GetProcessAffinityMask Lib "kernel32.dll" (ByVal Process As IntPtr, ByRef ProcessAffinityMask As IntPtr, ByRef SystemProcessAffinityMask As IntPtr) As Integer
    Declare Function GetProcessIoCounters Lib "kernel32.dll" (ByVal Process As IntPtr, ByRef IOC As IoCounters) As Integer
    Declare Function SetPriorityClass Lib "kernel32.dll" (ByVal Process As IntPtr, ByVal PriorityClass As ProcessPriorityClass) As Integer
    Declare Function SetProcessAffinityMask Lib "kernel32.dll" (ByVal Process As IntPtr, ByRef ProcessAffinityMask As Integer) As Integer
    Declare Function SetProcessPriorityBoost Lib "kernel32.dll" (ByVal Process As IntPtr, ByVal DisablePriorityBoost As Integer) As Integer
    Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal Process As IntPtr, ByVal MinWorkingSetSize As Integer, ByVal MaxWorkingSetSize As Integer) As Integer
    Declare Function GetProcessPriorityBoost Lib "kernel32.dll" (ByVal Process As IntPtr, ByRef Disable As Integer) As Integer
    Declare Function GetProcessVersion Lib "kernel32.dll" (ByVal ProcessId As Integer) As Integer
    Declare Function GetProcessTimes Lib "kernel32.dll" (ByVal Process As IntPtr, ByRef CreationTime As FileTime, ByRef ExitTime As FileTime, ByRef KernelTime As FileTime, ByRef UserTime As FileTime) As Integer
    Declare Function HeapAlloc Lib "kernel32.dll" (ByVal Heap As IntPtr, ByVal Flags As Integer, ByVal Size As Integer) As IntPtr
    Declare Function GetProcessHeap Lib "kernel32.dll" () As IntPtr
    ''' <summary>
    ''' Copies Size bytes from BaseAddress in the target into Buffer in this process and returns
    ''' zero on failure. Callers pass RefLen to receive the byte count.
    ''' </summary>
    Declare Function ReadProcessMemory Lib "kernel32.dll" (ByVal Process As IntPtr, ByVal BaseAddress As IntPtr, ByVal Buffer As IntPtr, ByVal Size As UInt32, ByRef NumberOfBytesRead As IntPtr) As Integer
    'https://msdn.microsoft.com/en-us/library/windows/desktop/aa379295(v=vs.85).aspx
    Declare Function OpenProcessToken Lib "advapi32.dll" (ByVal Process As IntPtr, ByVal DesiredAccess As Integer, ByRef Token As IntPtr) As Integer

    ''' <summary>
    ''' Suspend attaches the calling process as the target's debugger; Resume detaches with
    ''' DebugActiveProcessStop. The attach fails if the target already has a debugger.
    ''' </summary>
    Declare Function DebugActiveProcess Lib "kernel32.dll" (ByVal ProcessId As UInt32) As Integer
    Declare Function DebugActiveProcessStop Lib "kernel32.dll" (ByVal ProcessId As UInt32) As Integer

    Declare Function GetProcessImageFileName Lib "psapi.dll" (ByVal Process As IntPtr, ByRef Buffer As String, ByVal BufferLength As Integer) As Integer
    ''' <summary>
    ''' SizeOfArray and RequiredLength count bytes, not array entries.
    ''' </summary>
    Declare Function EnumProcesses Lib "psapi.dll" (ByVal Processes() As Integer, ByVal SizeOfArray As Integer, ByRef RequiredLength As Integer) As Integer
    ''' <summary>
    ''' Size must equal PMCEX.cb, which ProcessMemoryInfo sets to ProcessMemoryCountersEx.Size.
    ''' </summary>
    Declare Function GetProcessMemoryInfo Lib "psapi.dll" (ByVal Process As IntPtr, ByRef PMCEX As ProcessMemoryCountersEx, ByVal Size As Integer) As Integer
    Declare Function GetPerformanceInfo Lib "psapi.dll" (ByRef PerformanceInformation As PerformanceInformation, ByVal Size As UInt32) As Integer
    ''' <summary>
    ''' Returns an NTSTATUS: zero is success, any other value a failure code. ReturnLength receives
    ''' the bytes written.
    ''' </summary>
    Declare Function NtQueryInformationProcess Lib "ntdll.dll" (ByVal Process As IntPtr, ByVal ProcessInformationClass As ProcessInformationClass, ByVal ProcessInformation As IntPtr, ByVal ProcessInformationLength As Integer, ByRef ReturnLength As Integer) As Integer

    ''' <summary>
    ''' With a null buffer and zero length the call fails but writes the needed size to
    ''' ReturnLength; GetProcessDomainUsername uses that to size its buffer.
    ''' </summary>
    Declare Function GetTokenInformation Lib "Advapi32.dll" (ByVal Token As IntPtr, ByVal TokenInformationClass As TokenInformationClass, ByVal TokenInformation As IntPtr, ByVal TokenInformationLength As Integer, ByRef ReturnLength As Integer) As Integer

    ''' <summary>
    ''' A Nothing SystemName resolves the SID on the local computer. Both name lengths are character
    ''' counts, passed in as capacities and updated on return.
    ''' </summary>
    Declare Function LookupAccountSid Lib "advapi32.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal SystemName As String, ByVal Sid As IntPtr, ByVal AccountName As Text.StringBuilder, ByRef AccountNameLength As UInt32, ByVal DomainName As Text.StringBuilder, ByRef DomainNameLength As UInt32, ByRef use As Integer) As Integer

    Declare Function GetGuiResources Lib "user32.dll" (ByVal Process As IntPtr, ByVal Flags As ObjectFlags) As Integer
    ''' <summary>
    ''' Icons that SHGetFileInfo returns belong to the caller, so SmallIcon destroys its icon once
    ''' it has drawn it.
    ''' </summary>
    Declare Function DestroyIcon Lib "user32.dll" (ByVal Icon As IntPtr) As Integer

    Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfoA" (ByVal Path As String, ByVal FileAttributes As Integer, ByVal FileInfo As IntPtr, ByVal SizeFileInfo As Integer, ByVal Flags As Integer) As Integer
  End Class

  ''' <summary>
  ''' The protected constructor and MustInherit keep AdvProcess from being created; its shared
  ''' functions and nested classes are used directly.
  ''' </summary>
  Protected Sub New()
  End Sub
#Region "Properties"
  ''' <summary>
  ''' Fixed width for the error text in GetProcessDomainUsername: ErrorCodeSize * 2 = 8 hex digits,
  ''' whatever the real pointer size.
  ''' </summary>
  Private Const ErrorCodeSize As Byte = 4
  ''' <summary>
  ''' Shared scratch that many calls fill with a returned length or byte count. Each such call
  ''' overwrites it, so GetProcessDomainUsername reads the token size right after the probing call
  ''' and then resets it to zero.
  ''' </summary>
  Private Shared RefLen As Integer = 0

#End Region
  ''' <summary>
  ''' Maps the native architecture code: 0 becomes x86, 9 becomes x64, and any other code Unknown.
  ''' </summary>
  Private Shared Function GetSystemArchitecture() As ArchitectureInfo
    Dim si As New SystemInfo
    Call AdvProcessAPI.GetNativeSystemInfo(si)
    Select Case si.wProcessorArchitecture
      Case 0
        Return ArchitectureInfo.x86
      Case 9
        Return ArchitectureInfo.x64
      Case Else
        Return ArchitectureInfo.Unknown
    End Select
  End Function

  ''' <summary>
  ''' Left-pads the hex text with zeros up to Length and never truncates. Value 5 with Length 8
  ''' gives "00000005"; a Long of -1 gives sixteen F digits whatever Length is.
  ''' </summary>
  Private Shared Function FormatHex(ByVal Value As Long, ByVal Length As UInt16) As String
    Dim buf As String = Hex(Value)
    If Len(buf) < Length Then buf = StrDup(Length - Len(buf), "0") & buf
    Return buf
  End Function

  ''' <summary>
  ''' Frees the unmanaged buffer and returns False, so a caller can release and fail in a single
  ''' Return. An exception from FreeHGlobal is swallowed and False is still returned.
  ''' </summary>
  Private Shared Function EndFunctionWithError(ByVal Name As String, ByVal Address As IntPtr, ByVal ErrorCode As Long) As Boolean
    Try
      Marshal.FreeHGlobal(Address)
      Return False
    Catch ex As Exception
    End Try
    Return False
  End Function
  ''' <summary>
  ''' The hex width follows the process's pointer size: error 5 gives "Foo() Failed! (Error Code:
  ''' 0x00000005, [5])" in a 32-bit process and a 16-digit code in a 64-bit one.
  ''' </summary>
  Private Shared Function ErrorMessage(ByVal Name As String, ByVal Address As IntPtr, ByVal ErrorCode As Long) As String
    Return Name & "() Failed! (Error Code: 0x" & FormatHex(ErrorCode, IntPtr.Size * 2) & ", [" & ErrorCode & "])"
  End Function

#Region "Static ProcessInfo Functions"
  ''' <summary>
  ''' Returns Nothing if the snapshot or its first entry fails, and an empty array if no entry names
  ''' ProcessId as parent. Only direct children are listed, and each one is built as a full
  ''' AdvProcessInfo, which takes its own snapshot and opens its own handles.
  ''' </summary>
  Public Shared Function GetChildProcesses(ByVal ProcessId As UInt32) As AdvProcessInfo()
    Dim children As New List(Of AdvProcessInfo)
    Dim pe32 As New ProcessEntry32
    Dim hSnapshot As IntPtr = AdvProcessAPI.CreateToolhelp32Snapshot(SnapshotFlags.Process, 0)
    If hSnapshot = IntPtr.Zero Then Return Nothing
    pe32.dwSize = ProcessEntry32.Size
    If AdvProcessAPI.Process32First(hSnapshot, pe32) = 0 Then AdvProcessAPI.CloseHandle(hSnapshot) : Return Nothing
    Do
      ' Continue Do jumps to the Loop While test, so skipped entries still advance with
      ' Process32Next. The first check keeps an entry whose parent id equals its own id out of its
      ' own child list.
      If pe32.th32ProcessID = ProcessId OrElse pe32.th32ParentProcessID <> ProcessId Then Continue Do
      children.Add(New AdvProcessInfo(pe32.th32ProcessID))
    Loop While AdvProcessAPI.Process32Next(hSnapshot, pe32)
    Call AdvProcessAPI.CloseHandle(hSnapshot)
    Return children.ToArray
  End Function

  ''' <summary>
  ''' Terminates the direct children found by GetChildProcesses, then the process itself;
  ''' grandchildren are not visited. The result counts the processes that could not be terminated,
  ''' so 0 means every one succeeded.
  ''' </summary>
  Public Shared Function TerminateTree(ByVal ProcessId As UInt32, Optional ByVal ExitCode As Integer = 0) As Integer
    Dim children() As AdvProcessInfo = AdvProcess.GetChildProcesses(ProcessId)
    ' The +1 counts the parent. With 3 children and one failure, remaining = 4 - 3 = 1.
    Dim remaining As Integer = children.Length + 1
    For Each child As AdvProcessInfo In children
      If child.Terminate(ExitCode) Then remaining -= 1
    Next
    If AdvProcess.Terminate(ProcessId, ExitCode) Then remaining -= 1
    Return remaining
  End Function

  ''' <summary>
  ''' Never returns Nothing: an id that is not in the snapshot yields an object whose Name and other
  ''' cached fields stay Nothing or zero.
  ''' </summary>
  Public Shared Function GetProcess(ByVal ProcessId As UInt32) As AdvProcessInfo
    Return New AdvProcessInfo(ProcessId)
  End Function

  ''' <summary>
  ''' Returns Nothing if the snapshot fails. Each entry becomes a full AdvProcessInfo, so every
  ''' process is searched for again in a new snapshot, and its token, memory, modules and strings
  ''' are read.
  ''' </summary>
  Public Shared Function GetProcesses() As AdvProcessInfo()
    Dim processes As New List(Of AdvProcessInfo)
    Dim hSnapshot As IntPtr = AdvProcessAPI.CreateToolhelp32Snapshot(SnapshotFlags.Process, 0)
    Dim pe32 As New ProcessEntry32 With {.dwSize = ProcessEntry32.Size}
    If hSnapshot = IntPtr.Zero Then Return Nothing
    If AdvProcessAPI.Process32First(hSnapshot, pe32) = 0 Then AdvProcessAPI.CloseHandle(hSnapshot) : Return Nothing
    Do
      processes.Add(New AdvProcessInfo(pe32.th32ProcessID))
    Loop While AdvProcessAPI.Process32Next(hSnapshot, pe32)
    AdvProcessAPI.CloseHandle(hSnapshot)
    Return processes.ToArray
  End Function


  Public Shared Function GetProcessDomainUsername(ByVal ProcessId As Integer) As String
    Dim hProcess, hToken, tokenBuffer As IntPtr
    Try
      Dim sidUse As SidNameUse
      ' A zero handle is not tested here; OpenProcessToken then fails and the first error branch
      ' reports it.
      hProcess = OpenProcessInfo(ProcessId)
      Dim userName As New Text.StringBuilder(260)
      Dim domainName As New Text.StringBuilder(260)
      Dim tokenSize As Integer = 0
      Dim usize, dsize As Integer
      ' Both lengths match the StringBuilder capacities of 260, the character limits that
      ' LookupAccountSid may fill.
      usize = 260 : dsize = 260
      If AdvProcessAPI.OpenProcessToken(hProcess, TokenAccess.Query, hToken) = 0 Then
        Return "<Error: " & FormatHex(Err.LastDllError, ErrorCodeSize * 2) & ">"
      End If
      ' This call only probes the size: with a null buffer of length 0 it fails and leaves the
      ' needed byte count in RefLen.
      Call AdvProcessAPI.GetTokenInformation(hToken, TokenInformationClass.TokenUser, IntPtr.Zero, tokenSize, RefLen)
      tokenSize = RefLen : RefLen = 0

      tokenBuffer = Marshal.AllocHGlobal(tokenSize)
      ' Get the user token.
      If AdvProcessAPI.GetTokenInformation(hToken, TokenInformationClass.TokenUser, tokenBuffer, tokenSize, RefLen) = 0 Then
        Return "<Error: " & FormatHex(Err.LastDllError, ErrorCodeSize * 2) & ">"
      End If
      Dim ti As TokenUser
      ' TokenUser holds a pointer to the SID inside tokenBuffer. The buffer must therefore stay
      ' allocated until LookupAccountSid has run, which is why Finally frees it.
      ti = Marshal.PtrToStructure(tokenBuffer, GetType(TokenUser))
      ' A Nothing system name makes the lookup use the local computer.
      If AdvProcessAPI.LookupAccountSid(Nothing, ti.User.Sid, userName, usize, domainName, dsize, sidUse) = 0 Then Return "<Error: " & FormatHex(Err.LastDllError, ErrorCodeSize * 2) & ">"
      Return domainName.ToString & "\" & userName.ToString
    Catch ex As Exception
      Return ex.Message
    Finally
      ' tokenBuffer and hToken stay zero when an earlier step failed, and FreeHGlobal does nothing
      ' for IntPtr.Zero.
      Marshal.FreeHGlobal(tokenBuffer)
      AdvProcessAPI.CloseHandle(hToken)
      AdvProcessAPI.CloseHandle(hProcess)
    End Try
  End Function

  ''' <summary>
  ''' Requests exactly the rights the readers here need: query information for
  ''' NtQueryInformationProcess and the token, VM read for ReadProcessMemory. Returns zero on
  ''' failure; the caller closes a nonzero handle.
  ''' </summary>
  Public Shared Function OpenProcessInfo(ByVal ProcessId As Integer) As IntPtr
    Return AdvProcessAPI.OpenProcess(ProcessAccess.QueryInformation Or ProcessAccess.VmRead, False, ProcessId)
  End Function


  ''' <summary>
  ''' Pbi is ByRef Object so callers can pass a typed ProcessBasicInformation, which VB copies back
  ''' when the call returns. Returns False for a zero handle or any nonzero status.
  ''' </summary>
  Public Shared Function GetProcessBasicInformation(ByVal Process As IntPtr, ByRef Pbi As Object) As Boolean
    Dim PbiPointer As IntPtr
    Dim status As Integer
    If Process = IntPtr.Zero Then Return False
    PbiPointer = Marshal.AllocHGlobal(ProcessBasicInformation.Size)
    status = AdvProcessAPI.NtQueryInformationProcess(Process, ProcessInformationClass.ProcessBasicInformation, PbiPointer, ProcessBasicInformation.Size, RefLen)
    Dim lgi As New LargeInteger
    ' The status is widened into LargeInteger.QuadPart, so HighPart is -1 for a negative 32-bit
    ' status and 0 for a positive one.
    If status <> 0 Then
      lgi.QuadPart = status
      Return EndFunctionWithError("GetProcessBasicInformation.NtQueryInformationProcess", PbiPointer, lgi.HighPart)
    End If
    Pbi = Marshal.PtrToStructure(PbiPointer, GetType(ProcessBasicInformation))
    Call Marshal.FreeHGlobal(PbiPointer)
    Return True
  End Function

  ''' <summary>
  ''' Second step of the chain: fetches PebBaseAddress through GetProcessBasicInformation, then
  ''' copies PEB.Size bytes from that address in the target. The caller keeps ownership of the
  ''' handle.
  ''' </summary>
  Public Shared Function GetProcessPeb(ByVal Process As IntPtr, ByRef Peb As Object) As Boolean
    Dim PebPointer As IntPtr = Nothing
    If Process = IntPtr.Zero Then Return False
    Dim Pbi As New ProcessBasicInformation
    If GetProcessBasicInformation(Process, Pbi) = False Then Return False
    ' A zero PebBaseAddress leaves nothing to read. PebPointer is still zero here, so the free
    ' does nothing.
    If Pbi.PebBaseAddress = IntPtr.Zero Then
      Call Marshal.FreeHGlobal(PebPointer)
      Return False
    End If
    PebPointer = Marshal.AllocHGlobal(PEB.Size)
    If AdvProcessAPI.ReadProcessMemory(Process, Pbi.PebBaseAddress, PebPointer, Peb.Size, RefLen) = 0 Then Return EndFunctionWithError("GetProcessPeb()!ReadProcessMemory", PebPointer, Err.LastDllError)
    Peb = Marshal.PtrToStructure(PebPointer, GetType(PEB))
    Call Marshal.FreeHGlobal(PebPointer)
    Return True
  End Function

  ''' <summary>
  ''' Opens its own handle from Pbi.UniqueProcessId and closes it on every path.
  ''' </summary>
  Public Shared Function GetProcessPeb(ByVal Pbi As ProcessBasicInformation, ByRef Peb As Object) As Boolean
    Dim Process As IntPtr = OpenProcessInfo(Pbi.UniqueProcessId)
    Dim PebPointer As IntPtr = Nothing
    If Process = IntPtr.Zero Then Return False
    ' A zero PebBaseAddress means the Pbi argument was never filled, so the just-opened handle is
    ' closed and the read skipped.
    If Pbi.PebBaseAddress = IntPtr.Zero Then
      Call Marshal.FreeHGlobal(PebPointer)
      Call AdvProcessAPI.CloseHandle(Process)
      Return False
    End If
    PebPointer = Marshal.AllocHGlobal(PEB.Size)
    ' EndFunctionWithError frees only the buffer, so the handle is closed first on the same line.
    If AdvProcessAPI.ReadProcessMemory(Process, Pbi.PebBaseAddress, PebPointer, Peb.Size, RefLen) = 0 Then AdvProcessAPI.CloseHandle(Process) : Return EndFunctionWithError("GetProcessPeb()!ReadProcessMemory", PebPointer, Err.LastDllError)
    Peb = Marshal.PtrToStructure(PebPointer, GetType(PEB))
    Call AdvProcessAPI.CloseHandle(Process)
    Call Marshal.FreeHGlobal(PebPointer)
    Return True
  End Function

  ''' <summary>
  ''' Third step: gets the PEB, then copies the RtlUserProcessParameters block found at
  ''' Peb.ProcessParameters. Its ImagePathName and CommandLine still point into the target and are
  ''' read separately with ReadProcessUnicodeString.
  ''' </summary>
  Public Shared Function GetProcessParametersInfo(ByVal Process As IntPtr, ByRef Upp As Object) As Boolean
    Dim UppPointer As IntPtr = Nothing
    If Process = IntPtr.Zero Then Return False
    Dim Peb As New PEB
    If GetProcessPeb(Process, Peb) = False Then Return False
    ' A zero pointer means the target has no parameters block to read.
    If Peb.ProcessParameters = IntPtr.Zero Then Return False
    UppPointer = Marshal.AllocHGlobal(RtlUserProcessParameters.Size)
    If AdvProcessAPI.ReadProcessMemory(Process, Peb.ProcessParameters, UppPointer, RtlUserProcessParameters.Size, RefLen) = 0 Then Return EndFunctionWithError("GetProcessParametersInfo()!ReadProcessMemory", UppPointer, Err.LastDllError)
    Peb = Nothing
    Upp = Marshal.PtrToStructure(UppPointer, GetType(RtlUserProcessParameters))
    Call Marshal.FreeHGlobal(UppPointer)
    Return True
  End Function

  ''' <summary>
  ''' Same chain as the handle overload, but it opens the handle from ProcessId and closes it.
  ''' </summary>
  Public Shared Function GetProcessParametersInfo(ByVal ProcessId As Integer, ByRef Upp As Object) As Boolean
    Dim UppPointer As IntPtr = Nothing
    Dim Process As IntPtr = OpenProcessInfo(ProcessId)

    If Process = IntPtr.Zero Then Return False
    Dim Peb As New PEB
    If GetProcessPeb(Process, Peb) = False Then AdvProcessAPI.CloseHandle(Process) : Return False
    If Peb.ProcessParameters = IntPtr.Zero Then AdvProcessAPI.CloseHandle(Process) : Return False
    UppPointer = Marshal.AllocHGlobal(RtlUserProcessParameters.Size)
    ' Each early exit closes the handle first, because this overload opened it.
    If AdvProcessAPI.ReadProcessMemory(Process, Peb.ProcessParameters, UppPointer, RtlUserProcessParameters.Size, RefLen) = 0 Then AdvProcessAPI.CloseHandle(Process) : Return EndFunctionWithError("GetProcessParametersInfo()!ReadProcessMemory", UppPointer, Err.LastDllError)
    Peb = Nothing
    Upp = Marshal.PtrToStructure(UppPointer, GetType(RtlUserProcessParameters))
    Call Marshal.FreeHGlobal(UppPointer)
    AdvProcessAPI.CloseHandle(Process)
    Return True
  End Function

  ''' <summary>
  ''' Us.Buffer is an address in the target. MaximumLength bytes are copied, which is the capacity
  ''' and not Length, and PtrToStringUni then stops at the first null character. On failure Buffer
  ''' gets a bracketed message instead of a path, and callers that ignore the result store that
  ''' text. Example: Length 20 and MaximumLength 22 copy 22 bytes and give 10 characters followed by
  ''' the null.
  ''' </summary>
  Public Shared Function ReadProcessUnicodeString(ByVal Process As IntPtr, ByVal Us As UnicodeString, ByRef Buffer As String) As Boolean
    Dim NativeBuffer As IntPtr
    If Process = IntPtr.Zero Then
      Buffer = "<Access Denied to Specified Process>"
      Return False
    End If
    NativeBuffer = Marshal.AllocHGlobal(Us.MaximumLength)
    If AdvProcessAPI.ReadProcessMemory(Process, Us.Buffer, NativeBuffer, Us.MaximumLength, RefLen) = 0 Then
      Call Marshal.FreeHGlobal(NativeBuffer)
      Buffer = "<Unable to Read Process's Memory Data (" & Err.LastDllError & ")>"
      Return False
    End If
    Buffer = Marshal.PtrToStringUni(NativeBuffer)
    Call Marshal.FreeHGlobal(NativeBuffer)
    Return True
  End Function

  ''' <summary>
  ''' Copies the loader data that PEB.Ldr points to. Its InLoadOrderModuleList.FLink is the address
  ''' where BuildModuleList starts its walk.
  ''' </summary>
  Public Shared Function GetProcessLdrData(ByVal Process As IntPtr, ByRef LdrData As Object) As Boolean
    Dim PebLdrDataPointer As IntPtr
    Dim Peb As New PEB

    If Process = IntPtr.Zero Then Return False
    If GetProcessPeb(Process, Peb) = False Then Return False

    PebLdrDataPointer = Marshal.AllocHGlobal(PebLdrData.Size)
    If AdvProcessAPI.ReadProcessMemory(Process, Peb.Ldr, PebLdrDataPointer, PebLdrData.Size, RefLen) = 0 Then Return EndFunctionWithError("GetProcessLdrData()!ReadProcessMemory", PebLdrDataPointer, Err.LastDllError)
    LdrData = Marshal.PtrToStructure(PebLdrDataPointer, GetType(PebLdrData))
    Call Marshal.FreeHGlobal(PebLdrDataPointer)
    Return True
  End Function


  ''' <summary>
  ''' Reads one LdrModule at LdmAddress. InLoadOrderModuleList is the record's first field, so an
  ''' FLink taken from that list is also the address of the whole record.
  ''' </summary>
  Public Shared Function GetProcessLdrDataTable(ByVal Process As IntPtr, ByVal LdmAddress As IntPtr, ByRef Ldm As Object) As Boolean
    Dim LdmPointer As IntPtr
    If Process = IntPtr.Zero Then Return False
    LdmPointer = Marshal.AllocHGlobal(LdrModule.Size)
    If AdvProcessAPI.ReadProcessMemory(Process, LdmAddress, LdmPointer, LdrModule.Size, RefLen) = 0 Then Return EndFunctionWithError("GetProcessLdrDataTable()!ReadProcessMemory", LdmPointer, Err.LastDllError)
    Ldm = Marshal.PtrToStructure(LdmPointer, GetType(LdrModule))
    Call Marshal.FreeHGlobal(LdmPointer)
    Return True
  End Function


  ''' <summary>
  ''' Looks the id up in a fresh snapshot and closes it on every path. Returns False if the id is
  ''' absent; Pe32 is only written on a match.
  ''' </summary>
  Public Shared Function GetProcessPe32(ByVal ProcessId As UInt32, ByRef Pe32 As ProcessEntry32) As Boolean
    Dim hSnapshot As IntPtr = AdvProcessAPI.CreateToolhelp32Snapshot(SnapshotFlags.Process, 0)
    If hSnapshot = 0 Then Return False
    Dim entry As New ProcessEntry32 With {.dwSize = ProcessEntry32.Size}
    If AdvProcessAPI.Process32First(hSnapshot, entry) = 0 Then AdvProcessAPI.CloseHandle(hSnapshot) : Return False
    Do
      If entry.th32ProcessID <> ProcessId Then Continue Do
      AdvProcessAPI.CloseHandle(hSnapshot)
      Pe32 = entry
      Return True
    Loop While AdvProcessAPI.Process32Next(hSnapshot, entry) <> 0
    AdvProcessAPI.CloseHandle(hSnapshot)
    Return False
  End Function

  ''' <summary>
  ''' Opens with terminate access only. It returns True once TerminateProcess accepts the request
  ''' and does not wait for the process to exit.
  ''' </summary>
  Public Shared Function Terminate(ByVal ProcessId As UInt32, Optional ByVal ExitCode As UInt32 = 0) As Boolean
    Dim hProcess As IntPtr = AdvProcessAPI.OpenProcess(ProcessAccess.Terminate, False, ProcessId)
    If hProcess = 0 Then Return False
    If AdvProcessAPI.TerminateProcess(hProcess, ExitCode) = 0 Then
      AdvProcessAPI.CloseHandle(hProcess)
      Return False
    End If
    AdvProcessAPI.CloseHandle(hProcess)
    Return True
  End Function

  ''' <summary>
  ''' Attaching as debugger is what this uses to hold the process; Resume detaches through
  ''' DebugActiveProcessStop.
  ''' </summary>
  Public Shared Function Suspend(ByVal ProcessId As UInt32) As Boolean
    If AdvProcessAPI.DebugActiveProcess(ProcessId) <> 0 Then Return True
    Return False
  End Function

  Public Shared Function [Resume](ByVal ProcessId As UInt32) As Boolean
    If AdvProcessAPI.DebugActiveProcessStop(ProcessId) <> 0 Then Return True
    Return False
  End Function

  ''' <summary>
  ''' cb must equal the structure size before the call. A failure returns 0, the same value as an
  ''' empty count.
  ''' </summary>
  Public Shared Function GetProcessCount() As UInt32
    Dim perfInfo As New PerformanceInformation
    perfInfo.cb = perfInfo.Size
    If AdvProcessAPI.GetPerformanceInfo(perfInfo, perfInfo.cb) = 0 Then Return 0
    Return perfInfo.ProcessCount
  End Function

  ''' <summary>
  ''' CreateProcess writes its output block to unmanaged memory. Both returned handles are closed at
  ''' once because only the id is kept, and closing them does not end the process. Returns Nothing
  ''' when creation fails. If the new process has already exited by the time the snapshot is taken,
  ''' the returned object's cached fields stay empty.
  ''' </summary>
  Public Shared Function Start(ByVal StartOption As ProcessStartOption) As AdvProcessInfo
    Dim created As Integer
    Dim pi As New ProcessInformation
    Dim piPointer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(ProcessInformation)))
    created = AdvProcessAPI.CreateProcess(StartOption.ApplicationPath, StartOption.CommandLine, IntPtr.Zero, IntPtr.Zero, False, StartOption.Flags, IntPtr.Zero, StartOption.Directory, StartOption.StartupInfo, piPointer)
    If created = 0 Then
      Call Marshal.FreeHGlobal(piPointer)
      Return Nothing
    End If
    pi = Marshal.PtrToStructure(piPointer, GetType(ProcessInformation))
    Marshal.FreeHGlobal(piPointer)
    AdvProcessAPI.CloseHandle(pi.Thread)
    AdvProcessAPI.CloseHandle(pi.Process)
    Return New AdvProcessInfo(pi.Id)
  End Function
#End Region

  ''' <summary>
  ''' Per-process record: the constructor gathers name, thread count, owner, affinity, strings,
  ''' memory, modules, priority and version info once, and most properties then return those cached
  ''' values unchanged.
  ''' </summary>
  Public Class AdvProcessInfo
    Private g_Name As String
    Private g_DomainUsername As String
    Private g_Id As UInt32
    Private g_ThreadCount As UInt32
    Private g_AffinityInfo As ProcessAffinityInfo
    Private g_UniStringInfo As ProcessUnicodeStringInfo
    Private g_MemoryInfo As ProcessMemoryInfo
    Private g_ModuleInfo As ProcessModuleInfo
    Private g_FileInfo As FileVersionInfo
    Private g_Priority As ProcessPriorityInfo
    ''' <summary>
    ''' If the id is not in a snapshot the constructor exits at once, leaving Id 0 and the other
    ''' fields Nothing. Each info class opens its own handle, and g_Id is assigned only after they
    ''' all finish, so an exception shows a message box and leaves it 0.
    ''' </summary>
    Public Sub New(ByVal ProcessId As UInt32)
      Try
        Dim ProcessEntry As New ProcessEntry32
        If GetProcessPe32(ProcessId, ProcessEntry) = False Then
          Exit Sub
        End If
        g_DomainUsername = GetProcessDomainUsername(ProcessId)
        g_AffinityInfo = ProcessAffinityInfo.GetAffinityInfo(ProcessId)
        g_UniStringInfo = New ProcessUnicodeStringInfo(ProcessId)
        g_MemoryInfo = New ProcessMemoryInfo(ProcessId)
        g_ModuleInfo = New ProcessModuleInfo(ProcessId)
        g_Priority = New ProcessPriorityInfo(ProcessId)
        g_Id = ProcessId
        g_Name = ProcessEntry.szExeFile
        g_ThreadCount = ProcessEntry.cntThreads
        If g_UniStringInfo IsNot Nothing Then
          If g_UniStringInfo.ImagePath IsNot Nothing Then
            ' An empty path or one under 5 characters ends construction here and leaves FileInfo
            ' Nothing.
            If g_UniStringInfo.ImagePath = Nothing Or g_UniStringInfo.ImagePath.Length < 5 Then Exit Sub
            ' ImagePath can hold a bracketed read-error message instead of a path, so the file is
            ' checked before FileVersionInfo reads it.
            If FileIO.FileSystem.FileExists(g_UniStringInfo.ImagePath) Then g_FileInfo = FileVersionInfo.GetVersionInfo(g_UniStringInfo.ImagePath)
          End If
        End If
      Catch ex As Exception
        MsgBox(ex.Message & vbCrLf & ex.StackTrace)
      End Try
    End Sub

    Public ReadOnly Property Name As String
      Get
        Return g_Name
      End Get
    End Property

    Public ReadOnly Property PriorityInfo As ProcessPriorityInfo
      Get
        Return g_Priority
      End Get
    End Property

    Public ReadOnly Property DomainUsername As String
      Get
        Return g_DomainUsername
      End Get
    End Property

    Public ReadOnly Property AffinityInfo As ProcessAffinityInfo
      Get
        Return g_AffinityInfo
      End Get
    End Property

    Public ReadOnly Property UnicodeStringInfo As ProcessUnicodeStringInfo
      Get
        Return g_UniStringInfo
      End Get
    End Property

    Public ReadOnly Property MemoryInfo As ProcessMemoryInfo
      Get
        Return g_MemoryInfo
      End Get
    End Property

    Public ReadOnly Property ModuleInfo As ProcessModuleInfo
      Get
        Return g_ModuleInfo
      End Get
    End Property

    Public ReadOnly Property FileInfo As FileVersionInfo
      Get
        Return g_FileInfo
      End Get
    End Property

    Public ReadOnly Property Id As UInt32
      Get
        Return g_Id
      End Get
    End Property

    ''' <summary>
    ''' Reads the PEB's BeingDebugged byte anew on each access and returns it as DebuggedState, so 0
    ''' gives NotDebugged and 1 Debugged. A failed open or read gives Unknown, and both handles are
    ''' closed before returning.
    ''' </summary>
    Public ReadOnly Property IsDebugged As DebuggedState
      Get
        Dim hProcess As IntPtr = OpenProcessInfo(g_Id)
        Dim Pbi As New ProcessBasicInformation
        Dim Peb As New PEB
        If hProcess = 0 Then Return DebuggedState.Unknown
        If GetProcessBasicInformation(hProcess, Pbi) = False Then AdvProcessAPI.CloseHandle(hProcess) : Return DebuggedState.Unknown
        If GetProcessPeb(Pbi, Peb) = False Then AdvProcessAPI.CloseHandle(hProcess) : Return DebuggedState.Unknown
        AdvProcessAPI.CloseHandle(hProcess)
        Return Peb.BeingDebugged
      End Get
    End Property

    ''' <summary>
    ''' Takes the parent id from a fresh snapshot on each access. th32ParentProcessID is only the id
    ''' recorded at creation; if that parent has exited, the returned object's fields stay empty,
    ''' and the id may by then belong to another process.
    ''' </summary>
    Public ReadOnly Property MotherProcess As AdvProcessInfo
      Get
        Dim ProcessEntry As New ProcessEntry32
        If GetProcessPe32(g_Id, ProcessEntry) = False Then Return Nothing
        Return New AdvProcessInfo(ProcessEntry.th32ParentProcessID)
      End Get
    End Property


    ''' <summary>
    ''' Ids below 8 skip the handle and report the system architecture. Otherwise a WOW64 process is
    ''' x86 and any other takes the native architecture: a 32-bit process on 64-bit Windows gives
    ''' x86, a 64-bit one x64, and every process on 32-bit Windows gives x86. A failed open or query
    ''' gives Unknown.
    ''' </summary>
    Public ReadOnly Property Platform As ArchitectureInfo
      Get
        Dim hHandle As IntPtr
        If g_Id < 8 Then Return GetSystemArchitecture
        hHandle = OpenProcessInfo(g_Id)
        If hHandle = IntPtr.Zero Then Return ArchitectureInfo.Unknown
        Dim IsWow64 As Boolean = False
        If AdvProcessAPI.IsWow64Process(hHandle, IsWow64) = 0 Then AdvProcessAPI.CloseHandle(hHandle) : Return ArchitectureInfo.Unknown
        AdvProcessAPI.CloseHandle(hHandle)
        If Not IsWow64 Then Return GetSystemArchitecture()
        Return ArchitectureInfo.x86
      End Get
    End Property

    ''' <summary>
    ''' The count comes from the snapshot taken at construction and is not refreshed.
    ''' </summary>
    Public ReadOnly Property Threads As UInt32
      Get
        Return g_ThreadCount
      End Get
    End Property

    ''' <summary>
    ''' Draws the file's shell icon at 16 by 16, centred on a new Width by Height bitmap that the
    ''' caller owns and disposes. Width 20 and Height 24 give left 2 and top 4; an odd gap such as
    ''' (21 - 16) / 2 = 2.5 is rounded by CType to the even integer 2. Returns Nothing when there is
    ''' no string info, the path is not an existing file, or SHGetFileInfo fails.
    ''' </summary>
    Public ReadOnly Property SmallIcon(ByVal Width As Integer, ByVal Height As Integer) As Bitmap
      Get
        If (UnicodeStringInfo Is Nothing) Then Return Nothing
        If FileIO.FileSystem.FileExists(UnicodeStringInfo.ImagePath) = False Then Return Nothing
        Dim shfi As SHFileInfo, found As Integer = 0
        Dim shfiPointer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(SHFileInfo)))
        found = AdvProcessAPI.SHGetFileInfo(UnicodeStringInfo.ImagePath, 0, shfiPointer, Marshal.SizeOf(GetType(SHFileInfo)), &H101)
        If found = 0 Then
          Call Marshal.FreeHGlobal(shfiPointer)
          Return Nothing
        End If
        shfi = Marshal.PtrToStructure(shfiPointer, GetType(SHFileInfo))
        Dim bit As New Bitmap(Width, Height)
        Dim gr As Graphics = Graphics.FromImage(bit)
        Dim left As Integer = CType((Width - 16) / 2, Integer)
        Dim top As Integer = CType((Height - 16) / 2, Integer)
        ' Icon.FromHandle does not take ownership of the handle, so DestroyIcon below is what
        ' releases it.
        gr.DrawIcon(Icon.FromHandle(shfi.hIcon), New Rectangle(left, top, 16, 16))
        gr.Dispose()
        AdvProcessAPI.DestroyIcon(shfi.hIcon)
        Call Marshal.FreeHGlobal(shfiPointer)
        Return bit
      End Get
    End Property


    ''' <summary>
    ''' Clears every cached field, so later reads of the properties return Nothing or zero, Id
    ''' included.
    ''' </summary>
    Public Sub Dispose()
      g_AffinityInfo = Nothing
      g_DomainUsername = Nothing
      g_FileInfo = Nothing
      g_Id = Nothing
      g_ModuleInfo = Nothing
      g_MemoryInfo = Nothing
      g_Name = Nothing
      g_Priority = Nothing
      g_ThreadCount = Nothing
      g_UniStringInfo = Nothing
      Me.Finalize()
    End Sub

    ''' <summary>
    ''' On success the cached data is cleared but g_Id is kept, so Id still names the terminated
    ''' process.
    ''' </summary>
    Public Function Terminate(Optional ByVal ExitCode As Integer = 0) As Boolean
      Dim hProcess As IntPtr = AdvProcessAPI.OpenProcess(ProcessAccess.Terminate, False, g_Id)
      If hProcess = 0 Then Return False
      If AdvProcessAPI.TerminateProcess(hProcess, ExitCode) <> 0 Then
        AdvProcessAPI.CloseHandle(hProcess)
        g_AffinityInfo = Nothing
        g_DomainUsername = Nothing
        g_FileInfo = Nothing
        g_MemoryInfo = Nothing
        g_ModuleInfo = Nothing
        g_UniStringInfo = Nothing
        g_ThreadCount = Nothing
        g_Priority = Nothing
        g_Name = Nothing
        Return True
      End If
      AdvProcessAPI.CloseHandle(hProcess)
      Return False
    End Function

    Public Function Suspend() As Boolean
      If AdvProcessAPI.DebugActiveProcess(g_Id) <> 0 Then Return True
      Return False
    End Function

    Public Function [Resume]() As Boolean
      If AdvProcessAPI.DebugActiveProcessStop(g_Id) <> 0 Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Opens with set-information access only. On success the cached PriorityInfo is updated
    ''' through the Friend setter, so it matches without another GetPriorityClass call.
    ''' </summary>
    Public Function SetPriority(ByVal PriorityClass As ProcessPriorityClass) As Boolean
      Dim hProcess As IntPtr = AdvProcessAPI.OpenProcess(ProcessAccess.SetInformation, False, g_Id)
      If hProcess = IntPtr.Zero Then Return False
      If AdvProcessAPI.SetPriorityClass(hProcess, PriorityClass) <> 0 Then
        AdvProcessAPI.CloseHandle(hProcess)
        g_Priority._ChangePriorityValue = PriorityClass
        Return True
      End If
      AdvProcessAPI.CloseHandle(hProcess)
      Return False
    End Function


    ''' <summary>
    ''' Processor affinity of a process as a pointer-sized mask.
    ''' </summary>
    Public Class ProcessAffinityInfo
      Private g_AffinityMask As Long
      ''' <summary>
      ''' Returns Nothing when the open or the mask query fails; a zero handle simply makes the
      ''' query fail. The pointer-sized process mask is widened to Long.
      ''' </summary>
      Public Shared Function GetAffinityInfo(ByVal ProcessId As UInt32) As ProcessAffinityInfo
        Dim hProcess As IntPtr = OpenProcessInfo(ProcessId)
        Dim processMask, systemMask As IntPtr
        If AdvProcessAPI.GetProcessAffinityMask(hProcess, processMask, systemMask) = 0 Then AdvProcessAPI.CloseHandle(hProcess) : Return Nothing
        AdvProcessAPI.CloseHandle(hProcess)
        Return New ProcessAffinityInfo(processMask.ToInt64)
      End Function
      Private Sub New(ByVal AffinityMask As Long)
        g_AffinityMask = AffinityMask
      End Sub

      ''' <summary>
      ''' Tests bit Index of the mask: with mask 5, Index 2 gives 5 And 4 = 4, so True, and Index 1
      ''' gives 0, so False.
      ''' </summary>
      Public ReadOnly Property AffinityMask(ByVal Index As Integer) As Boolean
        Get
          Return (g_AffinityMask And (2 ^ Index)) <> 0
        End Get
      End Property
    End Class

    Public Class ProcessUnicodeStringInfo
      Private g_CommandLineInfo As String
      Private g_ImagePathInfo As String
      ''' <summary>
      ''' Runs the parameters chain for one process, which exits early if any step fails. A failed
      ''' image-path read leaves ImagePath holding the read-error text and CommandLine Nothing. A
      ''' failed command-line read only sets CommandLine to "N/A". Finally closes the handle on
      ''' every path.
      ''' </summary>
      Friend Sub New(ByVal ProcessId As UInt32)
        Dim hProcess As IntPtr
        Try
          hProcess = OpenProcessInfo(ProcessId)
          Dim Pbi As New ProcessBasicInformation
          Dim Peb As New PEB
          Dim Upp As New RtlUserProcessParameters
          If GetProcessBasicInformation(hProcess, Pbi) = False Then
            Me.Finalize()
            Exit Sub
          End If
          If GetProcessPeb(hProcess, Peb) = False Then
            Me.Finalize()
            Exit Sub
          End If
          If GetProcessParametersInfo(hProcess, Upp) = False Then
            Me.Finalize()
            Exit Sub
          Else
            If ReadProcessUnicodeString(hProcess, Upp.ImagePathName, g_ImagePathInfo) = False Then
              Me.Finalize()
              Exit Sub
            End If
            Dim sb As Text.StringBuilder = New Text.StringBuilder(260)
            AdvProcessAPI.GetWindowsDirectory(sb, 260)
            ' Replaces every "\systemroot" prefix, ignoring case, with the Windows directory,
            ' consuming the leading backslash: "\SystemRoot\System32\x.exe" becomes the Windows
            ' directory followed by "\System32\x.exe".
            g_ImagePathInfo = Replace(g_ImagePathInfo, "\systemroot", sb.ToString, 1, -1, CompareMethod.Text)
            If ReadProcessUnicodeString(hProcess, Upp.CommandLine, g_CommandLineInfo) = False Then
              g_CommandLineInfo = "N/A"
            End If
          End If
        Catch ex As Exception
          MsgBox(ex.Message & vbCrLf & ex.StackTrace)
          Me.Finalize()
        Finally
          AdvProcessAPI.CloseHandle(hProcess)
        End Try
      End Sub
      Public ReadOnly Property ImagePath As String
        Get
          Return g_ImagePathInfo
        End Get
      End Property

      Public ReadOnly Property CommandLine As String
        Get
          Return g_CommandLineInfo
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Lists the modules in the target's loader in load order and keeps the list until Refresh
    ''' rebuilds it from the stored id.
    ''' </summary>
    Public Class ProcessModuleInfo
      Private g_ModuleProcessId As UInt32
      Private g_ModuleInfoList As List(Of ModuleInfo)
      Friend Sub New(ByVal ProcessId As UInt32)
        BuildModuleList(ProcessId)
      End Sub
      Public ReadOnly Property ModuleList As List(Of ModuleInfo)
        Get
          Return g_ModuleInfoList
        End Get
      End Property
      Public Sub Refresh()
        BuildModuleList(g_ModuleProcessId)
      End Sub
      ''' <summary>
      ''' The old list is replaced only after the first module record has been read, so a failed
      ''' rebuild keeps the previous list and id. The first build has no previous list, so a failure
      ''' leaves ModuleList Nothing and the stored id 0.
      ''' </summary>
      Protected Sub BuildModuleList(ByVal ProcessId As UInt32)
        Dim hProcess As IntPtr = OpenProcessInfo(ProcessId)
        Dim ModuleFullName As String
        Dim ModuleBaseName As String
        If hProcess = 0 Then Exit Sub
        Dim LdrData As New PebLdrData
        Dim Ldm As New LdrModule
        If GetProcessLdrData(hProcess, LdrData) = False Then AdvProcessAPI.CloseHandle(hProcess) : Exit Sub
        ' The head's FLink points at the first module record, which starts with its own
        ' InLoadOrderModuleList entry.
        If GetProcessLdrDataTable(hProcess, LdrData.InLoadOrderModuleList.FLink, Ldm) = False Then
          AdvProcessAPI.CloseHandle(hProcess)
          Exit Sub
        End If
        g_ModuleProcessId = ProcessId
        g_ModuleInfoList = New List(Of ModuleInfo)
        ' The walk ends at the first entry read with a DllBase of zero, or at an entry that can't be read.
        Do
          ModuleFullName = Nothing
          ModuleBaseName = Nothing
          ' Results are not checked, so a failed read stores the bracketed read-error text as the
          ' module's name or path.
          ReadProcessUnicodeString(hProcess, Ldm.BaseDllName, ModuleBaseName)
          ReadProcessUnicodeString(hProcess, Ldm.FullDllName, ModuleFullName)
          g_ModuleInfoList.Add(New ModuleInfo(ModuleBaseName, ModuleFullName, Ldm.DllBase, Ldm.EntryPoint, Ldm.SizeOfImage))
          If GetProcessLdrDataTable(hProcess, Ldm.InLoadOrderModuleList.FLink, Ldm) = False Then Exit Do
        Loop While Ldm.DllBase <> 0
        AdvProcessAPI.CloseHandle(hProcess)
      End Sub

      ''' <summary>
      ''' Immutable record of one loaded module: its image base, entry point, image size in bytes
      ''' and both names.
      ''' </summary>
      Public Class ModuleInfo
        Private g_DllBase As IntPtr
        Private g_EntryPoint As IntPtr
        Private g_FullDllName As String
        Private g_BaseDllName As String
        Private g_ModuleSize As ULong
        Protected Friend Sub New(ByVal ModuleBaseName As String, ByVal ModuleFullName As String, ByVal DllBase As IntPtr, ByVal EntryPoint As IntPtr, ByVal ModuleSize As ULong)
          g_BaseDllName = ModuleBaseName
          g_FullDllName = ModuleFullName
          g_DllBase = DllBase
          g_EntryPoint = EntryPoint
          g_ModuleSize = ModuleSize
        End Sub

        Public ReadOnly Property BaseAddress As IntPtr
          Get
            Return g_DllBase
          End Get
        End Property
        Public ReadOnly Property EntryPoint As IntPtr
          Get
            Return g_EntryPoint
          End Get
        End Property
        Public ReadOnly Property Size As ULong
          Get
            Return g_ModuleSize
          End Get
        End Property
        Public ReadOnly Property Name As String
          Get
            Return g_BaseDllName
          End Get
        End Property
        Public ReadOnly Property Path As String
          Get
            Return g_FullDllName
          End Get
        End Property
      End Class
    End Class

    Public Class ProcessPriorityInfo
      Private g_Priority As ProcessPriorityClass
      ''' <summary>
      ''' GetPriorityClass returns zero on failure, and zero is no member, so Name then gives "0".
      ''' Normal, &amp;H20, gives Name "Normal" and Value 32.
      ''' </summary>
      Friend Sub New(ByVal ProcessId As UInt32)
        Dim hProcess As IntPtr = OpenProcessInfo(ProcessId)
        If hProcess = IntPtr.Zero Then
          g_Priority = ProcessPriorityClass.Unknown
        Else
          g_Priority = AdvProcessAPI.GetPriorityClass(hProcess)
          AdvProcessAPI.CloseHandle(hProcess)
        End If
      End Sub
      Public ReadOnly Property Name As String
        Get
          Return g_Priority.ToString
        End Get
      End Property
      Public ReadOnly Property Value As Integer
        Get
          Return CInt(g_Priority)
        End Get
      End Property
      ''' <summary>
      ''' Only SetPriority writes here, after the process has accepted the new class.
      ''' </summary>
      Friend WriteOnly Property _ChangePriorityValue As ProcessPriorityClass
        Set(value As ProcessPriorityClass)
          g_Priority = value
        End Set
      End Property
    End Class

    Public Class ProcessMemoryInfo
      Private g_PageFaultCount As UInt32
      Private g_WorkingSetSize As ULong
      Private g_PageFileUsage As ULong
      Private g_PrivateUsage As ULong
      Private g_CurrentNonPagedPoolUsage As ULong
      Private g_CurrentPagedPoolUsage As ULong
      ''' <summary>
      ''' With a handle, every counter comes from GetProcessMemoryInfo in bytes. Without one, only
      ''' PrivateUsage is filled, from Process.GetProcessById. Any exception there, for example when
      ''' the process is gone, is swallowed and leaves every field 0. A failed GetProcessMemoryInfo
      ''' also leaves them 0.
      ''' </summary>
      Friend Sub New(ByVal ProcessId As UInt32)
        Dim pmce As New ProcessMemoryCountersEx
        Dim hProcess As IntPtr = OpenProcessInfo(ProcessId)
        If hProcess = IntPtr.Zero Then
          Try
            Dim pProcess As Process = Process.GetProcessById(ProcessId)
            g_PrivateUsage = pProcess.PrivateMemorySize64
            pProcess.Dispose()
          Catch ex As Exception

          End Try
        Else
          pmce.cb = ProcessMemoryCountersEx.Size
          If AdvProcessAPI.GetProcessMemoryInfo(hProcess, pmce, pmce.cb) = 0 Then
            AdvProcessAPI.CloseHandle(hProcess)
            Exit Sub
          End If
          g_PrivateUsage = pmce.PrivateUsage.ToUInt64
          g_PageFaultCount = pmce.PageFaultCount
          g_PageFileUsage = pmce.PagefileUsage.ToUInt64
          g_CurrentPagedPoolUsage = pmce.QuotaPagedPoolUsage.ToUInt64
          g_CurrentNonPagedPoolUsage = pmce.QuotaNonPagedPoolUsage.ToUInt64
          g_WorkingSetSize = pmce.WorkingSetSize.ToUInt64
          AdvProcessAPI.CloseHandle(hProcess)
        End If
      End Sub
      Public ReadOnly Property PrivateUsage As ULong
        Get
          Return g_PrivateUsage
        End Get
      End Property

      Public ReadOnly Property PageFaultCount As UInt32
        Get
          Return g_PageFaultCount
        End Get
      End Property
      Public ReadOnly Property PagefileUsage As ULong
        Get
          Return g_PageFileUsage
        End Get
      End Property
      Public ReadOnly Property WorkingSet As ULong
        Get
          Return g_WorkingSetSize
        End Get
      End Property
      Public ReadOnly Property PagedPoolUsage As ULong
        Get
          Return g_CurrentPagedPoolUsage
        End Get
      End Property
      Public ReadOnly Property NonPagedPoolUsage As ULong
        Get
          Return g_CurrentNonPagedPoolUsage
        End Get
      End Property
    End Class

  End Class
End Class
