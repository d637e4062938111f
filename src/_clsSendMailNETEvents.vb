''' <summary>
''' COM dispatch event interface that clsSendMail exposes as its event source, so COM clients can
''' handle its send-success, SMTP-error and failed-recipient events, which are bound by the fixed
''' DispIds below.
''' </summary>
<System.Runtime.InteropServices.Guid("A10C1A4D-A264-4B95-A841-E83C3F1303B3")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _clsSendMailNETEvents
    <System.Runtime.InteropServices.DispId(1)>
    Sub SendSuccesful()
    <System.Runtime.InteropServices.DispId(2)>
    Sub SMTPException(ByVal SourceCode As Integer, ByVal Message As String)
    <System.Runtime.InteropServices.DispId(3)>
    Sub FailedReceipients(ByVal ReceipientsList() As String)
    ''' <summary>
    ''' clsSendMail raises this with the same failed-recipient array as DispId 3, but passes it by
    ''' reference.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(4)>
    Sub FailedReceipients2(ByRef ReceipientsList() As String)
End Interface
