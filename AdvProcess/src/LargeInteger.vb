' Overlays a signed 64-bit value on its two 32-bit halves. QuadPart -1 reads as LowPart 4294967295
' and HighPart -1.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  <StructLayout(LayoutKind.Explicit, Size:=8)> _
  Public Structure LargeInteger
    <FieldOffset(0)> Dim QuadPart As Long
    <FieldOffset(0)> Dim LowPart As UInteger
    <FieldOffset(4)> Dim HighPart As Integer
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(LargeInteger))
      End Get
    End Property
  End Structure
End Class
