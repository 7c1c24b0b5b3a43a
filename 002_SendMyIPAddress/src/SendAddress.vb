Imports System.Text.RegularExpressions

Public Class SendAddress
    Private address As String

    Private Sub SendAddress_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        My.Settings.Save()
    End Sub

    Private Sub SendAddress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Assigning the live settings object makes the bound boxes show saved values and write
        ' edits back to it, so the Save on closing keeps them.
        Me.SettingsBindingSource.DataSource = My.Settings

        ' Disable send and the email send area until address is 
        ' retrieved.
        sendButton.Enabled = False
        emailGroupBox.Enabled = False
    End Sub

    ' When Retrieve button is clicked, call WebService to get
    ' IP address.
    Private Sub retrieveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles retrieveButton.Click
        Dim message As String = "Unable to retrieve your IP address."

        Try
            Me.Cursor = Cursors.WaitCursor
            ' A failed call leaves the email section as it was. After an earlier success, Send
            ' still uses the last stored address unless this call returned empty.
            address = My.WebServices.AddressInfo.GetAddress()

            If Not String.IsNullOrEmpty(address) Then
                ' Success.  Display address and enable email section.
                message = "Your IP address is: " & address
                emailGroupBox.Enabled = True
            End If
        Catch ex As Exception
            ' Unable to retrieve address.  Handle exception.
        Finally
            Me.Cursor = Cursors.Default
        End Try

        addressLabel.Text = message
    End Sub


    Private Sub sendButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sendButton.Click
        Try
            Using client As New System.Net.Mail.SmtpClient(smtpTextBox.Text)
                client.Send(fromTextBox.Text, toTextBox.Text, _
                  "IP Address Information", _
                  "My IP address is: " & address & Environment.NewLine & _
                   messageTextBox.Text)
            End Using
            MessageBox.Show("Mail sent!", Me.Text)
        Catch ex As Exception
            MessageBox.Show("Unable to send email: " & ex.Message)
        End Try
    End Sub

    ' If to and from fields contain a valid email address, 
    ' enable the send button, otherwise disable it.
    ' If to, from, or SMTP fields are required, show
    ' their associated 'required' labels.
    Private Sub HandleTextChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) _
        Handles toTextBox.TextChanged, fromTextBox.TextChanged, _
        smtpTextBox.TextChanged
        ' Regular expression to test for valid email address.
        Dim emailRegex As New Regex( _
                    "\w+([-+.]\w+)*" & _
                    "@" & _
                    "\w+([-.]\w+)*\.\w+([-.]\w+)*")

        sendButton.Enabled = _
             emailRegex.IsMatch(toTextBox.Text) And _
             emailRegex.IsMatch(fromTextBox.Text) And _
             smtpTextBox.Text <> String.Empty

        ' These labels only test for empty, so a non-empty invalid address hides its label while
        ' Send stays disabled.
        toRequiredLabel.Visible = toTextBox.Text = String.Empty
        fromRequiredLabel.Visible = fromTextBox.Text = String.Empty
        smtpRequiredLabel.Visible = smtpTextBox.Text = String.Empty
    End Sub
End Class
