' Counted UTF-16 string descriptor: Length and MaximumLength are byte counts, and Buffer is an
' address in the target that ReadProcessUnicodeString copies from.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  Public Structure UnicodeString
    Dim Length As UInt16
    Dim MaximumLength As UInt16
    Dim Buffer As IntPtr
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(UnicodeString))
      End Get
    End Property
  End Structure
End Class
