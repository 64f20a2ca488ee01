' Sends a text message the way a caller of the component does.
' Usage: Example server gateway-address reply-address reply-name account password message picture phone=name...
Module Program

    Sub Main(args As String())
        Dim txt = CreateObject("Renderer_NET.Renderer")
        txt.MailServer = args(0)
        txt.MailAddress = args(1)
        txt.ReplyAddress = args(2)
        txt.ReplyName = args(3)
        txt.Account = args(4)
        txt.Password = args(5)
        txt.Message = args(6)
        txt.PictureFile = args(7)
        For i = 8 To args.Length - 1
            Dim recipient = Split(args(i), "=", 2)
            txt.AddRecipient(recipient(0), recipient(1))
        Next
        Console.WriteLine("GetINetStatus: " & txt.GetINetStatus())
        Console.WriteLine("Send: " & txt.Send())
        Console.WriteLine("ErrorText: " & txt.ErrorText)
        Console.WriteLine(txt.TranslatedMessage)
    End Sub

End Module
