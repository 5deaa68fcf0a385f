Namespace Global.Velvero.MTMSInterface

    ''' <summary>
    ''' A serial connection as a host program holds it, whatever class drives the port.
    ''' </summary>
    Public Interface ISerialClient

        Property DebugMode() As Boolean
        ''' <summary>
        ''' In RSClient, reading this gives the milliseconds still left before the deadline as a
        ''' negative number, a positive number once the deadline has passed, and zero when the
        ''' timeout is off.
        ''' </summary>
        Property TimeOut() As Long
        Property IsConnected() As Boolean
        Property Name() As String
        Property ConnectionID() As Long
        Property Port() As Integer
        ReadOnly Property TotalReceived() As Long
        ReadOnly Property TotalSend() As Long
        ReadOnly Property ReceiveBufferLen() As Integer
        ReadOnly Property SendBufferLen() As Integer

        Function Connect() As Boolean
        Function Quit() As Boolean
        Function Send(ByVal [sByte] As Byte) As Boolean
        Function Send(ByRef sData() As Byte) As Boolean
        Function Send(ByRef sData As String) As Boolean
        ''' <summary>
        ''' In RSClient this is True once at least bMinBytes bytes wait in the receive buffer within
        ''' iTimeout milliseconds. With five bytes held, WaitData(100, 6) returns False.
        ''' </summary>
        Function WaitData(ByVal iTimeout As Integer, Optional ByVal bMinBytes As Integer = 1) As Boolean
        Function WaitSend(ByVal iTimeout As Integer) As Boolean
        ''' <summary>
        ''' RSClient returns Nothing while it is not connected, which includes after Quit.
        ''' </summary>
        Function Receive() As Byte()
        Function Receive(ByVal iBytes As Integer) As Byte()
        Function Peek() As Byte()
        Function Peek(ByVal iBytes As Integer) As Byte()

        Event Connected(ByRef oSender As ISerialClient)
        Event Message(ByRef oSender As ISerialClient, ByVal sMessage As String)
        ''' <summary>
        ''' RSClient raises Closed on its own thread before it closes the port.
        ''' </summary>
        Event Closed(ByRef oSender As ISerialClient)
        Event Received(ByRef oSender As ISerialClient, ByVal iBytes As Integer)

    End Interface

End Namespace
