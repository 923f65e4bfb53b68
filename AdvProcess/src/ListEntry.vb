' Doubly linked list node: FLink points to the next entry and BLink to the previous one, both as
' addresses in the target process.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Public Structure ListEntry
    Dim FLink As IntPtr
    Dim BLink As IntPtr
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(ListEntry))
      End Get
    End Property
  End Structure
End Class
