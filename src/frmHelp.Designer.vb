<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHelp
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
    Me.HelpLabel = New System.Windows.Forms.Label
    Me.OKButton = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'HelpLabel
    '
    Me.HelpLabel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.HelpLabel.Location = New System.Drawing.Point(12, 9)
    Me.HelpLabel.Name = "HelpLabel"
    Me.HelpLabel.Size = New System.Drawing.Size(560, 150)
    Me.HelpLabel.TabIndex = 0
    Me.HelpLabel.Text = "The following commandline arguments are available:" & vbCrLf & vbCrLf & _
      "/verbose" & vbTab & "Show More In The Logs. (Use This Without /fast Or The /skip_'s For A Complete Error Report.)" & vbCrLf & _
      "/skip_md5" & vbTab & "Skips MD5 Checks." & vbCrLf & _
      "/skip_size" & vbTab & "Skips Size Checks." & vbCrLf & _
      "/quiet" & vbTab & vbTab & "Auto Mode That Runs Without GUI." & vbCrLf & _
      "/test" & vbTab & vbTab & "Sweeper Will NOT Delete Things." & vbCrLf & _
      "/no_trim" & vbTab & "Will NOT Trim Empty Directories." & vbCrLf & _
      "/? or /help" & vbTab & "shows this help list"
    '
    'OKButton
    '
    Me.OKButton.Location = New System.Drawing.Point(497, 165)
    Me.OKButton.Name = "OKButton"
    Me.OKButton.Size = New System.Drawing.Size(75, 23)
    Me.OKButton.TabIndex = 1
    Me.OKButton.Text = "OK"
    '
    'frmHelp
    '
    Me.AcceptButton = Me.OKButton
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(584, 197)
    Me.Controls.Add(Me.OKButton)
    Me.Controls.Add(Me.HelpLabel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmHelp"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Sweeper Help"
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents HelpLabel As System.Windows.Forms.Label
  Friend WithEvents OKButton As System.Windows.Forms.Button
End Class
