Imports Mellaria.SAF.SAFMailNET

''' <summary>
''' Sends one message with clsSendMail. Each argument is Property=Value and is set by name, as a
''' late-bound caller sets it, for example SMTPHost=127.0.0.1 SMTPPort=2525 From=me@example.com
''' "Recipient=a@example.com;b@example.com" Subject=Hello BodyText=Hi Attachment=notes.txt
''' </summary>
Module Program
    Private WithEvents Mail As New clsSendMail

    Function Main(args As String()) As Integer
        For Each arg In args
            ' Splitting with a count of 2 keeps every later "=" in the value, so "BodyText=a=b"
            ' sets BodyText to "a=b".
            Dim pair = arg.Split("="c, 2)
            ' CallType.Let sets the property whose name is pair(0) at run time, so any settable
            ' property can be given on the command line without code for each name.
            CallByName(Mail, pair(0), CallType.Let, pair(1))
        Next

        ' The sender is checked before Send, so a bad From ends with exit code 1 and no
        ' connection.
        If Not clsSendMail.IsValidEmailAddress(Mail.From) Then
            Console.WriteLine("The sender address is not valid: " & Mail.From)
            Return 1
        End If

        ' sent stays False when Send throws, so the Catch path also returns 1.
        Dim sent As Boolean
        Try
            sent = Mail.Send()
            Console.WriteLine("Send returned " & sent)
            Console.WriteLine("LastErrorMessage: " & Mail.LastErrorMessage)
        Catch ex As Exception
            Console.WriteLine("Send failed: " & ex.Message)
        End Try
        Return If(sent, 0, 1)
    End Function

    Private Sub Mail_SendSuccesfulNET() Handles Mail.SendSuccesfulNET
        Console.WriteLine("SendSuccesfulNET")
    End Sub

    Private Sub Mail_SMTPExceptionNET(SourceCode As Net.Mail.SmtpStatusCode, Message As String) Handles Mail.SMTPExceptionNET
        ' Both the number and the enum name are printed, for example "550 (MailboxUnavailable)".
        Console.WriteLine("SMTPExceptionNET " & CInt(SourceCode) & " (" & SourceCode.ToString() & "): " & Message)
    End Sub

    Private Sub Mail_FailedReceipientsNET(ReceipientsList() As String) Handles Mail.FailedReceipientsNET
        Console.WriteLine("FailedReceipientsNET: " & String.Join(", ", ReceipientsList))
    End Sub
End Module
