<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAutoUpdate
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ProgBar = New System.Windows.Forms.ProgressBar
        Me.fileslbl = New System.Windows.Forms.Label
        Me.bgworkerdownload = New System.ComponentModel.BackgroundWorker
        Me.SuspendLayout()
        '
        'ProgBar
        '
        Me.ProgBar.Location = New System.Drawing.Point(12, 12)
        Me.ProgBar.Name = "ProgBar"
        Me.ProgBar.Size = New System.Drawing.Size(360, 21)
        Me.ProgBar.TabIndex = 0
        '
        'fileslbl
        '
        Me.fileslbl.AutoSize = True
        Me.fileslbl.Location = New System.Drawing.Point(12, 36)
        Me.fileslbl.Name = "fileslbl"
        Me.fileslbl.Size = New System.Drawing.Size(43, 13)
        Me.fileslbl.TabIndex = 1
        Me.fileslbl.Text = "Files : 2"
        '
        'bgworkerdownload
        '
        Me.bgworkerdownload.WorkerReportsProgress = True
        Me.bgworkerdownload.WorkerSupportsCancellation = True
        '
        'frmAutoUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 62)
        Me.Controls.Add(Me.fileslbl)
        Me.Controls.Add(Me.ProgBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.Name = "frmAutoUpdate"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SELDANEX Software Update"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgBar As System.Windows.Forms.ProgressBar
    Friend WithEvents fileslbl As System.Windows.Forms.Label
    Friend WithEvents bgworkerdownload As System.ComponentModel.BackgroundWorker

End Class
