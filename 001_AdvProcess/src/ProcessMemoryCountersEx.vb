Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Set cb to Size before GetProcessMemoryInfo. Values are bytes, and PrivateUsage is the private
  ''' commit charge.
  ''' </summary>
  Public Structure ProcessMemoryCountersEx
    Dim cb As UInt32
    Dim PageFaultCount As UInt32
    Dim PeakWorkingSetSize As UInt32
    Dim WorkingSetSize As UInt32
    Dim QuotaPeakPagedPoolUsage As UInt32
    Dim QuotaPagedPoolUsage As UInt32
    Dim QuotaPeakNonPagedPoolUsage As UInt32
    Dim QuotaNonPagedPoolUsage As UInt32
    Dim PagefileUsage As UInt32
    Dim PeakPagefileUsage As UInt32
    Dim PrivateUsage As UInt32
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ProcessMemoryCountersEx))
      End Get
    End Property
  End Structure
End Class
