' Declares the enumerations that the partial AdvProcess class passes to and reads back from Win32
' calls: access rights for processes, threads and tokens, Toolhelp snapshot flags, selectors for
' NtQueryInformationProcess and GetTokenInformation, priority classes and GUI object kinds. Most
' flag sets use powers of two so members combine with Or; SnapshotFlags.All is 1 Or 2 Or 4 Or 8 Or
' 16 = 31, and AffinityMask.CPUn is 2^n, so DualCore 3 covers CPU0 and CPU1 and DodecaCore 4095
' covers CPU0 to CPU11. DebuggedState, ArchitectureInfo and ProcessPriorityClass reserve -1 for
' Unknown so a failed query stays distinct from every real value. ProcessInformationClass counts
' upward from 0 to MaxProcessInfoClass at 23, then jumps to the explicit values 26 and 27.
Partial Public MustInherit Class AdvProcess

  Enum DebuggedState
    Unknown = -1
    NotDebugged = 0
    Debugged = 1
  End Enum

  Enum ArchitectureInfo
    Unknown = -1
    x64 = 0
    x86 = 1
  End Enum

  Enum HeapFlags As Integer
    NoSerialize = 1 '0x00000001
    Growable = 2 '0x00000002
    GenerateExceptions = 4 '0x00000004
    ZeroMemory = 8 '0x00000008
    ReAllocInPlaceOnly = 16 '0x00000010
    TailCheckingEnabled = 32 '0x00000020
    FreeCheckingEnabled = 64 '0x00000040
    DisableCoalesceOnFree = 128 '0x00000080
    CreateAlign16 = 65536 '0x00010000
    CreateEnableTracing = 131072 '0x00020000
    CreateEnableExecute = 262144 '0x00040000
    MaximumTag = 4095 '0x00000FFF
    PseudoTag = 32768 '0x00008000
    TagShift = 18
  End Enum

  Enum ObjectFlags
    Gdi = &H0 '(Device Context)
    User = &H1 '(UserObject)
  End Enum

  Enum ProcessAccess
    Terminate = 1
    CreateThread = 2
    SetSessionId = 4
    VmOperation = 8
    VmRead = 16
    VmWrite = 32
    DuplicateHandle = 64
    CreateProcess = 128
    SetQuota = 256
    SetInformation = 512
    QueryInformation = 1024
    SuspendResume = 2048
    QueryLimitedInformation = 4096
    AllAccess = 2035711
    MaximumAllowed = 33554432
  End Enum


  Enum ProcessPriorityClass As Int32
    Unknown = -1
    Normal = &H20
    Idle = &H40
    High = &H80
    Realtime = &H100
    BelowNormal = &H4000
    AboveNormal = &H8000
  End Enum


  Enum ProcessInfoDisplayOptions
    Pid = 1
    Platform = 2
    MemoryUsage = 4
    Description = 8
    Version = 16
    Path = 32
    CommandLine = 64
    ThreadCount = 128
    Priority = 256
    HandleCount = 512
    GdiObjectCount = 1024
    GdiUserCount = 2048
  End Enum

  Enum ProcessInformationClass
    ProcessBasicInformation = 0
    ProcessQuotaLimits
    ProcessIoCounters
    ProcessVmCounters
    ProcessTimes
    ProcessBasePriority
    ProcessRaisePriority
    ProcessDebugPort
    ProcessExceptionPort
    ProcessAccessToken
    ProcessLdtInformation
    ProcessLdtSize
    ProcessDefaultHardErrorMode
    ProcessIoPortHandlers
    ProcessPooledUsageAndLimits
    ProcessWorkingSetWatch
    ProcessUserModeIOPL
    ProcessEnableAlignmentFaultFixup
    ProcessPriorityClass
    ProcessWx86Information
    ProcessHandleCount
    ProcessAffinityMask
    ProcessPriorityBoost
    MaxProcessInfoClass
    ProcessWow64Information = 26
    ProcessImageFileName = 27
  End Enum

  Enum SidNameUse
    SidTypeUser = 1
    SidTypeGroup
    SidTypeDomain
    SidTypeAlias
    SidTypeWellKnownGroup
    SidTypeDeletedAccount
    SidTypeInvalid
    SidTypeUnknown
    SidTypeComputer
    SidTypeLabel
  End Enum

  Enum SnapshotFlags
    HeapList = &H1
    Process = &H2
    Thread = &H4
    [Module] = &H8
    Module32 = &H10
    All = (HeapList Or Process Or Thread Or [Module] Or Module32)
  End Enum

  Enum ThreadAccess
    Terminate = (&H1)
    SuspendResume = (&H2)
    Alert = (&H4)
    GetContext = (&H8)
    SetContext = (&H10)
    SetInformation = (&H20)
    QueryInformation = (&H40)
    SetThreadToken = (&H80)
    Impersonate = (&H100)
    DirectImpersonation = (&H200)
  End Enum

  Enum Toolhelp32Flags
    HeapList = &H1
    Process = &H2
    Thread = &H4
    [Module] = &H8
    Module32 = &H10
    AllOn86 = &HF
    AllOn64 = &H1F
  End Enum

  Enum TokenAccess As Integer
    AssignPrimary = &H1
    Duplicate = &H2
    Impersonate = &H4
    Query = &H8
    QuerySource = &H10
    AdjustPrivileges = &H20
    AdjustGroups = &H40
    AdjustDefault = &H80
    AdjustSessionId = &H100
    Read = &H20000 Or &H8
    Write = &H20000 Or &H20 Or &H40 Or &H80
    Execute = &H20000 Or &H4
  End Enum

  Enum TokenInformationClass As Integer
    None = 0
    TokenUser = 1
    TokenGroups = 2
    TokenPrivileges = 3
    TokenOwner = 4
    TokenPrimaryGroup = 5
    TokenDefaultDacl = 6
    TokenSource = 7
    TokenType = 8
    TokenImpersonationLevel = 9
    TokenStatistics = 10
    TokenRestrictedSids = 11
    TokenSessionId = 12
    TokenGroupsAndPrivileges = 13
    TokenSessionReference = 14
    TokenSandBoxInert = 15
    TokenAuditPolicy = 16
    TokenOrigin = 17
    TokenElevationType = 18
    TokenLinkedToken = 19
    TokenElevation = 20
    TokenHasRestrictions = 21
    TokenAccessInformation = 22
    TokenVirtualizationAllowed = 23
    TokenVirtualizationEnabled = 24
    TokenIntegrityLevel = 25
    TokenUIAccess = 26
    TokenMandatoryPolicy = 27
    TokenLogonSid = 28
    MaxTokenInfoClass = 29
  End Enum

  Enum AffinityMask
    CPU0 = &H1
    CPU1 = &H2 '(Shift 1)
    CPU2 = &H4 '(Shift 2)
    CPU3 = &H8 '(Shift 3)
    CPU4 = &H10 '(Shift 4)
    CPU5 = &H20 '(Shift 5)
    CPU6 = &H40 '(Shift 6)
    CPU7 = &H80 '(Shift 7)
    CPU8 = &H100 '(Shift 8)
    CPU9 = &H200 '(Shift 9)
    CPU10 = &H400 '(Shift 10)
    CPU11 = &H800 '(Shift 11)
    CPU12 = &H1000 '(Shift 12)
    CPU13 = &H2000 '(Shift 13)
    CPU14 = &H4000 '(Shift 14)
    CPU15 = &H8000 '(Shift 15)

    SingleCore = 1
    DualCore = 3
    TripleCore = 7
    QuadCore = 15
    PentaCore = 31
    HexaCore = 63
    OctaCore = 255
    DodecaCore = 4095
  End Enum

End Class
