' Lists running processes in a sortable ListView and offers context-menu actions on the focused
' row: open its executable in Explorer, suspend or resume it, change its priority, and terminate
' it or its whole tree. Process data comes from the AdvProcess library. The load handler fills the
' list, and the priority, suspend and terminate handlers pass the PID text of column 1 back to the
' library. The column order set by AddColumns must match the subitem order written by
' ProcessesToListView, because the handlers read indexes 1 (PID) and 5 (Executable Path) by
' position. The context menu's Opening handler cancels when no row is focused and sets each item's
' text, enabled state and check marks, and the click handlers rely on that; every outcome is
' reported in the status bar through LastActionMessage.
Imports AdvProcess.AdvProcess
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.ComponentModel

Public Class DPMKMain
    ''' <summary>
    ''' The library DLL must sit beside the executable before any call into it; if it is missing,
    ''' End halts the whole process, so the form never appears.
    ''' </summary>
    Private Sub AppInitialize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If FileExists(Application.StartupPath & "\AdvProcess.dll") = False Then
            MsgBox("Unable to initialize application." & vbNewLine & "'AdvProcess.dll' file not found.", MsgBoxStyle.Critical, "Dedicated Process Management Kit")
            End
        End If

        AddColumns()

        ProcessesToListView(lstProcess)
    End Sub

    Private Sub AppResize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' Keeps fixed margins of 38 and 99 pixels, so an 800x600 form gives a 762x501 list.
        lstProcess.Width = Me.Width - 38
        lstProcess.Height = Me.Height - 99
    End Sub

    Private Sub ProcessesToListView(ByVal ListView As QListView)

        ' Layout is suspended while the list is cleared and refilled, so it is not recalculated
        ' for every added row; it resumes after the loop.
        ListView.SuspendLayout()
        ListView.Items.Clear()

        Dim item As ListViewItem
        Dim info As AdvProcess.AdvProcess.AdvProcessInfo
        Dim description As String


        For Each info In AdvProcess.AdvProcess.GetProcesses()
            ' A process that ended after the snapshot comes back with no details and is left out.
            If info.Name Is Nothing Then Continue For
            ' Subitems are added in the exact column order from AddColumns: PID, Platform, Memory
            ' Usage, Description, Executable Path, Command Line.
            item = ListView.Items.Add(info.Name)
            description = info.Name
            item.SubItems.Add(info.Id)
            item.SubItems.Add(info.Platform.ToString())
            ' Private usage in bytes is divided by 1024 and shown with no decimals, so 5,242,880
            ' bytes becomes "5,120 KB", with digit grouping taken from the regional settings.
            item.SubItems.Add(FormatNumber(info.MemoryInfo.PrivateUsage / 1024, 0) & " KB")
            ' The description falls back to the process name when the file has no description; the
            ' same variable is then reset to "N/A" for each of the two path columns.
            If Not info.FileInfo Is Nothing AndAlso Not info.FileInfo.FileDescription Is Nothing Then description = info.FileInfo.FileDescription
            item.SubItems.Add(description)
            description = "N/A"
            ' Rows showing "N/A" here fail the FileExists check in OpenImagePath, so opening their
            ' path does nothing.
            If Not info.UnicodeStringInfo Is Nothing AndAlso Not info.UnicodeStringInfo.ImagePath Is Nothing Then description = info.UnicodeStringInfo.ImagePath
            item.SubItems.Add(description)
            description = "N/A"
            If Not info.UnicodeStringInfo Is Nothing AndAlso Not info.UnicodeStringInfo.CommandLine Is Nothing Then description = info.UnicodeStringInfo.CommandLine
            item.SubItems.Add(description)
        Next

        ListView.ResumeLayout()
    End Sub


    ''' <summary>
    ''' Each Tag holds "Kind:digit": the kind picks string or numeric sorting, and the digit is the
    ''' next sort order, which SortListViewItem reads and flips on every header click.
    ''' </summary>
    Private Sub AddColumns()
        With lstProcess.Columns
            Dim ColumnHeaderTemp As ColumnHeader

            ColumnHeaderTemp = .Add("ImageName", "Image Name", 200)
            ColumnHeaderTemp.Name = "ImageName"
            ColumnHeaderTemp.Tag = "String:0"

            ' No width is given, so this column gets the default width.
            ColumnHeaderTemp = .Add("PID", "PID")
            ColumnHeaderTemp.Name = "PID"
            ColumnHeaderTemp.Tag = "Number:0"


            ColumnHeaderTemp = .Add("Platform", "Platform", 65)
            ColumnHeaderTemp.Name = "Platform"
            ColumnHeaderTemp.Tag = "String:0"

            ColumnHeaderTemp = .Add("MemoryUsage", "Memory Usage", 110)
            ColumnHeaderTemp.Name = "MemoryUsage"
            ColumnHeaderTemp.Tag = "Number:0"

            ColumnHeaderTemp = .Add("Description", "Description", 250)
            ColumnHeaderTemp.Name = "Description"
            ColumnHeaderTemp.Tag = "String:0"

            ColumnHeaderTemp = .Add("ImagePath", "Executable Path", 700)
            ColumnHeaderTemp.Name = "ImagePath"
            ColumnHeaderTemp.Tag = "String:0"

            ColumnHeaderTemp = .Add("CommandLine", "Command Line", 1000)
            ColumnHeaderTemp.Name = "CommandLine"
            ColumnHeaderTemp.Tag = "String:0"

        End With
    End Sub

    ''' <summary>
    ''' Sets Checked on every drop-down entry of a menu item, assigning only where the value
    ''' differs; it clears the priority ticks before the current priority is checked.
    ''' </summary>
    Private Sub setCheckStateAllSubItems(ByVal MenuItem As ToolStripMenuItem, ByVal State As Boolean)
        If MenuItem.HasDropDownItems Then
            For Each subitem In MenuItem.DropDownItems()
                If subitem.Checked <> State Then subitem.Checked = State
            Next
        End If
    End Sub

    Private Sub LastActionMessage(ByVal Message As String)
        ' Now is turned into text through the current culture, so the bracketed timestamp follows
        ' the regional date and time format.
        sbLastAction.Text = "[" & Now() & "] " & Message
    End Sub
    Private Sub OpenImagePath(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenPath.Click
        If Not lstProcess.FocusedItem Is Nothing Then
            ' Reads the Executable Path column (index 5); explorer's /select switch opens the
            ' containing folder with the file highlighted, and the quotes keep paths with spaces
            ' intact.
            If FileExists(lstProcess.FocusedItem.SubItems(5).Text) Then Shell("explorer /select,""" & lstProcess.FocusedItem.SubItems(5).Text & """", AppWinStyle.NormalFocus)
        End If
    End Sub
    Private Sub TerminateProcess(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTerminate.Click
        If Not lstProcess.FocusedItem Is Nothing Then
            ' Initial focus is on the No button, and only a Yes result from Show goes on to
            ' terminate.
            Dim confirmBox As New AskBox
            confirmBox.Icon = My.Resources.Ask
            confirmBox.Title = "Terminate an Active Process"
            confirmBox.TitleText = "Are you sure?"
            confirmBox.DescriptionText = "Warning!" & vbNewLine & _
            "  If you terminate an active process by force, all datas are not saved and will lose." & vbNewLine & _
            "  And also, terminating system processes can cause critical system errors." & vbNewLine & vbNewLine & _
            "  Are you sure to terminate '" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") process?"
            confirmBox.ButtonText = "Terminate (&T)"
            confirmBox.ButtonSubText = "I can handle the risks from terminating processes"
            confirmBox.CloseButtonText = "No (&N)"
            confirmBox.FocusedButton = AskBox.FocusedButtonState.CloseButton

            If confirmBox.Show(-1, -1) = AskBox.AskBoxState.Yes Then
                ' The PID text is converted to UInteger. On success the message is built before
                ' Remove, because afterwards FocusedItem no longer points at this row; on failure
                ' Err.LastDllError supplies the last error code recorded by a DLL call.
                If AdvProcess.AdvProcess.Terminate(CType(lstProcess.FocusedItem.SubItems(1).Text, UInteger), 0UI) Then
                    LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Process terminated successfully.")
                    lstProcess.FocusedItem.Remove()
                Else
                    LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Unable to terminate process. (Error Code: " & Err.LastDllError & ")")

                End If
            End If
        End If
    End Sub

    Private Sub ToggleDebugStateProcess(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDebugProcess.Click
        ' There is no FocusedItem check here because the Opening handler cancels the menu when
        ' nothing is focused. The state is re-read by PID: Debugged leads to Resume and
        ' NotDebugged to Suspend, matching the menu text set when the menu opened.
        Dim info As AdvProcess.AdvProcess.AdvProcessInfo = AdvProcess.AdvProcess.GetProcess(lstProcess.FocusedItem.SubItems(1).Text)
        If info.IsDebugged = AdvProcess.AdvProcess.DebuggedState.Debugged Then
            If info.Resume Then
                LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Process resumed successfully.")
            Else
                LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Unable to resume selected process. (Error Code: " & Err.LastDllError & ")")

            End If
        ElseIf info.IsDebugged = AdvProcess.AdvProcess.DebuggedState.NotDebugged Then
            If info.Suspend Then
                LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Process suspended successfully.")
            Else
                LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Unable to suspend selected process. (Error Code: " & Err.LastDllError & ")")

            End If
        Else
            ' Reached for Unknown and any other state; the Opening handler already
            ' disables the item for Unknown.
            LastActionMessage("Invalid Operation")
        End If
    End Sub

    Private Sub TerminateProcessTree(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTerminateTree.Click
        If Not lstProcess.FocusedItem Is Nothing Then
            ' Same confirmation pattern as single termination, with the No button focused first.
            Dim confirmBox As New AskBox
            confirmBox.Icon = My.Resources.Ask
            confirmBox.Title = "Terminate an Active Process's Tree"
            confirmBox.TitleText = "Are you sure?"
            confirmBox.DescriptionText = "Warning!" & vbNewLine & _
            "  If any active process has connection with this process tree, " & vbNewLine & _
            "  all connected processes will be terminated and datas are not saved and will lose!" & vbNewLine & _
            "  And also, terminating system processes can cause critical system errors." & vbNewLine & vbNewLine & _
            "  Are you sure to terminate '" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") process's tree?"
            confirmBox.ButtonText = "Terminate Tree (&T)"
            confirmBox.ButtonSubText = "I can handle the risks from terminating processes"
            confirmBox.CloseButtonText = "No (&N)"
            confirmBox.FocusedButton = AskBox.FocusedButtonState.CloseButton

            If confirmBox.Show(-1, -1) = AskBox.AskBoxState.Yes Then
                Dim cnt As Integer
                ' TerminateTree returns how many processes in the tree it failed to end, so 0
                ' means success and any other count is reported with the error code.
                cnt = AdvProcess.AdvProcess.TerminateTree(lstProcess.FocusedItem.SubItems(1).Text, 0)
                If cnt = 0 Then
                    LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Process tree terminated successfully.")
                Else
                    LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Unable to terminate process tree. (Error Code: " & Err.LastDllError & ", " & cnt & " processes are not terminated.)")
                End If
                ' The whole list is reloaded after either outcome because an unknown number of
                ' rows may be gone; the status message is written first, since clearing the items
                ' drops the focused row.
                ProcessesToListView(lstProcess)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs each time the menu opens; cancelling with no focused row keeps every click handler from
    ''' running without a selection.
    ''' </summary>
    Private Sub ProcessContextSubMenuState(ByVal sender As Object, ByVal e As CancelEventArgs) Handles ctxProcessMenu.Opening
        If lstProcess.FocusedItem Is Nothing Then
            e.Cancel = True
            Exit Sub
        End If

        ' Fresh details are fetched for the focused PID so that labels and check marks reflect the
        ' process now, not the snapshot in the row.
        Dim info As AdvProcess.AdvProcess.AdvProcessInfo = AdvProcess.AdvProcess.GetProcess(lstProcess.FocusedItem.SubItems(1).Text)

        ' All three items are re-enabled first because an earlier opening may have disabled them;
        ' the checks below disable them again only for this process.
        If mnuOpenPath.Enabled = False Then mnuOpenPath.Enabled = True
        If mnuDebugProcess.Enabled = False Then mnuDebugProcess.Enabled = True
        If mnuChangePriority.Enabled = False Then mnuChangePriority.Enabled = True

        setCheckStateAllSubItems(mnuChangePriority, False)

        ' Debugged gives a Resume label and NotDebugged a Suspend label; Unknown keeps the Suspend
        ' label but disables the item.
        Select Case info.IsDebugged
            Case AdvProcess.AdvProcess.DebuggedState.Debugged
                mnuDebugProcess.Text = "Resume (&R)"
            Case AdvProcess.AdvProcess.DebuggedState.NotDebugged
                mnuDebugProcess.Text = "Suspend (&S)"
            Case AdvProcess.AdvProcess.DebuggedState.Unknown
                mnuDebugProcess.Enabled = False
                mnuDebugProcess.Text = "Suspend (&S)"
        End Select

        ' A missing priority, or one of class Unknown, disables the whole priority submenu instead
        ' of leaving every entry unchecked.
        If Not info.PriorityInfo Is Nothing Then
            Select Case info.PriorityInfo.Value
                Case AdvProcess.AdvProcess.ProcessPriorityClass.Realtime
                    mnuRealtimePriority.Checked = True
                Case AdvProcess.AdvProcess.ProcessPriorityClass.High
                    mnuHighPriority.Checked = True
                Case AdvProcess.AdvProcess.ProcessPriorityClass.AboveNormal
                    mnuAboveNormalPriority.Checked = True
                Case AdvProcess.AdvProcess.ProcessPriorityClass.Normal
                    mnuNormalPriority.Checked = True
                Case AdvProcess.AdvProcess.ProcessPriorityClass.BelowNormal
                    mnuBelowNormalPriority.Checked = True
                Case AdvProcess.AdvProcess.ProcessPriorityClass.Idle
                    mnuIdlePriority.Checked = True
                Case AdvProcess.AdvProcess.ProcessPriorityClass.Unknown
                    mnuChangePriority.Enabled = False
            End Select
        Else
            mnuChangePriority.Enabled = False
        End If

        ' Open path is disabled when either string is missing, even though only the image path is
        ' used to open the folder.
        If info.UnicodeStringInfo Is Nothing OrElse info.UnicodeStringInfo.CommandLine Is Nothing OrElse info.UnicodeStringInfo.ImagePath Is Nothing Then
            mnuOpenPath.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Shared by all six priority items; each item's Tag holds its target priority class, compared
    ''' late-bound with the current value, so choosing the current priority again does nothing and
    ''' shows no prompt.
    ''' </summary>
    Private Sub ChangePriority(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRealtimePriority.Click, mnuHighPriority.Click, mnuAboveNormalPriority.Click, mnuNormalPriority.Click, mnuIdlePriority.Click, mnuBelowNormalPriority.Click
        If Not lstProcess.FocusedItem Is Nothing Then
            Dim info As New AdvProcess.AdvProcess.AdvProcessInfo(lstProcess.FocusedItem.SubItems(1).Text)
            If Not info.PriorityInfo Is Nothing AndAlso info.PriorityInfo.Value <> sender.Tag Then
                Dim confirmBox As New AskBox
                confirmBox.Icon = My.Resources.Ask
                confirmBox.Title = "Changing an Process's Priority"
                confirmBox.TitleText = "Are you sure?"
                confirmBox.DescriptionText = "Warning!" & vbNewLine & _
                "  Changing ""specific"" process's priority will cause system's unstable." & vbNewLine & _
                "  Are you sure to change '" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") process's prority?"

                confirmBox.ButtonText = "Change (&T)"
                confirmBox.ButtonSubText = "I can handle the risks from changing process's priority"
                confirmBox.CloseButtonText = "No (&N)"
                confirmBox.FocusedButton = AskBox.FocusedButtonState.CloseButton

                If confirmBox.Show(-1, -1) = AskBox.AskBoxState.Yes Then
                    ' The same Tag value is passed to SetPriority; a False result is reported with
                    ' the last DLL error code.
                    If info.SetPriority(sender.Tag) Then
                        LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Process's priority was changed successfully.")
                    Else
                        LastActionMessage("'" & lstProcess.FocusedItem.Text & "' (" & lstProcess.FocusedItem.SubItems(1).Text & ") - Unable to change process's priority. (Error Code: " & Err.LastDllError & ")")
                    End If
                End If
            End If
            info = Nothing
        End If
    End Sub

    Private Sub SortListViewItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lstProcess.ColumnClick
        ' Clicks with index -1 are ignored.
        If e.Column <> -1 Then
            Dim sort As Byte
            ' Mid takes exactly one character after the colon and converts it implicitly to Byte,
            ' so the Tag must end in a single digit, as the Like "#" patterns below require.
            sort = Mid(CType(lstProcess.Columns(e.Column).Tag, String), InStr(CType(lstProcess.Columns(e.Column).Tag, String), ":") + 1, 1)
            If lstProcess.Columns(e.Column).Tag Like "String:#" Then
                lstProcess.ListViewItemSorter = New SortListViewItem(e.Column, sort, False)
                ' IIf turns a nonzero digit into 0 and zero into 1, so "String:0" sorts with order
                ' 0 and becomes "String:1", and the next click sorts with 1 and restores
                ' "String:0".
                lstProcess.Columns(e.Column).Tag = "String:" & IIf(sort, 0, 1)
            ElseIf lstProcess.Columns(e.Column).Tag Like "Number:#" Then
                ' Number columns get a numeric sorter built with Ascending order, while their tag
                ' digit is flipped the same way.
                lstProcess.ListViewItemSorter = New SortListViewItem(e.Column, DPMK.SortListViewItem.SortOrder.Ascending, True)
                lstProcess.Columns(e.Column).Tag = "Number:" & IIf(sort, 0, 1)
            End If
        End If
    End Sub

    Private Sub AppExit(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitProgram.Click
        End
    End Sub

    Private Sub AppInfo(ByVal sender As Object, ByVal e As System.EventArgs) Handles About.Click
        ' Shows the form's default instance modally and blocks this window until it closes.
        DPMKAbout.ShowDialog()
    End Sub

End Class
