Option Compare Text
Imports System.Net.Mail
Imports System.Text

''' <summary>
'''    SendMailToolSet - clsSendMail.vb
''' </summary>
''' <remarks>Send Mail Using SMTP</remarks>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(_clsSendMailNETEvents))>
<System.Runtime.InteropServices.Guid("AE741326-62A7-4E5F-8359-41BB4BE21EBB")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("SAFMailNET.clsSendMail")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class clsSendMail
    Implements IDisposable

    ''' <summary>
    ''' 30000 ms is 30 seconds. It is copied to the client only when the client is first created.
    ''' </summary>
    Private mConnectTimeOut As Integer = 30000
    Private bUseAuthentication As Boolean
    Private mSubject As String = ""
    Private mRecipientName As String = ""
    Private mBodyText As String = ""

#Region "  Event Declarations  "

    ''' <summary>
    ''' The Protected Friend events below share their names with the methods of
    ''' _clsSendMailNETEvents. ComSourceInterfaces links COM sinks to events by those names, so
    ''' renaming an event silently stops COM clients from receiving it.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SendSuccesful_Delegate()
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SMTPException_Delegate(ByVal SourceCode As Integer, ByVal Message As String)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub FailedReceipients_Delegate(ByVal ReceipientsList() As String)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub FailedReceipients2_Delegate(ByRef ReceipientsList() As String)

    ''' <summary>
    ''' Occurs when the SMTP message has been successfully accepted by the server
    ''' </summary>
    Protected Friend Event SendSuccesful As SendSuccesful_Delegate
    ''' <summary>
    ''' Occurs when an SMTPException is raised
    ''' </summary>
    Protected Friend Event SMTPException As SMTPException_Delegate
    ''' <summary>
    ''' Occurs when one or more recipents fail, or the succeed and fail combination
    ''' </summary>
    Protected Friend Event FailedReceipients As FailedReceipients_Delegate
    ''' <summary>
    ''' Occurs when one or more recipents fail, or the succeed and fail combination
    ''' </summary>
    ''' <remarks>This event passes a parameter by referenence, and is compatible with older versions of the application, not designed for .NET applications</remarks>
    Protected Friend Event FailedReceipients2 As FailedReceipients2_Delegate
    ''' <summary>
    ''' Occurs when the SMTP message has been successfully accepted by the server
    ''' </summary>
    ''' <remarks>Use this event for .NET and Asp.NET applications</remarks>
    Public Event SendSuccesfulNET()
    ''' <summary>
    ''' Occurs when an SMTPException is raised
    ''' </summary>
    ''' <remarks>Use this event for .NET and Asp.NET applications</remarks>
    Public Event SMTPExceptionNET(ByVal SourceCode As System.Net.Mail.SmtpStatusCode, ByVal Message As String)
    ''' <summary>
    ''' Occurs when one or more recipents fail, or the succeed and fail combination
    ''' </summary>
    ''' <remarks>Use this event for .NET and Asp.NET applications</remarks>
    Public Event FailedReceipientsNET(ByVal ReceipientsList() As String)
    ''' <summary>
    ''' Occurs when one or more recipents fail, or the succeed and fail combination
    ''' </summary>
    ''' <remarks>This event passes a parameter by referenence, and is compatible with older versions of the application, not designed for .NET applications</remarks>
    Public Event FailedReceipients2NET(ByRef ReceipientsList() As String)

#End Region

#Region "  Object References  "
    ''' <summary>
    ''' System.Net.Mail.SmtpClient object which implements SMTP for sending email
    ''' </summary>
    Private WithEvents mClient As SmtpClient
    ''' <summary>
    ''' System.Net.Mail.MailMessage object which holds the mail message and is sent using the SmtpClient object
    ''' </summary>
    Private mMessage As MailMessage
#End Region

#Region "  Private Fields  "
    ''' <summary>
    ''' Because of Option Compare Text, a letter used as the delimiter matches in either case.
    ''' </summary>
    Private mDelimiter As String = ";"
    Private mFrom As String = ""
    Private mCC As String = ""
    Private mBCC As String = ""
    Private mFromName As String = ""
    Private bReadReceipt As Boolean
    Private mTo As String = ""
    Private mUserName As String = ""
    Private mPassword As String = ""
    Private mPort As Integer = 25
    Private mSMTPServer As String = ""
    Private bUseSSL As Boolean
    Private mAttachment As String = ""
    Private mReplyTo As String = ""
    Private bLogTraffic As Boolean
    Private bUseHTML As Boolean
    Private aFailedRecipients() As String
#End Region

#Region "  Class Properties  "
    ''' <summary>
    ''' Exposes the LastError message of the SMTP Functions
    ''' </summary>
    Public Property LastErrorMessage() As String = ""
    ''' <summary>
    ''' Gets or sets the delimiter used for separating multiple entries in the lists such as attachments and ToList
    ''' </summary>
    Public Property Delimiter() As String
        Get
            Return Me.mDelimiter
        End Get
        Set(ByVal value As String)
            Me.mDelimiter = value
        End Set
    End Property
    ''' <summary>
    ''' Gets of sets the sender email address
    ''' </summary>
    Public Property From() As String
        Get
            Return Me.mFrom
        End Get
        Set(ByVal value As String)
            Me.mFrom = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the name diplayed for the sender
    ''' </summary>
    Public Property FromDisplayName() As String
        Get
            Return Me.mFromName
        End Get
        Set(ByVal value As String)
            Me.mFromName = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating whether a read receipt is requested for the message
    ''' </summary>
    Public Property ReadReceipt() As Boolean
        Get
            Return Me.bReadReceipt
        End Get
        Set(ByVal value As Boolean)
            Me.bReadReceipt = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating if message traffic should be logged 
    ''' </summary>
    Public Property LogTraffic() As Boolean
        Get
            Return Me.bLogTraffic
        End Get
        Set(ByVal value As Boolean)
            Me.bLogTraffic = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating whether message body should contain HTML formated text
    ''' </summary>
    Public Property UseHTML() As Boolean
        Get
            Return Me.bUseHTML
        End Get
        Set(ByVal value As Boolean)
            Me.bUseHTML = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the SMTP Host Server used by the current object instance
    ''' </summary>
    Public Property SMTPHost() As String
        Get
            Return Me.mSMTPServer
        End Get
        Set(ByVal value As String)
            Me.mSMTPServer = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the port number used by the current object instance
    ''' </summary>
    Public Property SMTPPort() As Integer
        Get
            Return Me.mPort
        End Get
        Set(ByVal value As Integer)
            Me.mPort = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value, which determines whether an SSL conection is used by the Client object
    ''' </summary>
    Public Property UseSSL() As Boolean
        Get
            Return Me.bUseSSL
        End Get
        Set(ByVal value As Boolean)
            Me.bUseSSL = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating the time in milliseconds, where the object will timeout waiting for the response
    ''' </summary>
    Public Property ConnectTimeout() As Integer
        Get
            Return Me.mConnectTimeOut
        End Get
        Set(ByVal value As Integer)
            Me.mConnectTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating if the object should authenticate the object before sending the message
    ''' </summary>
    Public Property UseAuthentication() As Boolean
        Get
            Return Me.bUseAuthentication
        End Get
        Set(ByVal value As Boolean)
            Me.bUseAuthentication = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the username used to authenticate against the SMTP server
    ''' </summary>
    Public Property Username() As String
        Get
            Return Me.mUserName
        End Get
        Set(ByVal value As String)
            Me.mUserName = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the password used to authenticate against the SMTP server
    ''' </summary>
    Public Property Password() As String
        Get
            Return Me.mPassword
        End Get
        Set(ByVal value As String)
            Me.mPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets CC Recipients for the message in a delimited format
    ''' </summary>
    Public Property CcRecipient() As String
        Get
            Return Me.mCC
        End Get
        Set(ByVal value As String)
            Me.mCC = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets BCC Recipients for the message in a delimited format
    ''' </summary>
    Public Property BccRecipient() As String
        Get
            Return Me.mBCC
        End Get
        Set(ByVal value As String)
            Me.mBCC = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets addresses the Recipient should reply to for this message
    ''' </summary>
    Public Property ReplyToAddress() As String
        Get
            Return Me.mReplyTo
        End Get
        Set(ByVal value As String)
            Me.mReplyTo = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets one or more attachments for the message in a delimited format
    ''' </summary>
    Public Property Attachment() As String
        Get
            Return Me.mAttachment
        End Get
        Set(ByVal value As String)
            Me.mAttachment = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Subject line for the current message
    ''' </summary>
    Public Property Subject() As String
        Get
            Return Me.mSubject
        End Get
        Set(ByVal value As String)
            Me.mSubject = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the email address of the message Recipient
    ''' </summary>
    Public Property Recipient() As String
        Get
            Return Me.mTo
        End Get
        Set(ByVal value As String)
            Me.mTo = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the name of the message Recipient
    ''' </summary>
    Public Property RecipientDisplayName() As String
        Get
            Return Me.mRecipientName
        End Get
        Set(ByVal value As String)
            Me.mRecipientName = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the body text for the current message
    ''' </summary>
    Public Property BodyText() As String
        Get
            Return Me.mBodyText
        End Get
        Set(ByVal value As String)
            Me.mBodyText = value
        End Set
    End Property

#End Region

#Region "  Functions and Subs  "

    ''' <summary>
    ''' Validates a sting is a valid email address format
    ''' </summary>
    ''' <param name="mFromMail">Email address to validate</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Does not guarantee if Mailbox or Domain exists</remarks>
    Public Shared Function IsValidEmailAddress(ByVal mFromMail As String) As Boolean
        Try
            ' The constructor throws for Nothing, for an empty string and for malformed text. "Ann
            ' <a@x>" is accepted.
            Dim address As New MailAddress(mFromMail)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    '''   Sends the SMTPMailMessage, optionally notifying the SMTP Client when the message is sent
    ''' </summary>
    ''' <returns>A Boolean value indicating if the messages was successfully submitted to the 
    ''' SMTP Server. This may not mean the message was successfully delivered when a single list
    ''' of recipients was specified and one or more failures have occured</returns>
    ''' <remarks>This function will appropriately raise events for error handeling, so this function can be used in a Sub-wrapper, allowing this to perform as a Sub or Function, returning True or False
    ''' If one or more recipients fail to accept the message, the failed events are fired with an array of the recipients that failed.</remarks>
    Public Function Send() As Boolean
        'Configure Client 
        Dim toRecips() As String
        Dim toNames() As String
        Dim numRecips As Integer = 0

        Try
            ' The client is built and configured only on the first Send. Later changes to
            ' SMTPHost, SMTPPort, UseSSL or ConnectTimeout have no effect on this instance.
            If mClient Is Nothing Then
                'Initialize Mail Client if MailClient is Nothing, which initializes Mail Client
                mClient = New SmtpClient
                mClient.DeliveryMethod = SmtpDeliveryMethod.Network
                mClient.EnableSsl = bUseSSL
                mClient.Host = mSMTPServer
                mClient.Port = mPort
                mClient.Timeout = mConnectTimeOut
            End If

            ' When authentication is on, credentials are replaced on every call. When it is off,
            ' the reused client keeps whatever credentials it already holds.
            If bUseAuthentication Then
                mClient.Credentials = New System.Net.NetworkCredential(mUserName, mPassword)
            End If

            'Create Message Object 
            mMessage = New MailMessage()
            'Set Sender
            If mFrom <> "" Then
                ' Without a display name the address stands as its own name.
                Dim maFrom As New MailAddress(mFrom, If(mFromName = "", mFrom, mFromName), Encoding.UTF8)

                mMessage.From = maFrom
            End If

            If mTo <> "" Then
                Dim maTo As MailAddress
                ' Every entry must be a valid address. A trailing delimiter, as in "a@x;", yields
                ' an empty entry, which makes MailAddress throw and sends control to the setup
                ' handler below.
                toRecips = Split(mTo, mDelimiter, , CompareMethod.Text)

                If mRecipientName <> "" Then
                    toNames = Split(mRecipientName, mDelimiter, , CompareMethod.Text)
                Else
                    toNames = toRecips
                End If

                'If Recipient names are specified in a delimited string, and it's in the same order as the recipients, process as pairs
                If toNames.GetLength(0) = toRecips.GetLength(0) Then
                    For i As Integer = 0 To toRecips.GetUpperBound(0)
                        maTo = New MailAddress(toRecips(i), toNames(i), Encoding.UTF8)
                        mMessage.To.Add(maTo)
                    Next
                Else
                    'Either there are no names specifised, or less or more than addresses listed, so process them using 
                    'whats avialable, either the email address, or the recipient name. 
                    For i As Integer = 0 To toRecips.GetUpperBound(0)
                        ' Exactly one name is used for every address. For example, three addresses
                        ' with "Team" all show as Team. Any other mismatch falls back to the
                        ' address as its own display name.
                        maTo = New MailAddress(toRecips(i), If(toNames.GetLength(0) = 1, mRecipientName, toRecips(i)))
                        mMessage.To.Add(maTo)
                    Next

                End If

            End If

            If mCC <> "" Then
                toRecips = Split(mCC, mDelimiter, , CompareMethod.Text)
                For i As Integer = 0 To toRecips.GetUpperBound(0)
                    ' MailAddressCollection.Add parses its string, so an entry may itself hold
                    ' several comma-separated addresses.
                    mMessage.CC.Add(toRecips(i))
                Next
            End If

            If mBCC <> "" Then
                toRecips = Split(mBCC, mDelimiter, , CompareMethod.Text)
                For i As Integer = 0 To toRecips.GetUpperBound(0)
                    mMessage.Bcc.Add(toRecips(i))
                Next
            End If

            If mAttachment <> "" Then
                toRecips = Split(mAttachment, mDelimiter, , CompareMethod.Text)
                For i As Integer = 0 To toRecips.GetUpperBound(0)
                    ' Each entry is a file path. A missing file throws during setup and is
                    ' rethrown to the caller.
                    mMessage.Attachments.Add(New Net.Mail.Attachment(toRecips(i)))
                Next
            End If

            mMessage.Body = mBodyText
            mMessage.BodyEncoding = Encoding.UTF8

            If bReadReceipt Then
                ' The receipt is requested to the sender address, whatever the reply-to list
                ' holds.
                mMessage.Headers.Add("Disposition-Notification-To", mFrom)
            End If

            mMessage.IsBodyHtml = bUseHTML

            If mReplyTo <> "" Then
                toRecips = Split(mReplyTo, mDelimiter, , CompareMethod.Text)
                For i As Integer = 0 To toRecips.GetUpperBound(0)
                    Dim ma As New MailAddress(toRecips(i))
                    mMessage.ReplyToList.Add(ma)
                Next
            End If

            ' When From is empty, both From and Sender stay Nothing.
            mMessage.Sender = mMessage.From
            mMessage.Subject = mSubject
            mMessage.SubjectEncoding = Encoding.UTF8

            ' The previous error is cleared only once the message has been built without error.
            LastErrorMessage = ""

            ' This total of To, CC and BCC is what the recipient-failure handlers compare against
            ' to decide partial success.
            numRecips = mMessage.To.Count + mMessage.CC.Count + mMessage.Bcc.Count
        Catch ex As Exception
            ' Setup failures are reported with code 0, meaning the server was never contacted.
            ' Throw then rethrows, so the caller gets the exception instead of a return value, and
            ' no success event fires.
            Send = False
            LastErrorMessage = ex.Message
            RaiseEvent SMTPException(0, LastErrorMessage)
            RaiseEvent SMTPExceptionNET(0, LastErrorMessage)
            ' Closes the attachment files already opened for this message.
            If mMessage IsNot Nothing Then
                mMessage.Dispose()
            End If
            Throw
        End Try

        ' Catch order matters: SmtpFailedRecipientsException derives from
        ' SmtpFailedRecipientException, which derives from SmtpException. Each must be caught
        ' before its base type, or the more specific handler is never reached.
        Try
            'Send Mail
            mClient.Send(mMessage)
            Send = True
        Catch sEx As Net.Sockets.SocketException
            ' Only LastErrorMessage is set for socket and web errors. No event is raised, and Send
            ' keeps its default of False.
            LastErrorMessage = sEx.Message
        Catch wEx As System.Net.WebException
            LastErrorMessage = wEx.Message
        Catch sfrEx As System.Net.Mail.SmtpFailedRecipientsException

            'One or more recipients failed,
            'so raise the event with failed receipients
            LastErrorMessage = sfrEx.Message

            ' There is one slot per rejected recipient. The array keeps the last failure list
            ' until the next failing send replaces it.
            ReDim aFailedRecipients(sfrEx.InnerExceptions.Length - 1)

            For i As Integer = 0 To sfrEx.InnerExceptions.Length - 1
                ' Each failure adds a line of the form "<server message>, <address>".
                LastErrorMessage &= ControlChars.NewLine & sfrEx.InnerExceptions(i).Message & ", " & sfrEx.InnerExceptions(i).FailedRecipient
                aFailedRecipients(i) = sfrEx.InnerExceptions(i).FailedRecipient
            Next

            RaiseEvent SMTPException(sfrEx.StatusCode, LastErrorMessage)
            RaiseEvent SMTPExceptionNET(sfrEx.StatusCode, LastErrorMessage)
            ' aFailedRecipients is a field passed ByRef, so a COM handler that reassigns the array
            ' also changes what FailedReceipientsNET receives next.
            RaiseEvent FailedReceipients(aFailedRecipients)
            RaiseEvent FailedReceipients2(aFailedRecipients)
            RaiseEvent FailedReceipientsNET(aFailedRecipients)
            RaiseEvent FailedReceipients2NET(aFailedRecipients)

            ' A partial failure still counts as sent. For example, with 3 recipients across To, CC
            ' and BCC and 2 rejected, this returns True and SendSuccesful is raised too. It
            ' returns False only when all 3 are rejected.
            If sfrEx.InnerExceptions.Length < numRecips Then
                Send = True
            Else
                Send = False
            End If

        Catch sfEx As System.Net.Mail.SmtpFailedRecipientException
            'Single Recipient Failure
            LastErrorMessage = sfEx.Message & ControlChars.NewLine &
                            sfEx.FailedRecipient

            If sfEx.InnerException IsNot Nothing Then
                LastErrorMessage &= ControlChars.NewLine &
                                sfEx.InnerException.Message
            End If

            RaiseEvent SMTPException(sfEx.StatusCode, LastErrorMessage)
            RaiseEvent SMTPExceptionNET(sfEx.StatusCode, LastErrorMessage)
            ReDim aFailedRecipients(0)
            aFailedRecipients(0) = sfEx.FailedRecipient
            RaiseEvent FailedReceipients(aFailedRecipients)
            RaiseEvent FailedReceipients2(aFailedRecipients)
            RaiseEvent FailedReceipientsNET(aFailedRecipients)
            RaiseEvent FailedReceipients2NET(aFailedRecipients)

            ' With a single rejected address, the send is reported as successful whenever the
            ' message had other recipients. For example, To a@x and CC b@x with b@x rejected
            ' returns True.
            If numRecips > 1 Then
                Send = True
            Else
                Send = False
            End If

        Catch smEx As SmtpException
            'Other SMTP Errors which can not be handeled
            LastErrorMessage = smEx.Message

            If smEx.InnerException IsNot Nothing Then
                LastErrorMessage &= ControlChars.NewLine &
                                smEx.InnerException.Message
            End If

            RaiseEvent SMTPException(smEx.StatusCode, LastErrorMessage)
            RaiseEvent SMTPExceptionNET(smEx.StatusCode, LastErrorMessage)
            Send = False

        Catch ex As Exception
            'Other Exceptions not handled above
            LastErrorMessage = ex.Message


            If ex.InnerException IsNot Nothing Then
                LastErrorMessage &= ControlChars.NewLine &
                                ex.InnerException.Message
            End If

            RaiseEvent SMTPException(SmtpStatusCode.GeneralFailure, LastErrorMessage)
            RaiseEvent SMTPExceptionNET(SmtpStatusCode.GeneralFailure, LastErrorMessage)
            Send = False

        Finally
            'Cleanup any lingering attachments
            If mMessage.Attachments.Count > 0 Then
                For Each att As Net.Mail.Attachment In mMessage.Attachments
                    att.Dispose()
                Next
            End If
        End Try

        ' This also fires on the partial successes above, after the failure events.
        If Send Then
            'Notify calling program that the message was successful if send is True
            RaiseEvent SendSuccesful()
            RaiseEvent SendSuccesfulNET()
        End If
    End Function
#End Region

#Region "  IDisposable Support  "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' This is Nothing if Send never ran. Only the message from the latest Send is held
                ' here.
                If mMessage IsNot Nothing Then
                    mMessage.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
