''' <summary>
''' Lists the command-line switches. Opened modally by the HELP or ? switch; closing it lets the
''' program log the help list and end.
''' </summary>
Public Class frmHelp
    Inherits System.Windows.Forms.Form

  Private Sub OKButton_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) _
                             Handles OKButton.Click

    Me.Close()

  End Sub

End Class
