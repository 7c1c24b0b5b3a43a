<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SendAddress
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.sendButton = New System.Windows.Forms.Button
        Me.addressLabel = New System.Windows.Forms.Label
        Me.emailGroupBox = New System.Windows.Forms.GroupBox
        Me.smtpRequiredLabel = New System.Windows.Forms.Label
        Me.fromRequiredLabel = New System.Windows.Forms.Label
        Me.toRequiredLabel = New System.Windows.Forms.Label
        Me.messageTextBox = New System.Windows.Forms.TextBox
        Me.SettingsBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.smtpTextBox = New System.Windows.Forms.TextBox
        Me.fromTextBox = New System.Windows.Forms.TextBox
        Me.toTextBox = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.retrieveButton = New System.Windows.Forms.Button
        Me.emailGroupBox.SuspendLayout()
        CType(Me.SettingsBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'sendButton
        '
        Me.sendButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sendButton.Location = New System.Drawing.Point(385, 251)
        Me.sendButton.Name = "sendButton"
        Me.sendButton.Size = New System.Drawing.Size(75, 23)
        Me.sendButton.TabIndex = 0
        Me.sendButton.Text = "Send"
        '
        'addressLabel
        '
        Me.addressLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.addressLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.addressLabel.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.addressLabel.Location = New System.Drawing.Point(0, 0)
        Me.addressLabel.Name = "addressLabel"
        Me.addressLabel.Size = New System.Drawing.Size(468, 40)
        Me.addressLabel.TabIndex = 1
        Me.addressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'emailGroupBox
        '
        Me.emailGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.emailGroupBox.Controls.Add(Me.smtpRequiredLabel)
        Me.emailGroupBox.Controls.Add(Me.fromRequiredLabel)
        Me.emailGroupBox.Controls.Add(Me.toRequiredLabel)
        Me.emailGroupBox.Controls.Add(Me.messageTextBox)
        Me.emailGroupBox.Controls.Add(Me.smtpTextBox)
        Me.emailGroupBox.Controls.Add(Me.fromTextBox)
        Me.emailGroupBox.Controls.Add(Me.toTextBox)
        Me.emailGroupBox.Controls.Add(Me.Label4)
        Me.emailGroupBox.Controls.Add(Me.Label3)
        Me.emailGroupBox.Controls.Add(Me.Label2)
        Me.emailGroupBox.Controls.Add(Me.Label1)
        Me.emailGroupBox.Location = New System.Drawing.Point(8, 48)
        Me.emailGroupBox.Name = "emailGroupBox"
        Me.emailGroupBox.Size = New System.Drawing.Size(452, 197)
        Me.emailGroupBox.TabIndex = 3
        Me.emailGroupBox.TabStop = False
        Me.emailGroupBox.Text = "Email Information"
        '
        'smtpRequiredLabel
        '
        Me.smtpRequiredLabel.ForeColor = System.Drawing.Color.Red
        Me.smtpRequiredLabel.Location = New System.Drawing.Point(320, 71)
        Me.smtpRequiredLabel.Name = "smtpRequiredLabel"
        Me.smtpRequiredLabel.Size = New System.Drawing.Size(100, 23)
        Me.smtpRequiredLabel.TabIndex = 10
        Me.smtpRequiredLabel.Text = "(required)"
        Me.smtpRequiredLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fromRequiredLabel
        '
        Me.fromRequiredLabel.ForeColor = System.Drawing.Color.Red
        Me.fromRequiredLabel.Location = New System.Drawing.Point(320, 48)
        Me.fromRequiredLabel.Name = "fromRequiredLabel"
        Me.fromRequiredLabel.Size = New System.Drawing.Size(100, 23)
        Me.fromRequiredLabel.TabIndex = 9
        Me.fromRequiredLabel.Text = "(required)"
        Me.fromRequiredLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'toRequiredLabel
        '
        Me.toRequiredLabel.ForeColor = System.Drawing.Color.Red
        Me.toRequiredLabel.Location = New System.Drawing.Point(320, 24)
        Me.toRequiredLabel.Name = "toRequiredLabel"
        Me.toRequiredLabel.Size = New System.Drawing.Size(100, 23)
        Me.toRequiredLabel.TabIndex = 8
        Me.toRequiredLabel.Text = "(required)"
        Me.toRequiredLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'messageTextBox
        '
        Me.messageTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.messageTextBox.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.SettingsBindingSource, "Message", True))
        Me.messageTextBox.Location = New System.Drawing.Point(112, 98)
        Me.messageTextBox.Multiline = True
        Me.messageTextBox.Name = "messageTextBox"
        Me.messageTextBox.Size = New System.Drawing.Size(332, 91)
        Me.messageTextBox.TabIndex = 7
        '
        'SettingsBindingSource
        '
        Me.SettingsBindingSource.DataSource = GetType(My.MySettings)
        '
        'smtpTextBox
        '
        Me.smtpTextBox.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.SettingsBindingSource, "SMTPServer", True))
        Me.smtpTextBox.Location = New System.Drawing.Point(112, 72)
        Me.smtpTextBox.Name = "smtpTextBox"
        Me.smtpTextBox.Size = New System.Drawing.Size(208, 22)
        Me.smtpTextBox.TabIndex = 6
        Me.smtpTextBox.Text = "localhost"
        '
        'fromTextBox
        '
        Me.fromTextBox.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.SettingsBindingSource, "EmailFrom", True))
        Me.fromTextBox.Location = New System.Drawing.Point(112, 48)
        Me.fromTextBox.Name = "fromTextBox"
        Me.fromTextBox.Size = New System.Drawing.Size(208, 22)
        Me.fromTextBox.TabIndex = 5
        Me.fromTextBox.Text = "you@yourdomain.com"
        '
        'toTextBox
        '
        Me.toTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.toTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList
        Me.toTextBox.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.SettingsBindingSource, "EmailTo", True))
        Me.toTextBox.Location = New System.Drawing.Point(112, 24)
        Me.toTextBox.Name = "toTextBox"
        Me.toTextBox.Size = New System.Drawing.Size(208, 22)
        Me.toTextBox.TabIndex = 4
        Me.toTextBox.Text = "someone@yourdomain.com"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 23)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Message:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 23)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "SMTP Server:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 23)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "From:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "To:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'retrieveButton
        '
        Me.retrieveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.retrieveButton.Location = New System.Drawing.Point(305, 251)
        Me.retrieveButton.Name = "retrieveButton"
        Me.retrieveButton.Size = New System.Drawing.Size(75, 23)
        Me.retrieveButton.TabIndex = 2
        Me.retrieveButton.Text = "Retrieve"
        '
        'SendAddress
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 15)
        Me.ClientSize = New System.Drawing.Size(468, 277)
        Me.Controls.Add(Me.emailGroupBox)
        Me.Controls.Add(Me.retrieveButton)
        Me.Controls.Add(Me.addressLabel)
        Me.Controls.Add(Me.sendButton)
        Me.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(464, 280)
        Me.Name = "SendAddress"
        Me.Text = "Send My IP Address"
        Me.emailGroupBox.ResumeLayout(False)
        Me.emailGroupBox.PerformLayout()
        CType(Me.SettingsBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents sendButton As System.Windows.Forms.Button
    Friend WithEvents addressLabel As System.Windows.Forms.Label
    Friend WithEvents emailGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents toTextBox As System.Windows.Forms.TextBox
    Friend WithEvents fromTextBox As System.Windows.Forms.TextBox
    Friend WithEvents smtpTextBox As System.Windows.Forms.TextBox
    Friend WithEvents messageTextBox As System.Windows.Forms.TextBox
    Friend WithEvents toRequiredLabel As System.Windows.Forms.Label
    Friend WithEvents retrieveButton As System.Windows.Forms.Button
    Friend WithEvents smtpRequiredLabel As System.Windows.Forms.Label
    Friend WithEvents SettingsBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents fromRequiredLabel As System.Windows.Forms.Label

End Class
