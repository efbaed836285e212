<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FLog
    Inherits System.Windows.Forms.Form

    'The log window is only hidden and minimized, never really disposed.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Hide()
        MyBase.WindowState = FormWindowState.Minimized
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LLog = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'LLog
        '
        Me.LLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.LLog.FormattingEnabled = True
        Me.LLog.HorizontalScrollbar = True
        Me.LLog.Location = New System.Drawing.Point(2, 3)
        Me.LLog.Name = "LLog"
        Me.LLog.Size = New System.Drawing.Size(541, 312)
        Me.LLog.TabIndex = 1
        '
        'FLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(544, 334)
        Me.Controls.Add(Me.LLog)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FLog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "FLog"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LLog As System.Windows.Forms.ListBox
End Class
