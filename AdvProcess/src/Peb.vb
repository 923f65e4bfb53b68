' Leading part of the target's PEB, copied by GetProcessPeb. The reserved arrays only pad the
' named fields out to their offsets.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Public Structure PEB
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2), VBFixedArray(1)> Dim Reserved1() As Byte
    ''' <summary>
    ''' IsDebugged converts this byte straight into DebuggedState, so 0 means NotDebugged and 1
    ''' Debugged.
    ''' </summary>
    Dim BeingDebugged As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Dim Reserved2() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim Reserved3() As IntPtr
    ''' <summary>
    ''' After 4 bytes and two pointers, Ldr falls at offset 12 and ProcessParameters at 16 with
    ''' 4-byte pointers. With 8-byte pointers the pointer array aligns to 8, which puts them at 24
    ''' and 32.
    ''' </summary>
    Dim Ldr As IntPtr
    Dim ProcessParameters As IntPtr
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=104)> Dim Reserved4() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Dim Reserved5() As IntPtr
    Dim PostProcessInitRoutine As IntPtr
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)> Dim Reserved6() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Dim Reserved7() As IntPtr
    Dim SessionId As UInt32
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(PEB))
      End Get
    End Property
    End Structure
End Class
