' CreateProcess arguments for Start. StartupInfo must already point to a filled unmanaged startup
' block.
Partial Public MustInherit Class AdvProcess
  Public Structure ProcessStartOption
    Dim Directory As String
    Dim ApplicationPath As String
    Dim CommandLine As String
    Dim Flags As Int32
    Dim StartupInfo As IntPtr
  End Structure
End Class
