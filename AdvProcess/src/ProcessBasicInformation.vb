Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Filled by NtQueryInformationProcess class 0. PebBaseAddress is an address in the target and
  ''' can only be read through ReadProcessMemory. AffinityMask and both ids are pointer-sized.
  ''' </summary>
  Public Structure ProcessBasicInformation
    Dim ExitStatus As Integer
    Dim PebBaseAddress As IntPtr
    Dim AffinityMask As UIntPtr
    Dim BasePriority As UInt32
    Dim UniqueProcessId As UIntPtr
    Dim InheritedFromUniqueProcessId As UIntPtr
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ProcessBasicInformation))
      End Get
    End Property
  End Structure
End Class
