<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AskBox
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTitleText = New System.Windows.Forms.Label()
        Me.lblDescriptionText = New System.Windows.Forms.Label()
        Me.btnYes = New System.Windows.Forms.Button()
        Me.lblButtonSubText = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblTitleText
        '
        Me.lblTitleText.AutoSize = True
        Me.lblTitleText.Font = New System.Drawing.Font("맑은 고딕", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lblTitleText.Location = New System.Drawing.Point(12, 12)
        Me.lblTitleText.Name = "lblTitleText"
        Me.lblTitleText.TabIndex = 0
        '
        'lblDescriptionText
        '
        Me.lblDescriptionText.Location = New System.Drawing.Point(12, 44)
        Me.lblDescriptionText.Name = "lblDescriptionText"
        Me.lblDescriptionText.Size = New System.Drawing.Size(536, 120)
        Me.lblDescriptionText.TabIndex = 1
        '
        'btnYes
        '
        Me.btnYes.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.btnYes.Location = New System.Drawing.Point(12, 170)
        Me.btnYes.Name = "btnYes"
        Me.btnYes.Size = New System.Drawing.Size(536, 30)
        Me.btnYes.TabIndex = 2
        Me.btnYes.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblButtonSubText
        '
        Me.lblButtonSubText.AutoSize = True
        Me.lblButtonSubText.Location = New System.Drawing.Point(28, 204)
        Me.lblButtonSubText.Name = "lblButtonSubText"
        Me.lblButtonSubText.TabIndex = 3
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.No
        Me.btnClose.Location = New System.Drawing.Point(448, 232)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 28)
        Me.btnClose.TabIndex = 4
        '
        'AskBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(560, 272)
        Me.Controls.Add(Me.lblTitleText)
        Me.Controls.Add(Me.lblDescriptionText)
        Me.Controls.Add(Me.btnYes)
        Me.Controls.Add(Me.lblButtonSubText)
        Me.Controls.Add(Me.btnClose)
        Me.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AskBox"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTitleText As System.Windows.Forms.Label
    Friend WithEvents lblDescriptionText As System.Windows.Forms.Label
    Friend WithEvents btnYes As System.Windows.Forms.Button
    Friend WithEvents lblButtonSubText As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button

End Class
