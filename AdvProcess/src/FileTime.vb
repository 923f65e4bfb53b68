' Two 32-bit halves of a 64-bit count, low half first; high 1 and low 0 mean 4294967296.
' GetProcessTimes fills four of these.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Public Structure FileTime
    Dim dwLowDateTime As UInt32
    Dim dwHighDateTime As UInt32
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(FileTime))
      End Get
    End Property
  End Structure
End Class
