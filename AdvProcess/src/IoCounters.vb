' Six 64-bit operation and byte counters filled by GetProcessIoCounters. The ULong fields give the
' same 48-byte layout in 32-bit and 64-bit processes.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Public Structure IoCounters
    Dim ReadOperationCount As ULong
    Dim WriteOperationCount As Ulong
    Dim OtherOperationCount As Ulong
    Dim ReadTransferCount As Ulong
    Dim WriteTransferCount As Ulong
    Dim OtherTransferCount As Ulong
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(IoCounters))
      End Get
    End Property
  End Structure
End Class
