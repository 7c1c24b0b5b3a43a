Imports System.Windows.Forms
Imports netDumbster.smtp
Imports SendMyIPAddress.My
Imports Xunit

''' <summary>
''' Drives the real SendAddress form under the display the test command provides, clicking its
''' buttons as a user does. The classes share one collection, so only one form and one service
''' run at a time.
''' </summary>
Public MustInherit Class FormTest
    ''' <summary>
    ''' The base constructor shows this form, and each derived class disposes it in Dispose.
    ''' </summary>
    Protected ReadOnly form As SendAddress

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from default settings and a
    ''' freshly shown form.
    ''' </summary>
    Protected Sub New()
        MySettings.Default.Reset()
        form = Open()
    End Sub

    Protected Shared Function Open() As SendAddress
        Dim opened As New SendAddress()
        opened.Show()
        ' This lets pending messages from Show run before a test reads or clicks the controls.
        Application.DoEvents()
        Return opened
    End Function

    ' Clicks the button and returns the text of the message box that the click shows, closing
    ' that box as a user would; Nothing when no box came up.
    Protected Shared Function ClickAndReadMessageBox(button As Button) As String
        Dim shown As String = Nothing
        ' A Windows Forms timer ticks on the UI thread. The modal box opened by PerformClick pumps
        ' its own message loop, so the ticks still fire while the box is up.
        Dim closer As New Timer() With {.Interval = 100}
        AddHandler closer.Tick,
            Sub()
                ' Any open form that is not a SendAddress is taken to be the message box.
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f IsNot SendAddress)
                If box IsNot Nothing Then
                    ' Mono's message box keeps its text in this field.
                    shown = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                    ' The timer is stopped before Close, so a later tick cannot read a box that is
                    ' closing.
                    closer.Stop()
                    box.Close()
                End If
            End Sub
        closer.Start()
        ' PerformClick returns only after the handler and any modal box it opened have finished,
        ' so shown is final here. It stays Nothing if no box appeared.
        button.PerformClick()
        closer.Dispose()
        Return shown
    End Function
End Class

''' <summary>
''' Classes in this collection run one after another and never alongside other collections. That
''' keeps the service fixture of one class from being up while the other class runs.
''' </summary>
<CollectionDefinition("SendAddress", DisableParallelization:=True)>
Public Class SendAddressCollection
End Class

''' <summary>
''' Only this class starts the service. WithTheServiceStopped shares the collection, so it runs at a
''' time when nothing is listening.
''' </summary>
<Collection("SendAddress")>
Public Class WithTheServiceRunning
    Inherits FormTest
    Implements IClassFixture(Of ServiceHost), IDisposable

    ''' <summary>
    ''' Resetting again after the test keeps the values that ClosingKeepsTheBoxesForTheNextStart
    ''' saved from reaching later tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        MySettings.Default.Reset()
    End Sub

    <Fact>
    Public Sub RetrieveShowsTheAddressAndEnablesTheEmailSection()
        Assert.False(form.emailGroupBox.Enabled)
        Assert.False(form.sendButton.Enabled)
        ' These are the default box values that the constructor's Reset restores.
        Assert.Equal({"someone@yourdomain.com", "you@yourdomain.com", "localhost", ""},
                     {form.toTextBox.Text, form.fromTextBox.Text, form.smtpTextBox.Text, form.messageTextBox.Text})

        form.retrieveButton.PerformClick()

        Assert.Equal("Your IP address is: 127.0.0.1", form.addressLabel.Text)
        Assert.True(form.emailGroupBox.Enabled)
    End Sub

    <Fact>
    Public Sub SendIsEnabledOnlyWithBothAddressesAndAnSmtpServer()
        form.retrieveButton.PerformClick()
        ' Each assertion runs right after a Text assignment, so the form must update its buttons
        ' and labels as the text changes.
        form.fromTextBox.Text = ""
        Assert.False(form.sendButton.Enabled)
        Assert.True(form.fromRequiredLabel.Visible)

        ' A malformed but non-empty address keeps Send disabled, while the required label stays
        ' hidden, since that label only flags an empty box.
        form.fromTextBox.Text = "not an address"
        Assert.False(form.sendButton.Enabled)
        Assert.False(form.fromRequiredLabel.Visible)

        form.fromTextBox.Text = "me@example.org"
        Assert.True(form.sendButton.Enabled)

        form.smtpTextBox.Text = ""
        Assert.False(form.sendButton.Enabled)
        Assert.True(form.smtpRequiredLabel.Visible)
        Assert.False(form.toRequiredLabel.Visible)
    End Sub

    <Fact>
    Public Sub SendMailsTheAddressAndTheMessageThroughTheNamedServer()
        form.retrieveButton.PerformClick()
        form.toTextBox.Text = "friend@example.org"
        form.messageTextBox.Text = "See you there."
        form.smtpTextBox.Text = "localhost"

        ' No server listens yet: the failure is reported.
        Assert.StartsWith("Unable to send email: ", ClickAndReadMessageBox(form.sendButton))

        ' The send succeeds only if the form mails to port 25 on the host named in the SMTP box.
        Using server As SimpleSmtpServer = SimpleSmtpServer.Start(25)
            Assert.Equal("Mail sent!", ClickAndReadMessageBox(form.sendButton))
            Dim mail As SmtpMessage = server.ReceivedEmail.Single()
            Assert.Equal("IP Address Information", mail.Subject)
            ' The sender is the default From value, because this test never changes fromTextBox.
            Assert.Equal("you@yourdomain.com", mail.FromAddress.Address)
            Assert.Equal("friend@example.org", mail.ToAddresses.Single().Address)
            ' The body is the retrieved-address line, then a newline, then the message. Trim drops
            ' the surrounding whitespace added in transport.
            Assert.Equal("My IP address is: 127.0.0.1" & Environment.NewLine & "See you there.", mail.MessageParts.Single().BodyData.Trim())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingKeepsTheBoxesForTheNextStart()
        form.retrieveButton.PerformClick()
        form.toTextBox.Text = "friend@example.org"
        form.fromTextBox.Text = "me@example.org"
        form.smtpTextBox.Text = "mail.example.org"
        form.messageTextBox.Text = "Kept."
        ' This relies on closing the form to save the four boxes to the settings file.
        form.Close()

        ' A new start reads the settings from the saved file.
        MySettings.Default.Reload()
        Using reopened As SendAddress = Open()
            Assert.Equal({"friend@example.org", "me@example.org", "mail.example.org", "Kept."},
                         {reopened.toTextBox.Text, reopened.fromTextBox.Text, reopened.smtpTextBox.Text, reopened.messageTextBox.Text})
            ' Send stays disabled after reopening, because no retrieve has run in the new form.
            Assert.False(reopened.sendButton.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub TheProxyReachesGetHeaderVariables()
        ' This calls the generated proxy directly, so the proxy's own default URL must reach the
        ' running service.
        Assert.Equal("127.0.0.1", New GetIP.AddressInfo().GetHeaderVariables().REMOTE_ADDR)
    End Sub
End Class

<Collection("SendAddress")>
Public Class WithTheServiceStopped
    Inherits FormTest
    Implements IDisposable

    ''' <summary>
    ''' No settings reset is needed, since this class never edits the boxes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    <Fact>
    Public Sub RetrieveReportsTheFailureAndLeavesTheEmailSectionDisabled()
        ' With no service fixture in this class, nothing answers the request, so the retrieve
        ' fails.
        form.retrieveButton.PerformClick()

        Assert.Equal("Unable to retrieve your IP address.", form.addressLabel.Text)
        Assert.False(form.emailGroupBox.Enabled)
    End Sub
End Class
