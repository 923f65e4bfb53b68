Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  ''' <summary>
  ''' Counts are in pages, so multiply by PageSize for bytes. CommitTotal 1000 with PageSize 4096 is
  ''' 4,096,000 bytes. From CommitTotal to PageSize the fields are pointer-sized.
  ''' </summary>
  Public Structure PerformanceInformation
    ''' <summary>
    ''' Must be set to Size before the call.
    ''' </summary>
    Dim cb As UInt32
    Dim CommitTotal As UIntPtr
    Dim CommitLimit As UIntPtr
    Dim CommitPeak As UIntPtr
    Dim PhysicalTotal As UIntPtr
    Dim PhysicalAvailable As UIntPtr
    Dim SystemCache As UIntPtr
    Dim KernelTotal As UIntPtr
    Dim KernelPaged As UIntPtr
    Dim KernelNonpaged As UIntPtr
    Dim PageSize As UIntPtr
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
