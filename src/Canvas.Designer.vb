<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Canvas
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents clearDMXWorker As System.ComponentModel.BackgroundWorker

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents buildGraphicsWorker As System.ComponentModel.BackgroundWorker
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.AutoFill = New System.Windows.Forms.Timer(Me.components)
        Me.clearDMXWorker = New System.ComponentModel.BackgroundWorker
        Me.buildGraphicsWorker = New System.ComponentModel.BackgroundWorker
        Me.SuspendLayout()
        '
        'AutoFill
        '
        Me.AutoFill.Interval = 200
        '
        'clearDMXWorker
        '
        Me.clearDMXWorker.WorkerSupportsCancellation = True
        '
        'Canvas
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(632, 312)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Canvas"
        Me.Text = "MIDI Test Harness"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AutoFill As System.Windows.Forms.Timer

End Class
