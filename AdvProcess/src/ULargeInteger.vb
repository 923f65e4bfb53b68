' Overlays an unsigned 64-bit value on two 32-bit halves. QuadPart 4294967296 reads as LowPart 0
' and HighPart 1.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  <StructLayout(LayoutKind.Explicit, Size:=8)> _
  Public Structure ULargeInteger
    <FieldOffset(0)> Dim QuadPart As ULong
    <FieldOffset(0)> Dim LowPart As UInteger
    <FieldOffset(4)> Dim HighPart As Integer
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ULargeInteger))
      End Get
    End Property
  End Structure
End Class
