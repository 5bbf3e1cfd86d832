<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSweep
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
    Me.Label1 = New System.Windows.Forms.Label
    Me.StartupTimer = New System.Windows.Forms.Timer(Me.components)
    Me.LogTB = New System.Windows.Forms.TextBox
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.BackColor = System.Drawing.SystemColors.Control
    Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
    Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
    Me.Label1.Location = New System.Drawing.Point(8, 4)
    Me.Label1.Name = "Label1"
    Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.Label1.Size = New System.Drawing.Size(49, 17)
    Me.Label1.TabIndex = 2
    Me.Label1.Text = "Progress:"
    '
    'StartupTimer
    '
    Me.StartupTimer.Enabled = True
    Me.StartupTimer.Interval = 1500
    '
    'LogTB
    '
    Me.LogTB.BackColor = System.Drawing.SystemColors.Window
    Me.LogTB.Location = New System.Drawing.Point(12, 24)
    Me.LogTB.Multiline = True
    Me.LogTB.Name = "LogTB"
    Me.LogTB.ReadOnly = True
    Me.LogTB.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.LogTB.Size = New System.Drawing.Size(590, 143)
    Me.LogTB.TabIndex = 3
    Me.LogTB.Text = "LogTB"
    Me.LogTB.WordWrap = False
    '
    'frmSweep
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(614, 179)
    Me.Controls.Add(Me.LogTB)
    Me.Controls.Add(Me.Label1)
    Me.Name = "frmSweep"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "AP Sweeper V1.0"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Public WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents StartupTimer As System.Windows.Forms.Timer
  Friend WithEvents LogTB As System.Windows.Forms.TextBox
End Class
