' One record of the target's loader module list, copied by GetProcessLdrDataTable. BuildModuleList
' follows InLoadOrderModuleList.FLink from record to record and stops at a DllBase of zero.
Imports System.Runtime.InteropServices
Partial Public MustInherit Class AdvProcess
  'Structure LDR_MODULE
  Public Structure LdrModule
    ''' <summary>
    ''' Kept as the first field, so the FLink addresses that point at this entry are also addresses
    ''' of whole records.
    ''' </summary>
    Dim InLoadOrderModuleList As ListEntry
    Dim InMemoryOrderModuleList As ListEntry
    Dim InInitializationOrderModuleList As ListEntry
    Dim DllBase As IntPtr
    Dim EntryPoint As IntPtr
    Dim SizeOfImage As UInt32
    Dim FullDllName As UnicodeString
    Dim BaseDllName As UnicodeString
    Dim Flags As UInt32
    Dim LoadCount As UInt16
    Dim TlsIndex As UInt16
    Dim HashTableEntry As ListEntry
    Dim TimeDateStamp As UInt32
    Public Shared ReadOnly Property Size As Integer
      Get
        Return Marshal.SizeOf(GetType(LdrModule))
      End Get
    End Property
  End Structure
End Class
