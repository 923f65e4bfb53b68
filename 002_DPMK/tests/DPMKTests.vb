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
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv As String()) As Integer
    End Function

    ''' <summary>
    ''' AppInitialize looks for AdvProcess.dll in Application.StartupPath, which Mono takes from
    ''' argv[0]: the test host's is pointed at DPMK.exe, as if DPMK had been started.
    ''' </summary>
    Shared Sub New()
        mono_runtime_set_main_args(1, {GetType(DPMKMain).Assembly.Location})
    End Sub

    ''' <summary>
    ''' Shows DPMKMain with a started program running, focuses the program's row, runs Test and
    ''' ends the program, its children and the window.
    ''' </summary>
    Private Shared Sub WithChild(ByVal Path As String, ByVal Args As String, ByVal Test As Action(Of DPMKMain, Process, ListViewItem))
        Dim p As Process = Process.Start(Path, Args)
        Dim form As New DPMKMain
        Try
            Assert.True(SpinWait.SpinUntil(Function() File.ReadAllText("/proc/" & p.Id & "/cmdline").StartsWith(Path), 5000))
            form.Show()
            Application.DoEvents()
            Dim row As ListViewItem = RowOf(form, p.Id)
            form.lstProcess.FocusedItem = row
            Test(form, p, row)
        Finally
            TerminateTree(p.Id)
            p.WaitForExit(5000)
            form.Dispose()
        End Try
    End Sub

    Private Shared Function RowOf(ByVal Form As DPMKMain, ByVal Id As Integer) As ListViewItem
        For Each row As ListViewItem In Form.lstProcess.Items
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
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       If TypeOf open Is T Then
                                           seen = True
                                           timer.Stop()
                                           Respond(CType(open, T))
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Action()
        timer.Dispose()
        Return seen
    End Function

    Private Shared Function State(ByVal Id As Integer) As Char
        Dim stat As String = File.ReadAllText("/proc/" & Id & "/stat")
        Return stat(stat.LastIndexOf(")"c) + 2)
    End Function

    <Fact>
    Public Sub ColumnClickSortsTextBothWaysAndNumbersByValue()
        Dim form As New DPMKMain
        form.Show()
        Dim click = Sub(index As Integer) GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.lstProcess, {New ColumnClickEventArgs(index)})
        Dim column = Function(index As Integer, value As Func(Of String, Object)) form.lstProcess.Items.Cast(Of ListViewItem).Select(Function(row) value(row.SubItems(index).Text)).ToList()
        Dim text As List(Of Object) = column(0, Function(s) s)
        click(0)
        Assert.Equal(text.OrderBy(Function(s) s, StringComparer.CurrentCulture), column(0, Function(s) s))
        click(0)
        Assert.Equal(text.OrderByDescending(Function(s) s, StringComparer.CurrentCulture), column(0, Function(s) s))
        click(3)
        Dim memory As List(Of Object) = column(3, Function(s) CLng(s.Replace(",", "").Replace(" KB", "")))
        Assert.Equal(memory.OrderBy(Function(n) n), memory)
        click(1)
        click(1)
        Dim pids As List(Of Object) = column(1, Function(s) CLng(s))
        Assert.Equal(pids.OrderBy(Function(n) n), pids)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AskBoxSaysYesOnlyForItsYesButton()
        Dim show = Function(respond As Action(Of AskBox))
                       Dim box As New AskBox With {.FocusedButton = AskBox.FocusedButtonState.CloseButton}
                       Dim result As AskBox.AskBoxState
                       Assert.True(Answer(Of AskBox)(respond, Sub() result = box.Show(-1, -1)))
                       Return result
                   End Function
        Assert.Equal(AskBox.AskBoxState.Yes, show(Sub(box) box.btnYes.PerformClick()))
        Assert.Equal(AskBox.AskBoxState.No, show(Sub(box) box.btnClose.PerformClick()))
        Assert.Equal(AskBox.AskBoxState.No, show(Sub(box) box.Close()))
    End Sub
End Class
