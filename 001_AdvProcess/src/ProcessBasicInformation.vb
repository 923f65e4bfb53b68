Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Filled by NtQueryInformationProcess class 0. PebBaseAddress is an address in the target and
  ''' can only be read through ReadProcessMemory.
  ''' </summary>
  Public Structure ProcessBasicInformation
    Dim ExitStatus As Integer
    Dim PebBaseAddress As IntPtr
    Dim AffinityMask As UInt32
    Dim BasePriority As UInt32
    Dim UniqueProcessId As UInt32
    Dim InheritedFromUniqueProcessId As UInt32
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ProcessBasicInformation))
      End Get
    End Property
  End Structure
End Class
