<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FRMRemoteBroadcast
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FRMRemoteBroadcast))
        Me.RC = New AxNRControlViewerLib.AxRViewer()
        CType(Me.RC, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RC
        '
        Me.RC.AllowDrop = True
        Me.RC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RC.Enabled = True
        Me.RC.Location = New System.Drawing.Point(0, 0)
        Me.RC.Name = "RC"
        Me.RC.OcxState = CType(resources.GetObject("RC.OcxState"), System.Windows.Forms.AxHost.State)
        Me.RC.Size = New System.Drawing.Size(358, 286)
        Me.RC.TabIndex = 3
        '
        'FRMRemoteBroadcast
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 286)
        Me.Controls.Add(Me.RC)
        Me.DoubleBuffered = True
        Me.Name = "FRMRemoteBroadcast"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Receiving Broadcast"
        CType(Me.RC, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents RC As AxNRControlViewerLib.AxRViewer

End Class
