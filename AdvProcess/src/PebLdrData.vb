' Loader data that PEB.Ldr points to. Its InLoadOrderModuleList.FLink is where BuildModuleList
' begins walking LdrModule records.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  'Structure PEB_LDR_DATA
  Public Structure PebLdrData
    Dim Length As UInt32
    Dim Initialized As Boolean
    Dim SsHandle As IntPtr
    Dim InLoadOrderModuleList As ListEntry
    Dim InMemoryOrderModuleList As ListEntry
    Dim InInitializationOrderModuleList As ListEntry
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(PebLdrData))
      End Get
    End Property
  End Structure
End Class
