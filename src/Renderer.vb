Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM under this ProgId. A caller sets the public fields, adds recipients with
''' AddRecipient, then calls Send, which returns 0 on success or a nonzero code with ErrorText set.
''' </summary>
<ProgId("Renderer_NET.Renderer")> _
Public Class Renderer

    ''' <summary>
    ''' Key text for MyEncrypt and MyDecrypt. Its characters are applied in turn and the cycle
    ''' restarts after numch characters.
    ''' </summary>
    Const passwd = "PLACEHOLDER_ENCRYPTION_KEY_32CHR"
    Const numch = 32

    Public MailServer As String
    Public MailAddress As String
    Public ReplyAddress As String
    Public ReplyName As String
    Public ErrorText As String
    Public Message As String
    ''' <summary>
    ''' Account, Password, TranslatedMessage and PictureFile are untyped Object fields, so
    ''' comparisons such as Account = "" are resolved at run time.
    ''' </summary>
    Public Account
    Public Password
    Public TranslatedMessage
    Public PictureFile

    ''' <summary>
    ''' RecN holds recipient names and Rec holds phone numbers, matched by index from 1 to RecCnt.
    ''' Slot 0 is never filled.
    ''' </summary>
    Private RecN() As String
    Private Rec() As String
    Private RecCnt As Integer


    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Integer
    ''' <summary>
    ''' The API's nonzero result becomes True. The connection flags it writes into lpdFlags are
    ''' discarded.
    ''' </summary>
    Public Function GetINetStatus() As Boolean
        Dim lpdFlags As Integer
        GetINetStatus = InternetGetConnectedState(lpdFlags, 0)
    End Function

    ''' <summary>
    ''' Each call grows both arrays by one and keeps earlier entries. Duplicates are not checked, so
    ''' adding the same phone twice lists it twice.
    ''' </summary>
    Public Sub AddRecipient(ByRef RecipientPhone As String, ByRef RecipientName As String)

        RecCnt = RecCnt + 1
        ReDim Preserve RecN(0 To RecCnt)
        ReDim Preserve Rec(0 To RecCnt)
        RecN(RecCnt) = RecipientName
        Rec(RecCnt) = RecipientPhone

    End Sub

    Public Function Send() As Integer

        Dim TranslateError As Integer
        ' Translate runs first, so its checks on Message, Account, Password and recipients come
        ' before the mail-field checks below, and TranslatedMessage is ready before it is used as
        ' the body.
        TranslateError = Translate()
        If TranslateError <> 0 Then
            Return TranslateError
        ElseIf IsDBNull(MailAddress) Then
            ErrorText = "Invalid mail address"
            Send = 1
            Exit Function
        ElseIf IsDBNull(MailServer) Then
            ErrorText = "Invalid mail server"
            Send = 1

            Exit Function
        ElseIf IsDBNull(ReplyAddress) Then
            ErrorText = "Invalid mail Reply Address"
            Send = 1
            Exit Function
        ElseIf MailAddress = "" Then
            ErrorText = "Invalid mail address"
            Send = 1
            Exit Function
        ElseIf MailServer = "" Then
            ErrorText = "Invalid mail server"
            Send = 1
            Exit Function
        ElseIf ReplyAddress = "" Then
            ErrorText = "Invalid mail Reply Address"
            Send = 1
            Exit Function
        ElseIf ReplyName = "" Then
            ErrorText = "Invalid mail Reply Name"
            Send = 1
            Exit Function
        ElseIf Message = "" Then
            ErrorText = "Invalid message (Empty)"
            Send = 1
            Exit Function
        End If

        ' A name ending in ".jpg" in any letter case passes, for example "a.JPG". A name of four
        ' characters or fewer, such as ".jpg", is cleared and sent without an attachment.
        If Not IsNothing(PictureFile) And PictureFile <> "" Then
            If Len(PictureFile) > 4 Then
                If LCase(Right(PictureFile, 4)) <> ".jpg" Then
                    ErrorText = "Invalid picture format, must be .jpg"
                    Send = 1
                    Exit Function
                End If
            Else
                PictureFile = ""
            End If
        End If

        Dim objMail As System.Net.Mail.MailMessage = Nothing
        Dim smtpClient As System.Net.Mail.SmtpClient = Nothing

        Try
            objMail = New Net.Mail.MailMessage
            With objMail
                ' The display name and address are joined as "Name<addr>" and parsed by
                ' MailAddress. Malformed input throws here and is reported through the Catch
                ' below.
                .From = New System.Net.Mail.MailAddress(ReplyName & "<" & ReplyAddress & ">")
                .To.Add(New Net.Mail.MailAddress(MailAddress))
                .Subject = ".Net TxT Message object"
                .Body = TranslatedMessage

                If PictureFile <> "" Then
                    .Attachments.Add(New Net.Mail.Attachment(CStr(PictureFile)))
                End If
            End With
            'the smtpClient class contains our host servers name
            smtpClient = New Net.Mail.SmtpClient
            smtpClient.Host = MailServer
            ' Port 25 is fixed, and no credentials are set on the client.
            smtpClient.Port = 25
            smtpClient.Send(objMail)
        Catch myex As Exception
            ErrorText = "Message send error : " & myex.Message
            Send = 1
            Exit Function
        Finally
            If Not IsNothing(objMail) Then objMail.Dispose()
            If Not IsNothing(smtpClient) Then smtpClient.Dispose()
        End Try

        Send = 0
    End Function

    Public Function Translate() As Integer

        Dim sTemp As String
        Dim i

        If Message = "" Then
            ErrorText = "Invalid message (Empty)"
            Translate = 1
            Exit Function
        End If
        If Account = "" Then
            ErrorText = "Invalid account (Empty)"
            Translate = 1
            Exit Function
        End If
        If Password = "" Then
            ErrorText = "Invalid password (Empty)"
            Translate = 1
            Exit Function
        End If
        If RecCnt = 0 Then
            ErrorText = "No recipients (Empty)"
            Translate = 1
            Exit Function
        End If

        ' Repeats the picture check in Send, because Translate can be called on its own and needs
        ' PictureFile settled before choosing SMS-IsMMS.
        If Not IsNothing(PictureFile) And PictureFile <> "" Then
            If Len(PictureFile) > 4 Then
                If LCase(Right(PictureFile, 4)) <> ".jpg" Then
                    ErrorText = "Invalid picture format, must be .jpg"
                    Translate = 1
                    Exit Function
                End If
            Else
                PictureFile = ""
            End If
        End If

        sTemp = ""
        Dim rl = "To: "
        sTemp = sTemp & "SMS-AccountId:=" & Account & vbCrLf
        sTemp = sTemp & "SMS-SecurityKey:=" & Password & vbCrLf
        With System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' The version parts are concatenated with no separator, so file version 1.2.3 becomes
            ' "123".
            sTemp = sTemp & "SMS-Version:=" & .FileMajorPart & .FileMinorPart & .FileBuildPart & vbCrLf
        End With
        sTemp = sTemp & "SMS-BPID:=0" & vbCrLf
        If PictureFile <> "" Then
            sTemp = sTemp & "SMS-IsMMS:=1" & vbCrLf
        End If
        For i = 1 To RecCnt
            sTemp = sTemp & "SMS-Recp:=" & Rec(i) & vbCrLf
            sTemp = sTemp & "SMS-Recn:=" & RecN(i) & vbCrLf
            ' rl is a readable prefix listing the recipients. With phone "100" and name "Desk" it
            ' becomes "To: 100 (Desk), ".
            rl = rl & Rec(i) & " (" & RecN(i) & "), "
        Next
        rl = rl & vbCrLf & "Message: " & Message & vbCrLf
        sTemp = sTemp & "SMS-Body:=" & Message & vbCrLf
        sTemp = sTemp & "SMS-Name:=" & ReplyAddress & vbCrLf
        ' Only the key:=value block in sTemp is encrypted. The readable rl header stays outside
        ' the Start and End markers.
        TranslatedMessage = rl & "=====Start TxT encryption======" & vbCrLf & MyEncrypt(sTemp) & vbCrLf & "=====End TxT encryption======"
        Translate = 0

    End Function

    ''' <summary>
    ''' Sets the string fields to "" so the empty checks in Translate and Send see "" instead of
    ''' Nothing on a fresh object.
    ''' </summary>
    Private Sub Class_Initialize()
        ErrorText = ""
        Message = ""
        Account = ""
        Password = ""
        RecCnt = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    ''' <summary>
    ''' Reads the input two hex digits at a time into bytes, so "0A" becomes 10. It then subtracts
    ''' the code of the current key character from each byte, cycling through the key as MyEncrypt
    ''' does.
    ''' </summary>
    Public Function MyDecrypt(ByRef inpw)
        Dim i, sintmp, iteration
        Dim bytes() As Byte

        Dim inpw1 = inpw



        iteration = 1
        Dim lTemp = Len(inpw1)
        ReDim bytes((lTemp \ 2) - 1)
        For i = 1 To lTemp Step 2
            bytes(i \ 2) = CType("&H" & Mid(inpw1, i, 2), Byte)
        Next
        inpw1 = System.Text.Encoding.Unicode.GetString(bytes)
        iteration = 1
        sintmp = ""
        For i = 0 To UBound(bytes)
            sintmp = sintmp & Chr(bytes(i) - Asc(Mid(passwd, iteration, 1)))
            iteration = iteration + 1
            If iteration > numch Then iteration = 1
        Next
        MyDecrypt = sintmp
        Exit Function

    End Function

    Public Function MyEncrypt(ByRef inpw)
        Dim i, sintmp, iteration


        iteration = 1
        Dim ths = ""
        For i = 1 To Len(inpw)
            ' Adds the code of the current key character to each input character's code. For
            ' example, "A" (65) with a key character of code 50 gives character 115.
            ths = ths & Chr(Asc(Mid(inpw, i, 1)) + Asc(Mid(passwd, iteration, 1)))
            iteration = iteration + 1
            If iteration > numch Then iteration = 1
        Next
        '==== put in hex 06/07 
        sintmp = ""
        For i = 1 To Len(ths)
            ' Hex writes each code with no leading zeros, so 115 becomes "73" and a code under 16
            ' becomes a single digit.
            sintmp = sintmp & Hex(Asc(Mid(ths, i, 1)))
        Next
        MyEncrypt = sintmp
    End Function

End Class
