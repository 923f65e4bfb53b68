Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Xunit
Imports AdvProcess.AdvProcess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' DPMK's window jobs through DPMKMain as the program joins it: its list, menu items and handlers,
''' with each AskBox answered by the test, on child processes that the test starts and ends.
''' </summary>
Public Class DPMKTests
    ''' <summary>
    ''' __Internal makes Mono look the function up in the running runtime itself, so it reaches the
    ''' runtime's own argument list.
    ''' </summary>
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv As String()) As Integer
    End Function

    ''' <summary>
    ''' AppInitialize looks for AdvProcess.dll in Application.StartupPath, which Mono takes from
    ''' argv[0]: the test host's is pointed at DPMK.exe, as if DPMK had been started.
    ''' </summary>
    Shared Sub New()
        ' The shared constructor runs before the first test creates any DPMKMain, so every form in
        ' this class sees DPMK.exe as its startup program.
        mono_runtime_set_main_args(1, {GetType(DPMKMain).Assembly.Location})
    End Sub

    ''' <summary>
    ''' Shows DPMKMain with a started program running, focuses the program's row, runs Test and
    ''' ends the program, its children and the window.
    ''' </summary>
    Private Shared Sub WithChild(ByVal Path As String, ByVal Args As String, ByVal Test As Action(Of DPMKMain, Process, ListViewItem))
        Dim p As Process = Process.Start(Path, Args)
        Dim form As DPMKMain = Nothing
        Try
            ' Waits until the child's NUL-separated cmdline starts with Path before the window
            ' lists processes, so the row shows Path's program.
            Assert.True(SpinWait.SpinUntil(Function() File.ReadAllText("/proc/" & p.Id & "/cmdline").StartsWith(Path), 5000))
            form = New DPMKMain
            form.Show()
            ' Show raises Load; DoEvents then runs the messages queued so far, before the row is
            ' searched.
            Application.DoEvents()
            Dim row As ListViewItem = RowOf(form, p.Id)
            ' The menu commands act on the focused row, so focusing the child's row aims each of
            ' them at the child.
            form.lstProcess.FocusedItem = row
            Test(form, p, row)
        Finally
            Try
                ' Runs even when Test throws; the form is disposed last, after the program is
                ' reaped or killed.
                TerminateTree(p.Id)
            Finally
                If Not p.WaitForExit(5000) Then p.Kill()
                If form IsNot Nothing Then form.Dispose()
            End Try
        End Try
    End Sub

    Private Shared Function RowOf(ByVal Form As DPMKMain, ByVal Id As Integer) As ListViewItem
        For Each row As ListViewItem In Form.lstProcess.Items
            ' Column 1 holds the PID as text; Nothing means the list has no row for the process,
            ' which tests use to prove that a row was removed.
            If row.SubItems(1).Text = CStr(Id) Then Return row
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs Action while a timer hands the first dialog of type T that opens to Respond. Returns
    ''' whether one opened.
    ''' </summary>
    Private Shared Function Answer(Of T As Form)(ByVal Respond As Action(Of T), ByVal Action As Action) As Boolean
        Dim seen As Boolean = False
        ' A Windows Forms timer ticks on the UI thread through the modal loop of ShowDialog, so it
        ' can reach the dialog while Action is still blocked inside it.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       If TypeOf open Is T Then
                                           seen = True
                                           ' The timer stops before Respond, so the same dialog is
                                           ' never answered twice; Respond must close the dialog,
                                           ' or Action does not return.
                                           timer.Stop()
                                           Respond(CType(open, T))
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        ' If no dialog of type T opens, Action returns without any tick finding one, and the
        ' result is False; the priority test relies on this for the current level.
        Action()
        timer.Dispose()
        Return seen
    End Function

    ''' <summary>
    ''' Clicks the header of Column, as a user does, so the list's ColumnClick handler runs.
    ''' </summary>
    Private Shared Sub ClickColumn(ByVal Form As DPMKMain, ByVal Column As Integer)
        ' OnColumnClick is protected, so it is called by reflection; it raises ColumnClick on
        ' lstProcess as a real click would.
        GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.lstProcess, {New ColumnClickEventArgs(Column)})
    End Sub

    Private Shared Function State(ByVal Id As Integer) As Char
        Dim stat As String = File.ReadAllText("/proc/" & Id & "/stat")
        Return stat(stat.LastIndexOf(")"c) + 2)
    End Function

    <Fact>
    Public Sub ColumnClickSortsTextBothWaysAndNumbersByValue()
        Dim form As New DPMKMain
        form.Show()
        Dim click = Sub(index As Integer) ClickColumn(form, index)
        ' Collects one column's cells in list order, each turned by value into a text or a number.
        Dim column = Function(index As Integer, value As Func(Of String, Object)) form.lstProcess.Items.Cast(Of ListViewItem).Select(Function(row) value(row.SubItems(index).Text)).ToList()
        Dim text As List(Of Object) = column(0, Function(s) s)
        ' The assertions hold when each click flips the order whatever the column: ascending, then
        ' descending for column 0, ascending for column 3, then descending and ascending for
        ' column 1.
        click(0)
        ' Text order uses the current culture, which String.Compare also uses by default.
        Assert.Equal(text.OrderBy(Function(s) s, StringComparer.CurrentCulture), column(0, Function(s) s))
        click(0)
        Assert.Equal(text.OrderByDescending(Function(s) s, StringComparer.CurrentCulture), column(0, Function(s) s))
        click(3)
        ' Memory cells read like 5,120 KB; dropping the comma and the unit gives 5120 to compare
        ' as a number, as the sorter does by its digits.
        Dim memory As List(Of Object) = column(3, Function(s) CLng(s.Replace(",", "").Replace(" KB", "")))
        Assert.Equal(memory.OrderBy(Function(n) n), memory)
        click(1)
        click(1)
        ' PIDs sorted as numbers put 99 before 100, which text order would not.
        Dim pids As List(Of Object) = column(1, Function(s) CLng(s))
        Assert.Equal(pids.OrderBy(Function(n) n), pids)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AskBoxSaysYesOnlyForItsYesButton()
        Dim show = Function(respond As Action(Of AskBox))
                       ' Focus starts on the close button, yet only a click on the yes button
                       ' gives Yes.
                       Dim box As New AskBox With {.FocusedButton = AskBox.FocusedButtonState.CloseButton}
                       Dim result As AskBox.AskBoxState
                       Assert.True(Answer(Of AskBox)(respond, Sub() result = box.Show(-1, -1)))
                       Return result
                   End Function
        Assert.Equal(AskBox.AskBoxState.Yes, show(Sub(box) box.btnYes.PerformClick()))
        Assert.Equal(AskBox.AskBoxState.No, show(Sub(box) box.btnClose.PerformClick()))
        ' Closing the form directly, as the frame's close does, also gives No.
        Assert.Equal(AskBox.AskBoxState.No, show(Sub(box) box.Close()))
    End Sub
    <Fact>
    Public Sub StartListsEachProcessInSevenColumnsThatResizingKeepsFilling()
        WithChild("/bin/sleep", "60", Sub(form, p, row)
                                          ' Seven cells: name, PID and platform, memory as
                                          ' comma-grouped digits with KB, then sleep, the image
                                          ' path and the command line.
                                          Dim cells As String() = row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(c) c.Text).ToArray()
                                          Assert.Equal({"sleep", CStr(p.Id), GetProcess(p.Id).Platform.ToString()}, cells.Take(3))
                                          ' The pattern takes 1 to 3 leading digits, then groups
                                          ' of three after commas, such as 5,120 KB or 812 KB.
                                          Assert.Matches("^\d{1,3}(,\d{3})* KB$", cells(3))
                                          Assert.Equal({"sleep", "/usr/bin/sleep", "/bin/sleep 60"}, cells.Skip(4))
                                          ' The list keeps fixed margins to the form: a 1000 by
                                          ' 700 form gives a list of 962 by 601, which is 38
                                          ' narrower and 99 lower.
                                          form.Size = New Size(1000, 700)
                                          Assert.Equal(New Size(962, 601), form.lstProcess.Size)
                                      End Sub)
    End Sub

    <Fact>
    Public Sub MissingLibraryEndsWithAMessage()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' Every file beside DPMK.exe is copied except AdvProcess.dll, so DPMK starts without its
        ' library.
        For Each file As String In Directory.GetFiles(Path.GetDirectoryName(GetType(DPMKMain).Assembly.Location))
            If Path.GetFileName(file) <> "AdvProcess.dll" Then IO.File.Copy(file, Path.Combine(dir, Path.GetFileName(file)))
        Next
        ' On a display of its own, Return answers the message box; the run's exit code is DPMK's.
        Dim script As String = "timeout 30 mono DPMK.exe & timeout 20 xdotool search --sync --onlyvisible --name '^Dedicated Process Management Kit$' windowfocus --sync key Return; wait $!"
        ' xvfb-run -a gives the run a virtual display on a free server number; timeout limits DPMK
        ' to 30 seconds and the key press to 20, so the 40-second wait below is enough.
        Dim run As Process = Process.Start(New ProcessStartInfo("xvfb-run", "-a sh -c """ & script & """") With {.UseShellExecute = False, .WorkingDirectory = dir})
        Try
            Assert.True(run.WaitForExit(40000))
            ' 0 means DPMK closed on its own after the message was answered; a hang would end with
            ' timeout's own exit code instead.
            Assert.Equal(0, run.ExitCode)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ContextMenuFollowsTheProcessAndOpensOnlyOnAFocusedRow()
        WithChild("/bin/sleep", "60", Sub(form, p, row)
                                          ' Showing and closing the menu is enough to refresh its
                                          ' items from the focused process, as the asserts after
                                          ' each call show.
                                          Dim open = Sub()
                                                         form.ctxProcessMenu.Show(form.lstProcess, Point.Empty)
                                                         form.ctxProcessMenu.Close()
                                                     End Sub
                                          open()
                                          ' The debug item offers Suspend for a running process
                                          ' and Resume for a stopped one, and the check mark sits
                                          ' on the process's current priority.
                                          Assert.Equal("Suspend (&S)", form.mnuDebugProcess.Text)
                                          Assert.True(form.mnuNormalPriority.Checked AndAlso Not form.mnuIdlePriority.Checked)
                                          Assert.True(form.mnuDebugProcess.Enabled AndAlso form.mnuChangePriority.Enabled AndAlso form.mnuOpenPath.Enabled)
                                          Assert.True(Suspend(p.Id))
                                          open()
                                          Assert.Equal("Resume (&R)", form.mnuDebugProcess.Text)
                                          Assert.True([Resume](p.Id))
                                          p.Kill()
                                          p.WaitForExit()
                                          open()
                                          ' Once the process is gone, the three items that act on
                                          ' it are disabled; with no rows in the list, the menu
                                          ' does not open at all.
                                          Assert.Equal({False, False, False}, {form.mnuDebugProcess.Enabled, form.mnuChangePriority.Enabled, form.mnuOpenPath.Enabled})
                                          form.lstProcess.Items.Clear()
                                          form.ctxProcessMenu.Show(form.lstProcess, Point.Empty)
                                          Assert.False(form.ctxProcessMenu.Visible)
                                      End Sub)
    End Sub

    <Fact>
    Public Sub OpenPathRunsExplorerSelectingTheExecutable()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' A fake explorer script is put first on PATH; it writes its arguments to the file args,
        ' which shows the exact command line that Open Path uses.
        File.WriteAllText(Path.Combine(dir, "explorer"), "#!/bin/sh" & vbLf & "echo ""$@"" > """ & dir & "/args""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(dir, "explorer")).WaitForExit()
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", dir & ":" & searchPath)
        Try
            WithChild("/bin/sleep", "60", Sub(form, p, row)
                                              form.mnuOpenPath.PerformClick()
                                              Assert.True(SpinWait.SpinUntil(Function() File.Exists(dir & "/args"), 5000))
                                              ' The redirect creates args before echo writes to
                                              ' it, so a short pause lets the text arrive before
                                              ' it is read.
                                              Thread.Sleep(200)
                                              ' Explorer gets a single argument: /select, joined
                                              ' to the image path without a space.
                                              Assert.Equal("/select,/usr/bin/sleep" & vbLf, File.ReadAllText(dir & "/args"))
                                          End Sub)
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub TerminateAsksThenEndsTheProcessOrGivesTheErrorCode()
        WithChild("/bin/sleep", "60", Sub(form, p, row)
                                          ' Answering no leaves the process running; answering yes
                                          ' ends it, removes its row and puts the PID in the
                                          ' status text.
                                          Assert.True(Answer(Of AskBox)(Sub(box) box.btnClose.PerformClick(), AddressOf form.mnuTerminate.PerformClick))
                                          Assert.False(p.HasExited)
                                          Assert.True(Answer(Of AskBox)(Sub(box) box.btnYes.PerformClick(), AddressOf form.mnuTerminate.PerformClick))
                                          Assert.True(p.WaitForExit(5000))
                                          Assert.Null(RowOf(form, p.Id))
                                          Assert.EndsWith("(" & p.Id & ") - Process terminated successfully.", form.sbLastAction.Text)
                                      End Sub)
        WithChild("/bin/sleep", "60", Sub(form, p, row)
                                          p.Kill()
                                          p.WaitForExit()
                                          ' For a process that is already gone, the status text
                                          ' shows the error code, 87 here.
                                          Assert.True(Answer(Of AskBox)(Sub(box) box.btnYes.PerformClick(), AddressOf form.mnuTerminate.PerformClick))
                                          Assert.EndsWith("Unable to terminate process. (Error Code: 87)", form.sbLastAction.Text)
                                      End Sub)
    End Sub

    <Fact>
    Public Sub TerminateTreeEndsTheProcessAndItsChildrenAndReloads()
        WithChild("/bin/sh", "-c ""exec >/dev/null; sleep 60 & sleep 60 & while :; do wait; done""", Sub(form, p, row)
                                                                                   Assert.True(SpinWait.SpinUntil(Function() GetChildProcesses(p.Id).Length = 2, 5000))
                                                                                   Dim children As AdvProcessInfo() = GetChildProcesses(p.Id)
                                                                                   ' The list is sorted by PID first, so the terminate
                                                                                   ' and the reload after it run with a sorter in
                                                                                   ' place.
                                                                                   ClickColumn(form, 1)
                                                                                   Assert.True(Answer(Of AskBox)(Sub(box) box.btnYes.PerformClick(), AddressOf form.mnuTerminateTree.PerformClick))
                                                                                   ' The status reports success; then the shell and
                                                                                   ' both sleeps must end, and the reloaded list must
                                                                                   ' drop the shell's row.
                                                                                   Assert.EndsWith("Process tree terminated successfully.", form.sbLastAction.Text)
                                                                                   Assert.True(p.WaitForExit(5000))
                                                                                   Assert.True(SpinWait.SpinUntil(Function() Array.TrueForAll(children, Function(c) GetProcess(c.Id).Id = 0), 5000))
                                                                                   Assert.Null(RowOf(form, p.Id))
                                                                               End Sub)
    End Sub

    <Fact>
    Public Sub SuspendHaltsAndResumeRunsTheProcess()
        WithChild("/bin/sleep", "60", Sub(form, p, row)
                                          ' The same menu item suspends and then resumes; which
                                          ' one it does depends on the process's state.
                                          form.mnuDebugProcess.PerformClick()
                                          Assert.True("tT".Contains(State(p.Id)))
                                          Assert.EndsWith("Process suspended successfully.", form.sbLastAction.Text)
                                          form.mnuDebugProcess.PerformClick()
                                          Assert.EndsWith("Process resumed successfully.", form.sbLastAction.Text)
                                          Assert.True(SpinWait.SpinUntil(Function() State(p.Id) = "S"c, 5000))
                                      End Sub)
    End Sub

    <Fact>
    Public Sub PriorityAsksAndSetsEachLevelButNotTheCurrentOne()
        WithChild("/bin/sleep", "60", Sub(form, p, row)
                                          ' Normal is the current level, so its item does nothing
                                          ' and no AskBox opens; Answer returns False.
                                          Assert.False(Answer(Of AskBox)(Sub(box) box.btnYes.PerformClick(), AddressOf form.mnuNormalPriority.PerformClick))
                                          ' Normal comes last, when the level is no longer Normal,
                                          ' so it asks again and puts the process back; each
                                          ' item's Tag holds the priority value that the process
                                          ' must then report.
                                          For Each item As ToolStripMenuItem In {form.mnuHighPriority, form.mnuRealtimePriority, form.mnuAboveNormalPriority, form.mnuBelowNormalPriority, form.mnuIdlePriority, form.mnuNormalPriority}
                                              Assert.True(Answer(Of AskBox)(Sub(box) box.btnYes.PerformClick(), AddressOf item.PerformClick))
                                              Assert.EndsWith("Process's priority was changed successfully.", form.sbLastAction.Text)
                                              Assert.Equal(CInt(item.Tag), GetProcess(p.Id).PriorityInfo.Value)
                                          Next
                                      End Sub)
    End Sub

    <Fact>
    Public Sub AboutAndF2ShowTheAboutDialog()
        Dim form As New DPMKMain
        form.Show()
        Dim close = Sub(about As DPMKAbout)
                        ' The version text comes from Application.ProductVersion, 1.0.0 here.
                        Assert.Equal("Version 1.0.0", about.lblVersion.Text)
                        about.btnOK.PerformClick()
                    End Sub
        Assert.True(Answer(Of DPMKAbout)(close, AddressOf form.About.PerformClick))
        ' A message carrying Keys.F2, aimed at the list's handle, goes through PreProcessMessage,
        ' the path a real key press takes before the control sees it, and opens the About dialog
        ' as the menu item does.
        Dim f2 As Message = Message.Create(form.lstProcess.Handle, &H100, New IntPtr(Keys.F2), IntPtr.Zero)
        Assert.True(Answer(Of DPMKAbout)(close, Sub() form.lstProcess.PreProcessMessage(f2)))
        form.Dispose()
    End Sub
End Class
