<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCreateCache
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCreateCache))
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBar = New System.Windows.Forms.ProgressBar
        Me.ContactLbl = New System.Windows.Forms.Label
        Me.FolderLbl1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Folder    :-"
        Me.Label1.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Contact :- "
        Me.Label2.Visible = False
        '
        'Timer
        '
        Me.Timer.Interval = 10
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(2, 54)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(364, 14)
        Me.ProgressBar.Step = 30
        Me.ProgressBar.TabIndex = 4
        '
        'ContactLbl
        '
        Me.ContactLbl.AutoSize = True
        Me.ContactLbl.Location = New System.Drawing.Point(84, 36)
        Me.ContactLbl.Name = "ContactLbl"
        Me.ContactLbl.Size = New System.Drawing.Size(0, 13)
        Me.ContactLbl.TabIndex = 7
        Me.ContactLbl.Visible = False
        '
        'FolderLbl1
        '
        Me.FolderLbl1.AutoSize = True
        Me.FolderLbl1.Location = New System.Drawing.Point(87, 17)
        Me.FolderLbl1.Name = "FolderLbl1"
        Me.FolderLbl1.Size = New System.Drawing.Size(0, 13)
        Me.FolderLbl1.TabIndex = 9
        '
        'frmCreateCache
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(366, 68)
        Me.Controls.Add(Me.FolderLbl1)
        Me.Controls.Add(Me.ContactLbl)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCreateCache"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Synchronizing with Microsoft Outlook"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Private WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents ContactLbl As System.Windows.Forms.Label
    Friend WithEvents FolderLbl1 As System.Windows.Forms.Label
End Class
