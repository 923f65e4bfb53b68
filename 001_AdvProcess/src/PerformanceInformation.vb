Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Counts are in pages, so multiply by PageSize for bytes. CommitTotal 1000 with PageSize 4096 is
  ''' 4,096,000 bytes.
  ''' </summary>
  Public Structure PerformanceInformation
    ''' <summary>
    ''' Must be set to Size before the call.
    ''' </summary>
    Dim cb As UInt32
    Dim CommitTotal As UInt32
    Dim CommitLimit As UInt32
    Dim CommitPeak As UInt32
    Dim PhysicalTotal As UInt32
    Dim PhysicalAvailable As UInt32
    Dim SystemCache As UInt32
    Dim KernelTotal As UInt32
    Dim KernelPaged As UInt32
    Dim KernelNonpaged As UInt32
    Dim PageSize As UInt32
    Dim HandleCount As UInt32
    Dim ProcessCount As UInt32
    Dim ThreadCount As UInt32

    Public ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(PerformanceInformation))
      End Get
    End Property
  End Structure
End Class
