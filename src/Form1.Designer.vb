<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CleanupNow = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutWebsite = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitTSM = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.DisableNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 10000
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CleanupNow, Me.DisableNotification, Me.AutoStart, Me.AboutWebsite, Me.ExitTSM})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(250, 114)
        '
        'CleanupNow
        '
        Me.CleanupNow.Name = "CleanupNow"
        Me.CleanupNow.Size = New System.Drawing.Size(249, 22)
        Me.CleanupNow.Text = "Clean Now"
        '
        'AboutWebsite
        '
        Me.AboutWebsite.Name = "AboutWebsite"
        Me.AboutWebsite.Size = New System.Drawing.Size(249, 22)
        Me.AboutWebsite.Text = "Website/About"
        '
        'ExitTSM
        '
        Me.ExitTSM.Name = "ExitTSM"
        Me.ExitTSM.Size = New System.Drawing.Size(249, 22)
        Me.ExitTSM.Text = "Exit"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "AutoCleanup by Jordan Sample"
        Me.NotifyIcon1.Visible = True
        '
        'DisableNotification
        '
        Me.DisableNotification.Name = "DisableNotification"
        Me.DisableNotification.Size = New System.Drawing.Size(249, 22)
        Me.DisableNotification.Text = "Disable Balloon Notifications"
        '
        'AutoStart
        '
        Me.AutoStart.Name = "AutoStart"
        Me.AutoStart.Size = New System.Drawing.Size(249, 22)
        Me.AutoStart.Text = "Start AutoCleanup with Windows"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(227, 108)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.Text = "AutoCleanup 1.0 by Jordan Sample"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ExitTSM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents CleanupNow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutWebsite As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableNotification As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoStart As System.Windows.Forms.ToolStripMenuItem

End Class
