''' <summary>
''' Tests that Renderer turns its settings and recipients into a text payload and mails it. Ready
''' builds a fully valid instance, and each test changes one setting, then checks the 0/1 result of
''' Translate or Send together with ErrorText. Translate fills TranslatedMessage with plain header
''' lines and one encrypted line, which MyDecrypt turns back into the field list. The Send test runs
''' a local SMTP server that writes each received mail to a maildir, then reads that mail back.
''' </summary>
Public Class RendererTests

    ''' <summary>
    ''' Every field is valid here, so a test that changes one field isolates one check; recipients
    ''' appear in the payload in the order they were added.
    ''' </summary>
    Private Shared Function Ready() As Renderer
        Dim r As New Renderer
        r.Account = "acct7"
        r.Password = "secret"
        r.Message = "Hello there"
        r.ReplyName = "Joe Sender"
        r.ReplyAddress = "joe@example.com"
        r.MailAddress = "gateway@example.com"
        r.MailServer = "localhost"
        r.AddRecipient("5551234", "Ann")
        r.AddRecipient("5556789", "Bob")
        Return r
    End Function

    <Fact>
    Public Sub TranslateBuildsTheEncryptedPayload()
        Dim r = Ready()
        Assert.Equal(0, r.Translate())
        Dim lines = Split(r.TranslatedMessage, vbCrLf)
        ' Each recipient is written as "number (name), ", including after the last one; index 3 is
        ' the encrypted line between the two markers.
        Assert.Equal({"To: 5551234 (Ann), 5556789 (Bob), ", "Message: Hello there", "=====Start TxT encryption======"}, lines.Take(3))
        Assert.Equal({"=====End TxT encryption======"}, lines.Skip(4))
        ' The trailing empty element makes the payload end with CRLF, and SMS-Name carries
        ' ReplyAddress, not ReplyName.
        Assert.Equal(String.Join(vbCrLf, {"SMS-AccountId:=acct7", "SMS-SecurityKey:=secret", "SMS-Version:=100", "SMS-BPID:=0",
            "SMS-Recp:=5551234", "SMS-Recn:=Ann", "SMS-Recp:=5556789", "SMS-Recn:=Bob",
            "SMS-Body:=Hello there", "SMS-Name:=joe@example.com", ""}), r.MyDecrypt(lines(3)))

        r.PictureFile = "pic.jpg"
        Assert.Equal(0, r.Translate())
        ' Setting a picture inserts SMS-IsMMS:=1 directly after SMS-BPID; Translate succeeds
        ' without the file existing.
        Assert.Contains(vbCrLf & "SMS-BPID:=0" & vbCrLf & "SMS-IsMMS:=1" & vbCrLf, r.MyDecrypt(Split(r.TranslatedMessage, vbCrLf)(3)))
    End Sub

    ''' <summary>
    ''' Bad message, account, password or picture makes Translate return 1, while bad mail settings
    ''' leave Translate at 0 and fail only Send; Send's ErrorText names the reason either way.
    ''' </summary>
    <Theory>
    <InlineData("Message", "", "Invalid message (Empty)", 1)>
    <InlineData("Account", "", "Invalid account (Empty)", 1)>
    <InlineData("Password", "", "Invalid password (Empty)", 1)>
    <InlineData("PictureFile", "pic.png", "Invalid picture format, must be .jpg", 1)>
    <InlineData("MailServer", "", "Invalid mail server", 0)>
    <InlineData("MailAddress", "", "Invalid mail address", 0)>
    <InlineData("ReplyAddress", "", "Invalid mail Reply Address", 0)>
    <InlineData("ReplyName", "", "Invalid mail Reply Name", 0)>
    Public Sub TranslateAndSendRejectBadInput(field As String, value As String, errorText As String, translateResult As Integer)
        Dim r = Ready()
        ' CallByName sets the property by name, so one theory covers every field.
        CallByName(r, field, CallType.Let, value)
        Assert.Equal(translateResult, r.Translate())
        Assert.Equal(1, r.Send())
        Assert.Equal(errorText, r.ErrorText)
    End Sub

    <Fact>
    Public Sub TranslateNeedsARecipient()
        Dim r As New Renderer With {.Message = "Hi", .Account = "a", .Password = "p"}
        Assert.Equal(1, r.Translate())
        Assert.Equal("No recipients (Empty)", r.ErrorText)
    End Sub

    <Fact>
    Public Sub SendMailsThePayloadAndPictureThroughSmtp()
        ' The .jpg extension lets the picture pass the format check.
        Dim maildir = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim picture = maildir & ".jpg"
        IO.File.WriteAllBytes(picture, {&HFF, &HD8, &HFF, &HE0})
        Dim server = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & maildir)
        Try
            ' Polls for up to about 10 seconds; if the server never answers, the loop ends and the
            ' Send assertion fails.
            For i = 1 To 100
                Try
                    Using New Net.Sockets.TcpClient("localhost", 25)
                    End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Dim r = Ready()
            r.PictureFile = picture
            Assert.Equal(0, r.Send())
            ' Single asserts that exactly one mail arrived; line endings are normalised before
            ' comparing.
            Dim mail = Replace(IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(maildir, "new")).Single()), vbCrLf, vbLf)
            Assert.Contains("From: ""Joe Sender"" <joe@example.com>" & vbLf & "To: gateway@example.com" & vbLf & "Subject: .Net TxT Message object" & vbLf, mail)
            Assert.Contains(Replace(r.TranslatedMessage, vbCrLf, vbLf), mail)
            Assert.Contains("filename=" & IO.Path.GetFileName(picture) & vbLf & vbLf & "/9j/4A==", mail)
        Finally
            ' Runs in Finally so the server stops even when an assertion fails.
            server.Kill()
            server.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub SendReportsAnUnreachableServer()
        Dim r = Ready()
        ' Passes only while nothing listens on port 25 of localhost.
        Assert.Equal(1, r.Send())
        Assert.StartsWith("Message send error : ", r.ErrorText)
    End Sub

    <Fact>
    Public Sub MyDecryptUndoesMyEncrypt()
        Dim r As New Renderer
        ' The text is longer than the key and includes CRLF and punctuation.
        Dim text = "Longer than the 32 characters of the key:" & vbCrLf & "~!"
        Dim hidden = r.MyEncrypt(text)
        Assert.Matches("^([0-9A-F]{2})+$", hidden)
        Assert.Equal(text, r.MyDecrypt(hidden))
    End Sub

    <Fact>
    Public Sub GetINetStatusTellsWhetherANetworkIsUp()
        Dim up = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Any(
            Function(n) n.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up AndAlso
                        n.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback)
        Assert.Equal(up, New Renderer().GetINetStatus())
    End Sub

End Class
