Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Xunit
Imports AdvProcess.AdvProcess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The library's jobs through its public calls, each on child processes that the test starts and
''' ends.
''' </summary>
Public Class AdvProcessTests
  ''' <summary>
  ''' The test host's own PID, compared with the parent that the library reports for each child that
  ''' Process.Start creates.
  ''' </summary>
  Private Shared ReadOnly Me_Id As UInt32 = CUInt(Process.GetCurrentProcess().Id)

  ''' <summary>
  ''' Runs Test on a started program once it runs (its command line starts with Path), then ends the
  ''' program and its children.
  ''' </summary>
  Private Shared Sub WithChild(ByVal Path As String, ByVal Args As String, ByVal Test As Action(Of Process))
    Dim p As Process = Process.Start(Path, Args)
    Try
      ' The cmdline file separates arguments with NUL characters, so /bin/sleep 60 reads as
      ' /bin/sleep, NUL, 60, NUL, and StartsWith(Path) matches only once the running image is
      ' Path; after 5000 ms the wait gives up and the assert fails.
      Assert.True(SpinWait.SpinUntil(Function() File.ReadAllText("/proc/" & p.Id & "/cmdline").StartsWith(Path), 5000))
      Test(p)
    Finally
      Try
        ' Runs even when Test throws and also ends the children of the shell-based tests; the
        ' inner Finally still reaps the program and kills it if it is there after 5 seconds, so
        ' the next test starts without leftovers.
        TerminateTree(p.Id)
      Finally
        If Not p.WaitForExit(5000) Then p.Kill()
      End Try
    End Try
  End Sub

  Private Shared Function State(ByVal Id As Integer) As Char
    Dim stat As String = File.ReadAllText("/proc/" & Id & "/stat")
    ' The comm field sits in parentheses and may itself hold spaces or a closing parenthesis, so
    ' the state letter is found after the last one: in 1234 (sleep) S 1 ..., LastIndexOf finds the
    ' ')' and two places on is S.
    Return stat(stat.LastIndexOf(")"c) + 2)
  End Function

  ''' <summary>
  ''' Reaches the library's own Windows declarations.
  ''' </summary>
  Private Class Api
    Inherits Global.AdvProcess.AdvProcess
    ''' <summary>
    ''' The handle that the next open gets: the same one again while no handle is left open.
    ''' </summary>
    Public Shared Function NextHandle(ByVal Id As Integer) As IntPtr
      ' Opens with the library's own helper and closes at once, so the returned value is only a
      ' number to compare and is not used as a handle.
      Dim h As IntPtr = OpenProcessInfo(Id)
      AdvProcessAPI.CloseHandle(h)
      Return h
    End Function

    Public Shared Function NativeSystemInfo() As SystemInfo
      Dim si As New SystemInfo
      ' GetNativeSystemInfo fills the structure passed by reference; the caller only checks that
      ' it reports at least one processor.
      AdvProcessAPI.GetNativeSystemInfo(si)
      Return si
    End Function
  End Class

  Private Shared Function EndedId() As UInt32
    ' /bin/true exits at once, so after WaitForExit its Id names no running process; the tests use
    ' it for the failing-input cases of AdvProcessInfo, Terminate and TerminateTree.
    Dim p As Process = Process.Start("/bin/true")
    p.WaitForExit()
    Return CUInt(p.Id)
  End Function

  <Fact>
  Public Sub GetProcessesListsAProcessUntilItEnds()
    WithChild("/bin/sleep", "60", Sub(p)
                                    ' The list must name the child by its executable's file name
                                    ' and count its single thread.
                                    Dim found As AdvProcessInfo = Array.Find(GetProcesses(), Function(i) i.Id = p.Id)
                                    Assert.Equal("sleep", found.Name)
                                    Assert.Equal(1UI, found.Threads)
                                    ' Killing and reaping before the second enumeration removes
                                    ' the process from the system, so the fresh list must no
                                    ' longer hold its Id.
                                    p.Kill()
                                    p.WaitForExit()
                                    Assert.DoesNotContain(GetProcesses(), Function(i) i.Id = p.Id)
                                  End Sub)
  End Sub

  <Fact>
  Public Sub GetProcessReadsEachDetailAndDisposeClearsThem()
    WithChild("/bin/sleep", "60", Sub(p)
                                    ' Comparing the handle value before and after GetProcess shows
                                    ' whether GetProcess left a handle open: if one were still
                                    ' open, the next open would get a different value.
                                    Dim free As IntPtr = Api.NextHandle(p.Id)
                                    Dim info As AdvProcessInfo = GetProcess(p.Id)
                                    Assert.Equal(free, Api.NextHandle(p.Id))
                                    Assert.Equal(CUInt(p.Id), info.Id)
                                    ' The user is given as host name, backslash, user name, the
                                    ' same string that GetProcessDomainUsername returns for the Id
                                    ' alone.
                                    Assert.Equal(Dns.GetHostName() & "\" & Environment.UserName, info.DomainUsername)
                                    Assert.Equal(info.DomainUsername, GetProcessDomainUsername(p.Id))
                                    Assert.Equal("Normal", info.PriorityInfo.Name)
                                    Assert.Equal(&H20, info.PriorityInfo.Value)
                                    ' AffinityMask(0) is the first CPU's bit, which the child's
                                    ' default affinity includes.
                                    Assert.True(info.AffinityInfo.AffinityMask(0))
                                    Assert.True(info.MemoryInfo.WorkingSet > 0 AndAlso info.MemoryInfo.PrivateUsage > 0 AndAlso info.MemoryInfo.PageFaultCount > 0)
                                    ' The image path is asserted as /usr/bin/sleep while the
                                    ' command line keeps /bin/sleep as it was typed.
                                    Assert.Equal("/usr/bin/sleep", info.UnicodeStringInfo.ImagePath)
                                    Assert.Equal("/bin/sleep 60", info.UnicodeStringInfo.CommandLine)
                                    Assert.NotNull(info.FileInfo)
                                    ' After Dispose, Id drops to 0 and the reference members
                                    ' become Nothing.
                                    info.Dispose()
                                    Assert.Equal(0UI, info.Id)
                                    Assert.Null(info.Name)
                                    Assert.Null(info.MemoryInfo)
                                  End Sub)
    ' Perl builds a 2,300,000,000-byte string, more than Integer.MaxValue (2,147,483,647), so
    ' PrivateUsage passes only if it holds values beyond the 32-bit signed range; the poll allows
    ' up to 10 seconds for the allocation.
    WithChild("/usr/bin/perl", "-e ""$x = '1' x 2300000000; sleep 60""", Sub(p) Assert.True(SpinWait.SpinUntil(Function() GetProcess(p.Id).MemoryInfo.PrivateUsage > Integer.MaxValue, 10000)))
    ' Built from the Id of an ended process, the object reports Id 0 and no icon instead of
    ' throwing.
    Dim gone As New AdvProcessInfo(EndedId())
    Assert.Equal(0UI, gone.Id)
    Assert.Null(gone.SmallIcon(32, 24))
  End Sub

  <Fact>
  Public Sub GetChildProcessesGivesTheDirectChildrenAndMotherProcessTheParent()
    ' The shell sends its output to /dev/null, starts two sleeps in the background and then waits
    ' in an endless loop, so it stays alive as the parent of exactly two children.
    WithChild("/bin/sh", "-c ""exec >/dev/null; sleep 60 & sleep 60 & while :; do wait; done""", Sub(p)
                                                                               ' The result of the wait is not asserted; the length
                                                                               ' check below fails if both children did not show up
                                                                               ' within 5 seconds.
                                                                               SpinWait.SpinUntil(Function() GetChildProcesses(p.Id).Length = 2, 5000)
                                                                               Dim children As AdvProcessInfo() = GetChildProcesses(p.Id)
                                                                               Assert.Equal(2, children.Length)
                                                                               ' The link is checked both ways: each child names
                                                                               ' the shell as its mother, the shell names the test
                                                                               ' host, and the test host's children include the
                                                                               ' shell.
                                                                               Assert.All(children, Sub(c) Assert.Equal(CUInt(p.Id), c.MotherProcess.Id))
                                                                               Assert.Equal(Me_Id, GetProcess(p.Id).MotherProcess.Id)
                                                                               Assert.Contains(GetChildProcesses(Me_Id), Function(c) c.Id = p.Id)
                                                                             End Sub)
  End Sub

  <Fact>
  Public Sub TerminateEndsAProcessByIdOrInstance()
    WithChild("/bin/sleep", "60", Sub(p)
                                    ' Both the static call by Id and the instance method must
                                    ' return True and leave the process exiting within 5 seconds.
                                    Assert.True(Terminate(p.Id))
                                    Assert.True(p.WaitForExit(5000))
                                  End Sub)
    WithChild("/bin/sleep", "60", Sub(p)
                                    Assert.True(GetProcess(p.Id).Terminate())
                                    Assert.True(p.WaitForExit(5000))
                                  End Sub)
    ' An Id with no process behind it makes Terminate return False rather than throw.
    Assert.False(Terminate(EndedId()))
  End Sub

  <Fact>
  Public Sub TerminateTreeEndsTheProcessAndItsChildrenAndCountsFailures()
    WithChild("/bin/sh", "-c ""exec >/dev/null; sleep 60 & sleep 60 & while :; do wait; done""", Sub(p)
                                                                               SpinWait.SpinUntil(Function() GetChildProcesses(p.Id).Length = 2, 5000)
                                                                               Dim children As AdvProcessInfo() = GetChildProcesses(p.Id)
                                                                               ' TerminateTree returns the number of processes it
                                                                               ' failed to end: 0 here for the shell and both
                                                                               ' sleeps.
                                                                               Assert.Equal(0, TerminateTree(p.Id))
                                                                               Assert.True(p.WaitForExit(5000))
                                                                               ' The children may end after their parent, so their
                                                                               ' absence is polled: GetProcess of an ended Id gives
                                                                               ' an object with Id 0.
                                                                               Assert.True(SpinWait.SpinUntil(Function() Array.TrueForAll(children, Function(c) GetProcess(c.Id).Id = 0), 5000))
                                                                             End Sub)
    ' With no process to end, the single failure counted is the root itself.
    Assert.Equal(1, TerminateTree(EndedId()))
  End Sub

  <Fact>
  Public Sub SuspendHaltsTheProcessUntilResume()
    WithChild("/bin/sleep", "60", Sub(p)
                                    Dim info As AdvProcessInfo = GetProcess(p.Id)
                                    ' The library reports a stopped process through IsDebugged:
                                    ' NotDebugged while it runs, Debugged after Suspend, and
                                    ' NotDebugged again after Resume.
                                    Assert.Equal(DebuggedState.NotDebugged, info.IsDebugged)
                                    ' Resume of a running process and a second Suspend both return
                                    ' False, so each call succeeds only from the opposite state.
                                    Assert.False([Resume](p.Id))
                                    Assert.True(Suspend(p.Id))
                                    ' In /proc, t or T marks a stopped or traced process; after
                                    ' Resume the sleep goes back to S, sleeping, which can take a
                                    ' moment and is polled.
                                    Assert.True("tT".Contains(State(p.Id)))
                                    Assert.Equal(DebuggedState.Debugged, info.IsDebugged)
                                    Assert.False(info.Suspend())
                                    Assert.True(info.Resume())
                                    Assert.Equal(DebuggedState.NotDebugged, info.IsDebugged)
                                    Assert.True(SpinWait.SpinUntil(Function() State(p.Id) = "S"c, 5000))
                                  End Sub)
  End Sub

  <Fact>
  Public Sub SetPriorityChangesThePriorityOrGivesTheErrorCode()
    WithChild("/bin/sleep", "60", Sub(p)
                                    Dim info As AdvProcessInfo = GetProcess(p.Id)
                                    ' The new class is read back from the same object and from a
                                    ' fresh GetProcess, so a separate read of the process sees the
                                    ' change too.
                                    Assert.True(info.SetPriority(ProcessPriorityClass.BelowNormal))
                                    Assert.Equal("BelowNormal", info.PriorityInfo.Name)
                                    Assert.Equal(ProcessPriorityClass.BelowNormal, CType(GetProcess(p.Id).PriorityInfo.Value, ProcessPriorityClass))
                                    p.Kill()
                                    p.WaitForExit()
                                    ' On an ended process SetPriority returns False and leaves the
                                    ' error code in Err.LastDllError, 87 here.
                                    Assert.False(info.SetPriority(ProcessPriorityClass.Idle))
                                    Assert.Equal(87, Err.LastDllError)
                                  End Sub)
  End Sub

  <Fact>
  Public Sub GetProcessCountCountsTheRunningProcesses()
    ' Each of the three calls lists the processes at a different moment, so the count may differ
    ' from either list by processes started or ended in between; the slack is 3 either way.
    Assert.InRange(CInt(GetProcessCount()), GetProcesses().Length - 3, GetProcesses().Length + 3)
  End Sub

  <Fact>
  Public Sub StartRunsACommandLineInADirectory()
    Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    ' StartupInfo takes a pointer, so an unmanaged block of the structure's size is allocated and
    ' is freed at the end of the test.
    Dim startup As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(StartupInfo)))
    ' The shell writes its working directory to the file started and then becomes sleep, so the
    ' file proves that Directory was applied and the process keeps running until Terminate.
    Dim options As New ProcessStartOption With {.CommandLine = "sh -c ""pwd > started; exec sleep 60""", .Directory = dir, .StartupInfo = startup}
    Dim info As AdvProcessInfo = Start(options)
    Try
      Assert.NotEqual(0UI, info.Id)
      ' pwd ends its output with a line feed, so the file holds the directory plus vbLf;
      ' File.Exists is checked first because the file may not exist yet.
      Assert.True(SpinWait.SpinUntil(Function() File.Exists(Path.Combine(dir, "started")) AndAlso File.ReadAllText(Path.Combine(dir, "started")) = dir & vbLf, 5000))
    Finally
      info.Terminate()
    End Try
    options.CommandLine = "no-such-program"
    ' A program that cannot be found makes Start return Nothing instead of an info object.
    Assert.Null(Start(options))
    options.StartupInfo = IntPtr.Zero
    options.CommandLine = "true"
    ' Without a startup block, Start returns Nothing even for a program that exists.
    Assert.Null(Start(options))
    Marshal.FreeHGlobal(startup)
    Directory.Delete(dir, True)
  End Sub

  <Fact>
  Public Sub ModuleListNamesTheExecutableFirstAndRefreshRereadsIt()
    ' The shell runs for a second before it replaces itself with /bin/sleep, so the first read
    ' sees the shell's modules and the later Refresh sees those of sleep.
    WithChild("/bin/sh", "-c ""sleep 1; exec /bin/sleep 60""", Sub(p)
                                                                 Dim info As AdvProcessInfo = GetProcess(p.Id)
                                                                 Dim first As AdvProcessInfo.ProcessModuleInfo.ModuleInfo = info.ModuleInfo.ModuleList(0)
                                                                 ' The executable is the first entry: its path equals
                                                                 ' the image path, and its base, entry point and size
                                                                 ' are nonzero.
                                                                 Assert.Equal(info.UnicodeStringInfo.ImagePath, first.Path)
                                                                 Assert.True(first.BaseAddress <> IntPtr.Zero AndAlso first.EntryPoint <> IntPtr.Zero AndAlso first.Size > 0UL)
                                                                 ' libc.so.6 is among the shell's loaded libraries,
                                                                 ' so shared objects are listed besides the
                                                                 ' executable.
                                                                 Assert.Contains(info.ModuleInfo.ModuleList, Function(m) m.Name = "libc.so.6")
                                                                 Assert.True(SpinWait.SpinUntil(Function() File.ReadAllText("/proc/" & p.Id & "/cmdline").StartsWith("/bin/sleep"), 5000))
                                                                 ' Refresh is needed after the exec: it rereads the
                                                                 ' list, whose first entry is then sleep.
                                                                 info.ModuleInfo.Refresh()
                                                                 Assert.Equal("sleep", info.ModuleInfo.ModuleList(0).Name)
                                                               End Sub)
  End Sub

  <Fact>
  Public Sub PlatformAndSmallIconDescribeTheExecutable()
    WithChild("/bin/sleep", "60", Sub(p)
                                    Dim info As AdvProcessInfo = GetProcess(p.Id)
                                    ' Platform is x64 only on an X64 host; on any other
                                    ' architecture the expected value is Unknown.
                                    Dim expected As ArchitectureInfo = If(RuntimeInformation.OSArchitecture = Architecture.X64, ArchitectureInfo.x64, ArchitectureInfo.Unknown)
                                    Assert.Equal(expected, info.Platform)
                                    Assert.NotEqual(0UI, Api.NativeSystemInfo().dwNumberOfProcessors)
                                    ' SmallIcon returns a bitmap at exactly the requested width
                                    ' and height, 32 by 24 here.
                                    Dim icon As Bitmap = info.SmallIcon(32, 24)
                                    Assert.Equal(New Size(32, 24), icon.Size)
                                  End Sub)
  End Sub

  <Fact>
  Public Sub NativeReadersFollowThePebToTheParametersAndModules()
    WithChild("/bin/sleep", "60", Sub(p)
                                    ' The chain runs from the handle to the basic information,
                                    ' then from its PEB address to the process parameters and the
                                    ' command line, and from the PEB's loader data to the first
                                    ' module in load order and its base name.
                                    Dim h As IntPtr = OpenProcessInfo(p.Id)
                                    Dim pbi As New ProcessBasicInformation, peb As New PEB
                                    Assert.True(GetProcessBasicInformation(h, pbi))
                                    ' UniqueProcessId is the child itself, and
                                    ' InheritedFromUniqueProcessId is the test host that started
                                    ' it.
                                    Assert.Equal(CUInt(p.Id), pbi.UniqueProcessId.ToUInt32)
                                    Assert.Equal(Me_Id, pbi.InheritedFromUniqueProcessId.ToUInt32)
                                    ' A second query of the process leaves the PEB where pbi found it.
                                    Assert.True(GetProcessPeb(h, peb))
                                    Assert.True(GetProcessPeb(pbi, peb))
                                    Assert.NotEqual(IntPtr.Zero, peb.ProcessParameters)
                                    Dim upp As New RtlUserProcessParameters, text As String = Nothing
                                    ' GetProcessParametersInfo takes either the Id or an open
                                    ' handle and fills the same structure.
                                    Assert.True(GetProcessParametersInfo(p.Id, upp))
                                    Assert.True(GetProcessParametersInfo(h, upp))
                                    Assert.True(ReadProcessUnicodeString(h, upp.CommandLine, text))
                                    Assert.Equal("/bin/sleep 60", text)
                                    Dim ldr As New PebLdrData, ldm As New LdrModule
                                    Assert.True(GetProcessLdrData(h, ldr))
                                    ' FLink of InLoadOrderModuleList points at the first loaded
                                    ' module, the executable, whose BaseDllName reads sleep.
                                    Assert.True(GetProcessLdrDataTable(h, ldr.InLoadOrderModuleList.FLink, ldm))
                                    Assert.True(ReadProcessUnicodeString(h, ldm.BaseDllName, text))
                                    Assert.Equal("sleep", text)
                                    Dim pe32 As New ProcessEntry32
                                    ' The toolhelp-style entry names the executable without its
                                    ' directory.
                                    Assert.True(GetProcessPe32(p.Id, pe32))
                                    Assert.Equal("sleep", pe32.szExeFile)
                                    ' A buffer at address 8 lies outside the readable memory of
                                    ' the process, so the read fails and text gets an error
                                    ' message with a code instead of the string.
                                    Dim outside As New UnicodeString With {.Buffer = New IntPtr(8), .MaximumLength = 8}
                                    Assert.False(ReadProcessUnicodeString(h, outside, text))
                                    Assert.Equal("<Unable to Read Process's Memory Data (299)>", text)
                                  End Sub)
  End Sub
End Class
