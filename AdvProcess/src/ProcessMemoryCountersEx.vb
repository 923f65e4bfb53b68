Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Set cb to Size before GetProcessMemoryInfo. Values are pointer-sized byte counts, and
  ''' PrivateUsage is the private commit charge.
  ''' </summary>
  Public Structure ProcessMemoryCountersEx
    Dim cb As UInt32
    Dim PageFaultCount As UInt32
    Dim PeakWorkingSetSize As UIntPtr
    Dim WorkingSetSize As UIntPtr
    Dim QuotaPeakPagedPoolUsage As UIntPtr
    Dim QuotaPagedPoolUsage As UIntPtr
    Dim QuotaPeakNonPagedPoolUsage As UIntPtr
    Dim QuotaNonPagedPoolUsage As UIntPtr
    Dim PagefileUsage As UIntPtr
    Dim PeakPagefileUsage As UIntPtr
    Dim PrivateUsage As UIntPtr
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ProcessMemoryCountersEx))
      End Get
    End Property
  End Structure
End Class
