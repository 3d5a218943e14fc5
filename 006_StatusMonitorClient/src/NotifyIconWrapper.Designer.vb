Partial Class NotifyIconWrapper
    Inherits System.ComponentModel.Component

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NotifyIconWrapper))
        Me.MainNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.MainContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpenMonitor = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuPause = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuSilenceAlarm = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.MainContextMenuStrip.SuspendLayout()
        '
        'MainNotifyIcon
        '
        Me.MainNotifyIcon.ContextMenuStrip = Me.MainContextMenuStrip
        Me.MainNotifyIcon.Text = "VIP Status Monitor"
        Me.MainNotifyIcon.Visible = True
        '
        'MainContextMenuStrip
        '
        Me.MainContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenMonitor, Me.mnuSeparator1, Me.mnuPause, Me.mnuSeparator2, Me.mnuSilenceAlarm, Me.mnuSeparator3, Me.mnuExit})
        Me.MainContextMenuStrip.Name = "MainContextMenuStrip"
        Me.MainContextMenuStrip.Size = New System.Drawing.Size(153, 110)
        '
        'mnuOpenMonitor
        '
        Me.mnuOpenMonitor.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.mnuOpenMonitor.Name = "mnuOpenMonitor"
        Me.mnuOpenMonitor.Size = New System.Drawing.Size(152, 22)
        Me.mnuOpenMonitor.Text = "Open Monitor"
        '
        'mnuSeparator1
        '
        Me.mnuSeparator1.Name = "mnuSeparator1"
        Me.mnuSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'mnuPause
        '
        Me.mnuPause.Name = "mnuPause"
        Me.mnuPause.Size = New System.Drawing.Size(152, 22)
        Me.mnuPause.Text = "Pause Monitor"
        '
        'mnuSeparator2
        '
        Me.mnuSeparator2.Name = "mnuSeparator2"
        Me.mnuSeparator2.Size = New System.Drawing.Size(149, 6)
        '
        'mnuSilenceAlarm
        '
        Me.mnuSilenceAlarm.Image = CType(resources.GetObject("mnuSilenceAlarm.Image"), System.Drawing.Image)
        Me.mnuSilenceAlarm.Name = "mnuSilenceAlarm"
        Me.mnuSilenceAlarm.Size = New System.Drawing.Size(152, 22)
        Me.mnuSilenceAlarm.Text = "Silence Alarm"
        '
        'mnuSeparator3
        '
        Me.mnuSeparator3.Name = "mnuSeparator3"
        Me.mnuSeparator3.Size = New System.Drawing.Size(149, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(152, 22)
        Me.mnuExit.Text = "Exit"
        Me.MainContextMenuStrip.ResumeLayout(False)

    End Sub
    Friend WithEvents MainNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents MainContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpenMonitor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPause As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSilenceAlarm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSeparator2 As System.Windows.Forms.ToolStripSeparator

End Class
