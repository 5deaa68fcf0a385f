''' <summary>
''' A host's part: opens port n, sends a text, prints what the device sends back, and quits.
''' Usage: mono RSClientExample.exe PORT TEXT
''' </summary>
Module Program

    Function Main(ByVal sArgs() As String) As Integer
        Dim oClient As New RSClient(CInt(sArgs(0)))
        AddHandler oClient.Message, Sub(ByRef oSender As RSClient, ByVal sMessage As String) Console.WriteLine(sMessage)

        If Not oClient.Connect() Then
            Console.WriteLine("Could not connect to port " & oClient.Port)
            Return 1
        End If
        Try
            oClient.Send(sArgs(1))
            ' Waits up to two seconds for the answer, then until it has paused for 200 ms.
            If oClient.WaitData(2000) Then
                Do While oClient.WaitData(200, oClient.ReceiveBufferLen + 1) : Loop
            End If
            Console.WriteLine("Received: " & System.Text.Encoding.Default.GetString(oClient.Receive()))
        Finally
            oClient.Quit()
        End Try
        Return 0
    End Function

End Module
