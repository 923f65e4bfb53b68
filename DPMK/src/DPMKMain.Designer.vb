<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DPMKMain
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DPMKMain))
        Me.ctxProcessMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpenPath = New System.Windows.Forms.ToolStripMenuItem()
        Me.Separator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTerminate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTerminateTree = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDebugProcess = New System.Windows.Forms.ToolStripMenuItem()
        Me.Separator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuChangePriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRealtimePriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHighPriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAboveNormalPriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNormalPriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBelowNormalPriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIdlePriority = New System.Windows.Forms.ToolStripMenuItem()
        Me.ssStateBar = New System.Windows.Forms.StatusStrip()
        Me.sbLastAction = New System.Windows.Forms.ToolStripStatusLabel()
        Me.FileFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileFToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitProgram = New System.Windows.Forms.ToolStripMenuItem()
        Me.About = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.lstProcess = New DPMK.QListView()
        Me.ctxProcessMenu.SuspendLayout()
        Me.ssStateBar.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'ctxProcessMenu
        '
        Me.ctxProcessMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenPath, Me.Separator3, Me.mnuTerminate, Me.mnuTerminateTree, Me.mnuDebugProcess, Me.Separator1, Me.mnuChangePriority})
        Me.ctxProcessMenu.Name = "ContextMenuStrip1"
        Me.ctxProcessMenu.Size = New System.Drawing.Size(172, 126)
        '
        'mnuOpenPath
        '
        Me.mnuOpenPath.Name = "mnuOpenPath"
        Me.mnuOpenPath.Size = New System.Drawing.Size(171, 22)
        Me.mnuOpenPath.Text = "Open Path (&O)"
        '
        'Separator3
        '
        Me.Separator3.Name = "Separator3"
        Me.Separator3.Size = New System.Drawing.Size(168, 6)
        '
        'mnuTerminate
        '
        Me.mnuTerminate.Name = "mnuTerminate"
        Me.mnuTerminate.Size = New System.Drawing.Size(171, 22)
        Me.mnuTerminate.Text = "Terminate (&T)"
        '
        'mnuTerminateTree
        '
        Me.mnuTerminateTree.Name = "mnuTerminateTree"
        Me.mnuTerminateTree.Size = New System.Drawing.Size(171, 22)
        Me.mnuTerminateTree.Text = "Terminate Tree (&E)"
        '
        'mnuDebugProcess
        '
        Me.mnuDebugProcess.Name = "mnuDebugProcess"
        Me.mnuDebugProcess.Size = New System.Drawing.Size(171, 22)
        Me.mnuDebugProcess.Text = "Suspend (&S)"
        '
        'Separator1
        '
        Me.Separator1.Name = "Separator1"
        Me.Separator1.Size = New System.Drawing.Size(168, 6)
        '
        'mnuChangePriority
        '
        Me.mnuChangePriority.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRealtimePriority, Me.mnuHighPriority, Me.mnuAboveNormalPriority, Me.mnuNormalPriority, Me.mnuBelowNormalPriority, Me.mnuIdlePriority})
        Me.mnuChangePriority.Name = "mnuChangePriority"
        Me.mnuChangePriority.Size = New System.Drawing.Size(171, 22)
        Me.mnuChangePriority.Text = "Priority (&P)"
        '
        'mnuRealtimePriority
        '
        Me.mnuRealtimePriority.Name = "mnuRealtimePriority"
        Me.mnuRealtimePriority.Size = New System.Drawing.Size(172, 22)
        Me.mnuRealtimePriority.Tag = "256"
        Me.mnuRealtimePriority.Text = "Realtime (&R)"
        '
        'mnuHighPriority
        '
        Me.mnuHighPriority.Name = "mnuHighPriority"
        Me.mnuHighPriority.Size = New System.Drawing.Size(172, 22)
        Me.mnuHighPriority.Tag = "128"
        Me.mnuHighPriority.Text = "High (&H)"
        '
        'mnuAboveNormalPriority
        '
        Me.mnuAboveNormalPriority.Name = "mnuAboveNormalPriority"
        Me.mnuAboveNormalPriority.Size = New System.Drawing.Size(172, 22)
        Me.mnuAboveNormalPriority.Tag = "32768"
        Me.mnuAboveNormalPriority.Text = "Above Normal (&A)"
        '
        'mnuNormalPriority
        '
        Me.mnuNormalPriority.Name = "mnuNormalPriority"
        Me.mnuNormalPriority.Size = New System.Drawing.Size(172, 22)
        Me.mnuNormalPriority.Tag = "32"
        Me.mnuNormalPriority.Text = "Normal (&N)"
        '
        'mnuBelowNormalPriority
        '
        Me.mnuBelowNormalPriority.Name = "mnuBelowNormalPriority"
        Me.mnuBelowNormalPriority.Size = New System.Drawing.Size(172, 22)
        Me.mnuBelowNormalPriority.Tag = "16384"
        Me.mnuBelowNormalPriority.Text = "Below Normal (&B)"
        '
        'mnuIdlePriority
        '
        Me.mnuIdlePriority.Name = "mnuIdlePriority"
        Me.mnuIdlePriority.Size = New System.Drawing.Size(172, 22)
        Me.mnuIdlePriority.Tag = "64"
        Me.mnuIdlePriority.Text = "Idle (&I)"
        '
        'ssStateBar
        '
        Me.ssStateBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbLastAction})
        Me.ssStateBar.Location = New System.Drawing.Point(0, 440)
        Me.ssStateBar.Name = "ssStateBar"
        Me.ssStateBar.Size = New System.Drawing.Size(784, 22)
        Me.ssStateBar.TabIndex = 4
        Me.ssStateBar.Text = "StatusStrip1"
        '
        'sbLastAction
        '
        Me.sbLastAction.Name = "sbLastAction"
        Me.sbLastAction.Size = New System.Drawing.Size(0, 17)
        '
        'FileFToolStripMenuItem
        '
        Me.FileFToolStripMenuItem.Name = "FileFToolStripMenuItem"
        Me.FileFToolStripMenuItem.Size = New System.Drawing.Size(55, 20)
        Me.FileFToolStripMenuItem.Text = "File (&F)"
        '
        'AboutAToolStripMenuItem
        '
        Me.AboutAToolStripMenuItem.Name = "AboutAToolStripMenuItem"
        Me.AboutAToolStripMenuItem.Size = New System.Drawing.Size(72, 20)
        Me.AboutAToolStripMenuItem.Text = "About (&A)"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ExitToolStripMenuItem.Text = "Exit (&X)"
        '
        'FileFToolStripMenuItem1
        '
        Me.FileFToolStripMenuItem1.Name = "FileFToolStripMenuItem1"
        Me.FileFToolStripMenuItem1.Size = New System.Drawing.Size(55, 20)
        Me.FileFToolStripMenuItem1.Text = "File (&F)"
        '
        'ExitXToolStripMenuItem
        '
        Me.ExitXToolStripMenuItem.Name = "ExitXToolStripMenuItem"
        Me.ExitXToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ExitXToolStripMenuItem.Text = "Exit (&X)"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(72, 20)
        Me.AboutToolStripMenuItem.Text = "About (&A)"
        '
        'mnuMain
        '
        ' F2 is set before About joins the menu, where Mono registers an item's shortcut keys.
        Me.About.ShortcutKeys = System.Windows.Forms.Keys.F2
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.About})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(784, 24)
        Me.mnuMain.TabIndex = 5
        Me.mnuMain.Text = "MenuStrip1"
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitProgram})
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Size = New System.Drawing.Size(55, 20)
        Me.FileMenu.Text = "File (&F)"
        '
        'ExitProgram
        '
        Me.ExitProgram.Name = "ExitProgram"
        Me.ExitProgram.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.ExitProgram.Size = New System.Drawing.Size(155, 22)
        Me.ExitProgram.Text = "Exit (&X)"
        '
        'About
        '
        Me.About.Name = "About"
        Me.About.Size = New System.Drawing.Size(98, 20)
        Me.About.Text = "About (&A / F2)"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(184, 22)
        Me.ToolStripMenuItem1.Text = "ToolStripMenuItem1"
        '
        'lstProcess
        '
        Me.lstProcess.ContextMenuStrip = Me.ctxProcessMenu
        Me.lstProcess.Font = New System.Drawing.Font("맑은 고딕", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lstProcess.FullRowSelect = True
        Me.lstProcess.Location = New System.Drawing.Point(11, 28)
        Me.lstProcess.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lstProcess.Name = "lstProcess"
        Me.lstProcess.Size = New System.Drawing.Size(761, 401)
        Me.lstProcess.TabIndex = 3
        Me.lstProcess.UseCompatibleStateImageBehavior = False
        Me.lstProcess.View = System.Windows.Forms.View.Details
        '
        'DPMKMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 462)
        Me.Controls.Add(Me.ssStateBar)
        Me.Controls.Add(Me.mnuMain)
        Me.Controls.Add(Me.lstProcess)
        Me.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimumSize = New System.Drawing.Size(800, 500)
        Me.Name = "DPMKMain"
        Me.Text = "Dedicated Process Management Kit"
        Me.ctxProcessMenu.ResumeLayout(False)
        Me.ssStateBar.ResumeLayout(False)
        Me.ssStateBar.PerformLayout()
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstProcess As QListView
    Friend WithEvents ctxProcessMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuTerminate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTerminateTree As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Separator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuChangePriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRealtimePriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHighPriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAboveNormalPriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNormalPriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBelowNormalPriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIdlePriority As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenPath As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDebugProcess As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Separator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ssStateBar As System.Windows.Forms.StatusStrip
    Friend WithEvents sbLastAction As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents FileFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutAToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileFToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitXToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitProgram As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents About As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem

End Class
