''' <summary>
''' RSClient as a host uses it, one test for each thing the host does, with the rules and
''' error paths it rests on. Each test that connects has a port number of its own.
''' </summary>
Public Class RSClientTests

    ''' <summary>
    ''' Connects oClient to a device on its port, runs the test, and quits in a Finally: the
    ''' client's threads are foreground threads and would hold the test run open.
    ''' </summary>
    Private Shared Sub Connected(ByVal oClient As ISerialClient, ByVal fTest As Action(Of Device))
        ' The Device must exist before Connect because it creates the COMn link for this port
        ' number. It is disposed after the Finally has run Quit, and disposing it removes the
        ' link.
        Using oDevice As New Device(oClient.Port)
            Try
                Assert.True(oClient.Connect())
                fTest(oDevice)
            Finally
                oClient.Quit()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Polls fDone every 10 ms for a little over three seconds and returns False on timeout. This
    ''' lets assertions on work done by the client's threads fail instead of hanging.
    ''' </summary>
    Private Shared Function Until(ByVal fDone As Func(Of Boolean)) As Boolean
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Do Until fDone()
            If oWatch.ElapsedMilliseconds > 3000 Then Return False
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Private Shared Function Text(ByVal sData() As Byte) As String
        Return Encoding.ASCII.GetString(sData)
    End Function

    <Fact>
    Public Sub ConnectSetsTheLineOfTheDevice()
        ' Seven data bits with even parity and two stop bits. Through stty, the test checks the
        ' speed, the two stop bits, and that the line is non-canonical without echo.
        Dim oClient As New RSClient With {.Port = 3, .Speed = 19200, .DataBits = 7, .Parity = RSClient.eParity.EVENPARITY, .StopBits = RSClient.eStopBits.TWOSTOPBITS}
        Dim iConnected As Integer
        ' One handler adds 1 and the other adds 10, so a total of 11 proves that Connect raised
        ' RSClient's own Connected and the interface's Connected once each.
        AddHandler oClient.Connected, Sub() iConnected += 1
        AddHandler CType(oClient, ISerialClient).Connected, Sub() iConnected += 10
        Connected(oClient,
            Sub(oDevice)
                Assert.Equal(11, iConnected)
                Assert.True(oClient.IsConnected)
                Dim sSettings As String = oDevice.Settings
                Assert.Contains("speed 19200 baud", sSettings)
                Assert.Contains(" cstopb", sSettings)
                Assert.Contains("-icanon", sSettings)
                Assert.Contains("-echo ", sSettings)
                ' Connect on a client that is already open returns False.
                Assert.False(oClient.Connect())
            End Sub)
    End Sub

    <Fact>
    Public Sub ConnectOpensPortsAboveNineAndRefusesAPortWithNoDevice()
        ' Port 12 opens through the COM12 link in the same way as a one-digit port.
        Connected(New RSClient(12), Sub(oDevice) Assert.Contains("-icanon", oDevice.Settings))
        Dim oMissing As New RSClient(8), sMessage As String = Nothing
        AddHandler oMissing.Message, Sub(ByRef oSender As RSClient, ByVal sText As String) sMessage = sText
        ' No device is linked for port 8, so Connect fails. It reports the failure through
        ' Message, prefixed with the class name and port.
        Assert.False(oMissing.Connect())
        Assert.Equal("RSClient(8).Unable to open port 8", sMessage)
        Assert.False(oMissing.IsConnected)
    End Sub

    <Fact>
    Public Sub SendQueuesEveryFormInOrder()
        Dim oClient As New RSClient(4)
        Connected(oClient,
            Sub(oDevice)
                ' The byte, array and string overloads all queue their data. WaitSend waits until
                ' the queue has drained, and the device gets the bytes in call order.
                Assert.True(oClient.Send(CByte(AscW("a"))))
                Assert.True(oClient.Send(New Byte() {AscW("b"), AscW("c")}))
                Assert.True(oClient.Send("de"))
                Assert.True(oClient.WaitSend(2000))
                Assert.Equal("abcde", oDevice.Read(5))
                ' TotalSend is polled with Until instead of being read once, so a count that lags
                ' delivery still passes.
                Assert.True(Until(Function() oClient.TotalSend = 5))
            End Sub)
        ' Connected has already called Quit at this point, so Send refuses and returns False.
        Assert.False(oClient.Send("f"))
    End Sub

    <Fact>
    Public Sub SendDirectWritesAtOnceOutsideTheQueue()
        Dim oClient As New RSClient(5)
        Connected(oClient,
            Sub(oDevice)
                ' SendDirect writes at once and bypasses the queue, so TotalSend stays at 0.
                Assert.True(oClient.SendDirect(Encoding.ASCII.GetBytes("xyz")))
                Assert.Equal("xyz", oDevice.Read(3))
                Assert.Equal(0, oClient.TotalSend)
            End Sub)
    End Sub

    <Fact>
    Public Sub ReceiveBuffersWhatTheDeviceSends()
        Dim oClient As New RSClient(6)
        Connected(oClient,
            Sub(oDevice)
                oDevice.Write("hello")
                ' Five bytes meet a minimum of 5. A minimum of 6 times out after 100 ms and
                ' returns False.
                Assert.True(oClient.WaitData(2000, 5))
                Assert.False(oClient.WaitData(100, 6))
                Assert.Equal(5, oClient.ReceiveBufferLen)
                ' Peek leaves the bytes in place, so the two Receive calls still get all five in
                ' order and empty the buffer. TotalReceived stays at 5 afterwards.
                Assert.Equal("he", Text(oClient.Peek(2)))
                Assert.Equal("hello", Text(oClient.Peek()))
                Assert.Equal("he", Text(oClient.Receive(2)))
                Assert.Equal("llo", Text(oClient.Receive()))
                Assert.Equal(0, oClient.ReceiveBufferLen)
                Assert.Equal(5, oClient.TotalReceived)
                oDevice.Write("!")
                Assert.True(oClient.WaitData(2000))
            End Sub)
        ' After Quit, Receive and Peek return Nothing, even though the "!" byte was left unread.
        Assert.Null(oClient.Receive())
        Assert.Null(oClient.Peek())
    End Sub

    <Theory>
    <InlineData(True, 7)>
    <InlineData(False, 17)>
    Public Sub ReceivedComesFromTheWorkerOnlyWhenItIsEnabled(ByVal bWorker As Boolean, ByVal iPort As Integer)
        ' Each case gets its own port, 7 or 17, just as every connecting test does.
        Dim oClient As New RSClient(iPort) With {.WorkerEnabled = bWorker}
        Dim iBytes As Integer, sThread As String = Nothing
        ' The handler takes every buffered byte and records the name of the thread that raised the
        ' event. When the worker raises it, that name starts with "Work ".
        AddHandler oClient.Received, Sub(ByRef oSender As RSClient, ByVal iCount As Integer)
                                         sThread = Thread.CurrentThread.Name
                                         iBytes = oSender.Receive.Length
                                     End Sub
        Connected(oClient,
            Sub(oDevice)
                oDevice.Write("abc")
                If bWorker Then
                    Assert.True(Until(Function() iBytes = 3))
                    Assert.StartsWith("Work ", sThread)
                Else
                    ' With the worker off, the bytes still reach the buffer but Received is not
                    ' raised. The 200 ms pause gives a late event time to show up.
                    Assert.True(oClient.WaitData(2000, 3))
                    Thread.Sleep(200)
                    Assert.Equal(0, iBytes)
                End If
            End Sub)
    End Sub

    <Fact>
    Public Sub QuitClosesThePortAndConnectWorksAgain()
        ' oClosing and oRelease hold the client in its closing step. This lets the test check the
        ' state between Quit returning and the port being closed.
        Dim oClient As New RSClient(9), oClosing As New ManualResetEvent(False), oRelease As New ManualResetEvent(False)
        ' Holds the client thread in Closed, before it closes the port.
        AddHandler oClient.Closed,
            Sub()
                oClosing.Set()
                oRelease.WaitOne(3000)
            End Sub
        Connected(oClient,
            Sub(oDevice)
                ' Quit returns True before the port is closed.
                Assert.True(oClient.Quit())
                Assert.True(oClosing.WaitOne(3000))
                ' While the client is still closing, a new Connect returns False.
                Assert.False(oClient.Connect())
                oRelease.Set()
                ' After the release, IsConnected turns False and the device sees nothing holding
                ' the port end. Only then does Connect succeed again on the same object.
                Assert.True(Until(Function() Not oClient.IsConnected AndAlso oDevice.PortClosed))
                Assert.True(oClient.Connect())
                Assert.True(oClient.IsConnected)
            End Sub)
    End Sub

    <Fact>
    Public Sub CarrierFollowsTheOtherEnd()
        Dim oClient As New RSClient(11)
        ' There is no carrier before Connect. After Connect the carrier is up, and it reads False
        ' right after the device end is closed.
        Assert.False(oClient.IsModemCarrier)
        Connected(oClient,
            Sub(oDevice)
                Assert.True(oClient.IsModemCarrier)
                oDevice.HangUp()
                Assert.False(oClient.IsModemCarrier)
            End Sub)
    End Sub

    <Fact>
    Public Sub TimeOutIsNegativeUntilTheDeadlineAndZeroWhenOff()
        ' Setting 10000 starts a deadline, and reading it back gives the time left as a negative
        ' value between -10000 and -1. With 1, the value reads positive 20 ms later, and 0 turns
        ' the timeout off.
        Dim oClient As New RSClient(1) With {.TimeOut = 10000}
        Assert.InRange(oClient.TimeOut, -10000, -1)
        oClient.TimeOut = 1
        Thread.Sleep(20)
        Assert.True(oClient.TimeOut > 0)
        oClient.TimeOut = 0
        Assert.Equal(0, oClient.TimeOut)
    End Sub

    <Fact>
    Public Sub ReadyGetTakesTheTokenOnce()
        ' The ready token starts out set. The first ReadyGet takes it, a second call given 50
        ' fails, and ReadySet puts it back.
        Dim oClient As New RSClient(1)
        Assert.True(oClient.ReadyGet())
        Assert.False(oClient.ReadyGet(50))
        oClient.ReadySet()
        Assert.True(oClient.ReadyGet())
    End Sub

    <Fact>
    Public Sub NothingIsSentOrReceivedBeforeConnect()
        ' Port 1 is never opened, so no device is linked. Every Send overload returns False,
        ' Receive and Peek return Nothing, and WaitData(0) returns False.
        Dim oClient As New RSClient(1)
        Assert.False(oClient.Send(CByte(1)))
        Assert.False(oClient.Send(New Byte() {1}))
        Assert.False(oClient.Send("x"))
        Assert.Null(oClient.Receive())
        Assert.Null(oClient.Peek(1))
        Assert.False(oClient.WaitData(0))
    End Sub

    <Fact>
    Public Sub DebugModeLogsEveryBlockWithThePortPrefix()
        ' With DebugMode on, each block that is queued, sent directly or received is logged as hex
        ' under the port prefix.
        Dim oClient As New RSClient(13) With {.DebugMode = True}, oClosed As New AutoResetEvent(False)
        Dim oMessages As New Concurrent.ConcurrentQueue(Of String), oInterfaceMessages As New Concurrent.ConcurrentQueue(Of String)
        AddHandler oClient.Message, Sub(ByRef oSender As RSClient, ByVal sText As String) oMessages.Enqueue(sText)
        AddHandler CType(oClient, ISerialClient).Message, Sub(ByRef oSender As ISerialClient, ByVal sText As String) oInterfaceMessages.Enqueue(sText)
        AddHandler oClient.Closed, Sub() oClosed.Set()
        Connected(oClient,
            Sub(oDevice)
                oClient.Send("A")
                Assert.Equal("A", oDevice.Read(1))
                oClient.SendDirect(New Byte() {&H42})
                oDevice.Write("C")
                Assert.True(oClient.WaitData(2000))
            End Sub)
        ' Waiting for Closed ensures the messages written while closing have arrived before the
        ' queues are checked.
        Assert.True(oClosed.WaitOne(3000))
        Assert.All(oMessages, Sub(sText) Assert.StartsWith("RSClient(13).", sText))
        ' The hex dump sits on a new line after the label, so "A", "B" and "C" show as 41, 42 and
        ' 43.
        Assert.Contains("RSClient(13).Send:" & vbNewLine & "41", oMessages)
        Assert.Contains("RSClient(13).DirectSend:" & vbNewLine & "42", oMessages)
        Assert.Contains("RSClient(13).Received:" & vbNewLine & "43", oMessages)
        ' Exactly two of the messages end in " killed".
        Assert.Equal(2, oMessages.Where(Function(sText) sText.EndsWith(" killed")).Count)
        ' Both Message events carry the same texts. Sorting them first allows the two queues to
        ' fill in different orders.
        Assert.Equal(oMessages.OrderBy(Function(sText) sText), oInterfaceMessages.OrderBy(Function(sText) sText))
    End Sub

    <Fact>
    Public Sub AHostHoldingTheInterfaceGetsTheSameCallsAndEvents()
        ' The client is held as ISerialClient, so every call and AddHandler in this test goes
        ' through the interface.
        Dim oClient As ISerialClient = New RSClient(14), oEvents As New List(Of String), oClosed As New AutoResetEvent(False)
        AddHandler oClient.Connected, Sub() oEvents.Add("Connected")
        AddHandler oClient.Received, Sub(ByRef oSender As ISerialClient, ByVal iBytes As Integer) oEvents.Add("Received " & iBytes)
        AddHandler oClient.Closed, Sub()
                                       oEvents.Add("Closed")
                                       oClosed.Set()
                                   End Sub
        Connected(oClient,
            Sub(oDevice)
                Assert.True(oClient.Send("ping"))
                Assert.Equal("ping", oDevice.Read(4))
                oDevice.Write("pong")
                ' The Received handler does not take the bytes, so Receive still returns "pong"
                ' afterwards.
                Assert.True(Until(Function() oEvents.Contains("Received 4")))
                Assert.Equal("pong", Text(oClient.Receive()))
            End Sub)
        Assert.True(oClosed.WaitOne(3000))
        ' Connected must be the first event recorded and Closed the last.
        Assert.Equal("Connected", oEvents(0))
        Assert.Equal("Closed", oEvents(oEvents.Count - 1))
    End Sub

End Class
