''' <summary>
''' Error dialog whose texts and optional send and email controls come from ReportSettings. Closing
''' it by any means sets DialogResult to OK when sending is ticked and to No otherwise. A typed
''' email is stored only in the OK case, and the empty box and its placeholder text are skipped.
''' </summary>
Friend NotInheritable Class ErrorReportForm

   Private emailCleared As Boolean
   Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
      Me.Close()
   End Sub
   '-----------------------------
   Private Sub ErrorReportForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
      If SendReportCheckBox.Checked = True Then
         Me.DialogResult = Windows.Forms.DialogResult.OK

         If UserEmailTextBox.Text = String.Empty Or UserEmailTextBox.Text = "Email address (Optional)" Then
         Else
            ReportSettings.SetEmail(UserEmailTextBox.Text)
         End If
      Else
         Me.DialogResult = Windows.Forms.DialogResult.No
      End If
   End Sub
   '-----------------------------
   Private Sub ErrorReportForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
      Me.ErrorIconBox.Image = Drawing.SystemIcons.Error.ToBitmap()

      Me.ErrorMessageBox.Text = ReportSettings.GetErrorMessage()
      Me.Text = ReportSettings.GetAppName()
      ' Height grows from 140 by 30 for the send option and by 70 more for email, giving 240 with
      ' both. The OK button sits 70 above the bottom, which is 170 in that case.
      Me.Height = 140

      If ReportSettings.OffersSending() Then
         Me.SendReportCheckBox.Text = ReportSettings.GetSendText()
         Me.SendReportCheckBox.Visible = True
         Me.Height += 30

         If ReportSettings.AsksEmail() Then
            Me.Height += 70
            Me.AskEmailLabel.Text = ReportSettings.GetEmailText()
            Me.AskEmailLabel.Visible = True
            Me.UserEmailTextBox.Visible = True
         End If
      End If

      Me.OkButton.Top = Me.Height - 70

   End Sub
   '----------------------------
   Private Sub UserEmailTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles UserEmailTextBox.GotFocus
      ' Clears the placeholder on first focus only, so later focus keeps what the user typed.
      If emailCleared = False Then
         Me.UserEmailTextBox.Text = String.Empty
         emailCleared = True
      End If
   End Sub
   '----------------------------
   Private Sub SendReportCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendReportCheckBox.CheckedChanged
      ' The email controls are usable only while sending is ticked.
      If SendReportCheckBox.Checked = False Then
         Me.UserEmailTextBox.Enabled = False
         Me.AskEmailLabel.Enabled = False
      Else
         Me.UserEmailTextBox.Enabled = True
         Me.AskEmailLabel.Enabled = True
      End If
   End Sub

End Class
