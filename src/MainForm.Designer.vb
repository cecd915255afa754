<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnLoadConfig = New System.Windows.Forms.Button()
        Me.btnLoadSource = New System.Windows.Forms.Button()
        Me.btnSaveResult = New System.Windows.Forms.Button()
        Me.pgbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'btnLoadConfig
        '
        Me.btnLoadConfig.Location = New System.Drawing.Point(12, 12)
        Me.btnLoadConfig.Name = "btnLoadConfig"
        Me.btnLoadConfig.Size = New System.Drawing.Size(130, 25)
        Me.btnLoadConfig.TabIndex = 0
        Me.btnLoadConfig.Text = "Load config file..."
        '
        'btnLoadSource
        '
        Me.btnLoadSource.Location = New System.Drawing.Point(148, 12)
        Me.btnLoadSource.Name = "btnLoadSource"
        Me.btnLoadSource.Size = New System.Drawing.Size(130, 25)
        Me.btnLoadSource.TabIndex = 1
        Me.btnLoadSource.Text = "Load source file..."
        '
        'btnSaveResult
        '
        Me.btnSaveResult.Location = New System.Drawing.Point(284, 12)
        Me.btnSaveResult.Name = "btnSaveResult"
        Me.btnSaveResult.Size = New System.Drawing.Size(130, 25)
        Me.btnSaveResult.TabIndex = 2
        Me.btnSaveResult.Text = "Save result file..."
        '
        'pgbProgress
        '
        Me.pgbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgbProgress.Location = New System.Drawing.Point(12, 45)
        Me.pgbProgress.Name = "pgbProgress"
        Me.pgbProgress.Size = New System.Drawing.Size(560, 10)
        Me.pgbProgress.TabIndex = 3
        '
        'lblProgress
        '
        Me.lblProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProgress.Location = New System.Drawing.Point(420, 17)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(152, 16)
        Me.lblProgress.TabIndex = 4
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(12, 63)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(560, 286)
        Me.txtLog.TabIndex = 5
        Me.txtLog.WordWrap = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 361)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.pgbProgress)
        Me.Controls.Add(Me.btnSaveResult)
        Me.Controls.Add(Me.btnLoadSource)
        Me.Controls.Add(Me.btnLoadConfig)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GpsPositions2Rides"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnLoadConfig As System.Windows.Forms.Button
    Friend WithEvents btnLoadSource As System.Windows.Forms.Button
    Friend WithEvents btnSaveResult As System.Windows.Forms.Button
    Friend WithEvents pgbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents txtLog As System.Windows.Forms.TextBox

End Class
