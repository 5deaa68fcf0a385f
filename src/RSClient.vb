' Drives a Windows serial port through kernel32 calls behind the ISerialClient contract. Connect
' opens and configures the port, then StartThreads launches a client thread and, optionally, a
' worker thread. The client thread moves incoming bytes into oReceiveBuf and signals oWorkerEvent,
' and it writes out bytes that Send queued in oSendBuf. The worker thread raises Received for
' buffered data. bQuit governs every loop: Quit only sets it and wakes the client thread, which
' then stops the worker, raises Closed, closes the handle and finally clears bConnected.
Imports System.Threading

Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

Public Class RSClient
    Implements ISerialClient


#Region " Declarations "

    ''' <summary>
    ''' Win32 access, creation and flag values for CreateFile; Connect treats INVALID_HANDLE_VALUE
    ''' as the failed-open result.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const GENERIC_EXECUTE As Integer = &H20000000
    Private Const GENERIC_ALL As Integer = &H10000000
    Private Const CREATE_NEW As Integer = 1
    Private Const CREATE_ALWAYS As Integer = 2
    Private Const OPEN_EXISTING As Integer = 3
    Private Const OPEN_ALWAYS As Integer = 4
    Private Const TRUNCATE_EXISTING As Integer = 5
    Private Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Private Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    Private Const FILE_FLAG_RANDOM_ACCESS As Integer = &H10000000
    Private Const FILE_FLAG_SEQUENTIAL_SCAN As Integer = &H8000000
    Private Const FILE_FLAG_DELETE_ON_CLOSE As Integer = &H4000000
    Private Const FILE_FLAG_BACKUP_SEMANTICS As Integer = &H2000000
    Private Const FILE_FLAG_POSIX_SEMANTICS As Integer = &H1000000
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    ''' <summary>
    ''' Passed ByRef to ReadFile and WriteFile through Com0Read and Com0Write, which nothing in the
    ''' class assigns, so they stay zeroed.
    ''' </summary>
    Private Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure

    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    ''' <summary>
    ''' Filled by ClearCommError; cbInQue is the count of bytes waiting in the driver's input queue.
    ''' </summary>
    Private Structure COMSTAT
        Dim fBitFields As COMSTATFlags
        Dim cbInQue As Integer
        Dim cbOutQue As Integer
    End Structure

    Private Enum COMSTATFlags
        fCtsHold = &H1
        fDsrHold = &H2
        fRlsdHold = &H4
        fXoffHold = &H8
        fXoffSent = &H10
        fEof = &H20
        fTxim = &H40
        fReserved = &H80
    End Enum

    ''' <summary>
    ''' Mirrors the Win32 DCB layout, with the packed flag bits in fBitFields; Connect reads the
    ''' current state into it, edits it and writes it back.
    ''' </summary>
    Private Structure DCB
        Dim DCBlength As Integer
        Dim BaudRate As Integer
        Dim fBitFields As DCBFlags
        Dim wReserved As Short
        Dim XonLim As Short
        Dim XoffLim As Short
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short
    End Structure

    ''' <summary>
    ''' fDtrControl and fRtsControl are the low bits of two-bit Win32 fields, so setting only them
    ''' selects the value 1, the enable mode for DTR and RTS.
    ''' </summary>
    Private Enum DCBFlags
        fBinary = &H1
        fParity = &H2
        fOutxCtsFlow = &H4
        fOutxDsrFlow = &H8
        fDtrControl = &H10
        fDsrSensitivity = &H40
        fTXContinueOnXoff = &H80
        fOutX = &H100
        fInX = &H200
        fErrorChar = &H400
        fNull = &H800
        fRtsControl = &H1000
        fAbortOnError = &H4000
        fDummy2 = &H8000
    End Enum

    ''' <summary>
    ''' Byte values copied straight into DCB.Parity, so they must match the Win32 parity codes.
    ''' </summary>
    Public Enum eParity As Byte
        NOPARITY = 0
        ODDPARITY = 1
        EVENPARITY = 2
        MARKPARITY = 3
        SPACEPARITY = 4
    End Enum

    ''' <summary>
    ''' Copied into DCB.StopBits: 0 is one stop bit, 1 is one and a half, 2 is two.
    ''' </summary>
    Public Enum eStopBits As Byte
        ONESTOPBIT = 0
        ONE5STOPBITS = 1
        TWOSTOPBITS = 2
    End Enum

    ''' <summary>
    ''' Bit masks for the value GetCommModemStatus returns; IsModemCarrier tests MS_RLSD_ON, the
    ''' carrier-detect line.
    ''' </summary>
    Private Const MS_CTS_ON As Long = &H10
    Private Const MS_DSR_ON As Long = &H20
    Private Const MS_RING_ON As Long = &H40
    Private Const MS_RLSD_ON As Long = &H80

    ''' <summary>
    ''' Handles travel as 32-bit Integers, and CreateFile is bound to its ANSI form.
    ''' </summary>
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function GetCommState Lib "kernel32" (ByVal nCid As Integer, ByRef lpDCB As DCB) As Integer
    Private Declare Function SetCommState Lib "kernel32" (ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function GetCommModemStatus Lib "kernel32" (ByVal hFile As Integer, ByRef lpModemStat As Integer) As Integer
    Private Declare Function ClearCommError Lib "kernel32" (ByVal hFile As Integer, ByVal lpErrors As Integer, ByRef lpStat As COMSTAT) As Integer
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByVal lpNumberOfBytesRead As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByVal lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer

    Private Com0Read As OVERLAPPED
    Private Com0Write As OVERLAPPED

    ''' <summary>
    ''' Set by Connect and reset to 0 whenever the port is closed, by a failed Connect or by
    ''' ThreadClient.
    ''' </summary>
    Private iComHandle As Integer
    Private iComPort As Integer

    Private oThread As Thread
    Private oThreadWork As Thread
    ''' <summary>
    ''' Read only in StartThreads, so changing it affects the next connection, not the running one.
    ''' </summary>
    Private bWorkerEnabled As Boolean = True

    ''' <summary>
    ''' Starts True, so Send, Receive and Peek refuse work before the first Connect; Connect
    ''' requires it True and StartThreads clears it.
    ''' </summary>
    Private bQuit As Boolean = True
    Private oSendBuf As BufferAllocated = New BufferAllocated(256)
    Private oReceiveBuf As BufferAllocated = New BufferAllocated(256)
    ''' <summary>
    ''' Milliseconds the client thread waits on oCommEvent when it has nothing to read or send; read
    ''' on each idle pass, so changes apply to a running thread.
    ''' </summary>
    Private iPollDelay As Integer = 100
    Private iSpeed As Integer = 9600
    Private iParity As eParity = eParity.NOPARITY
    Private iStopBits As eStopBits = eStopBits.ONESTOPBIT
    Private iDataBits As Byte = 8
    Private bDebugMode As Boolean = False

    Private lTotalReceived As Long = 0
    Private lTotalSend As Long = 0
    Private sName As String = "Client"
    Private lConnectionID As Long
    Private bConnected As Boolean
    Private lTimeOut As Long = 0

    ''' <summary>
    ''' oReadyEvent starts signaled and is used only by ReadyGet and ReadySet; oWorkerEvent wakes
    ''' ThreadWorker; oCommEvent cuts short the client thread's idle wait.
    ''' </summary>
    Private oReadyEvent As New AutoResetEvent(True)
    Private oWorkerEvent As New AutoResetEvent(False)
    Private oCommEvent As New AutoResetEvent(False)

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The port number becomes the device name "COM" plus the number when Connect runs.
    ''' </summary>
    Public Sub New(ByVal iPort As Integer)
        iComPort = iPort
    End Sub

#End Region

#Region " I/O Procedures "

    ''' <summary>
    ''' ClearCommError fills lpStat, and the input-queue count cbInQue is returned.
    ''' </summary>
    Private Function APIReadBufferCount(ByVal hCom0 As Integer) As Integer
        Dim lpStat As COMSTAT
        Dim lpErrors As Integer

        ClearCommError(hCom0, lpErrors, lpStat)
        APIReadBufferCount = lpStat.cbInQue
    End Function

    ''' <summary>
    ''' Caps the request at the bytes already queued, so ReadFile asks only for data that is there.
    ''' For example, iLen 8192 with 37 queued reads 37 and returns 37. The result is the capped
    ''' count, or 0 when ReadFile reports failure.
    ''' </summary>
    Private Function APIReadCom(ByVal hCom0 As Integer, ByRef sBuffer() As Byte, ByVal iLen As Integer) As Integer
        Dim nNumberOfBytesToRead As Integer
        Dim iBufferCount As Integer

        nNumberOfBytesToRead = iLen
        iBufferCount = APIReadBufferCount(hCom0)

        If (nNumberOfBytesToRead > iBufferCount) Then nNumberOfBytesToRead = iBufferCount

        Dim lpNumberOfBytesRead As Integer = 0


        If (ReadFile(hCom0, sBuffer, nNumberOfBytesToRead, lpNumberOfBytesRead, Com0Read) = 0) Then
            APIReadCom = 0
            Exit Function
        End If

        APIReadCom = nNumberOfBytesToRead
    End Function

    ''' <summary>
    ''' Writes the whole array on the calling thread; the result is the array length, and
    ''' WriteFile's return value is not consulted.
    ''' </summary>
    Private Function APIWriteCom(ByVal hCom0 As Integer, ByVal sBuffer() As Byte) As Integer
        Dim nNumberOfBytesToWrite As Integer
        Dim lpNumberOfBytesWritten As Integer = 0

        nNumberOfBytesToWrite = sBuffer.Length

        WriteFile(hCom0, sBuffer, nNumberOfBytesToWrite, lpNumberOfBytesWritten, Com0Write)
        APIWriteCom = nNumberOfBytesToWrite
    End Function

#End Region

#Region " Logging "

    ''' <summary>
    ''' Prefixes the port number and raises both the public and the interface Message events, so
    ''' listeners attached through either type see it.
    ''' </summary>
    Private Sub LogWrite(ByVal sMessage As String)
        Dim sTmp As String

        sTmp = "RSClient(" & iComPort & ")." & sMessage
        RaiseEvent Message(Me, sTmp)
        RaiseEvent ISerialClient_Message(Me, sTmp)
    End Sub

    Private Sub DebugWrite(ByVal sMessage As String)
        If Not bDebugMode Then Exit Sub
        LogWrite(sMessage)
    End Sub

#End Region

#Region " Admin Properties "

    Public Property WorkerEnabled() As Boolean
        Get
            Return bWorkerEnabled
        End Get
        Set(ByVal bValue As Boolean)
            bWorkerEnabled = bValue
        End Set
    End Property

    ''' <summary>
    ''' Because the event auto-resets, a True result consumes the signal and the next call waits
    ''' until ReadySet; the default timeout of 0 just tests the current state.
    ''' </summary>
    Public Function ReadyGet(Optional ByVal iTimeout As Integer = 0) As Boolean
        Return (oReadyEvent.WaitOne(iTimeout, False))
    End Function
    Public Sub ReadySet()
        oReadyEvent.Set()
    End Sub
    Public Property DebugMode() As Boolean Implements ISerialClient.DebugMode
        Get
            DebugMode = bDebugMode
        End Get
        Set(ByVal bValue As Boolean)
            bDebugMode = bValue
        End Set
    End Property

    Public Property TimeOut() As Long Implements ISerialClient.TimeOut
        Get
            If (lTimeOut = 0) Then Return (0)
            ' lTimeOut holds an absolute deadline in milliseconds. The getter returns the
            ' milliseconds past the deadline and is negative while time remains. For example,
            ' setting 5000 at 1,000,000 ms stores 1,005,000, and reading at 1,002,000 gives
            ' -3000. A value of 0 disables the timeout.
            Return ((Now.Ticks \ TimeSpan.TicksPerMillisecond) - lTimeOut)
        End Get
        Set(ByVal lValue As Long)
            If (lValue = 0) Then
                lTimeOut = 0
            Else
                lTimeOut = (Now.Ticks \ TimeSpan.TicksPerMillisecond) + lValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter writes the flag directly: Connect refuses while it is True, and WaitSend gives up
    ''' once it is False.
    ''' </summary>
    Public Property IsConnected() As Boolean Implements ISerialClient.IsConnected
        Get
            Return bConnected
        End Get
        Set(ByVal bValue As Boolean)
            bConnected = bValue
        End Set
    End Property

    Public ReadOnly Property IsModemCarrier() As Boolean
        Get
            ' Any exception maps to False, so a failed query looks the same as an absent carrier.
            Try
                Dim iModemStat As Integer = 0

                'Check our connection state first
                If Not bConnected Then Return (False)

                'Get the present modem state
                If (GetCommModemStatus(iComHandle, iModemStat) = 0) Then
                    Return (False)
                End If
                'We are connected if Carrier Detect state is available
                Return (iModemStat And MS_RLSD_ON) <> 0

            Catch ex As Exception : Return False : End Try
        End Get
    End Property

    Public Property Name() As String Implements ISerialClient.Name
        Get
            Return (sName)
        End Get
        Set(ByVal sValue As String)
            sName = sValue
        End Set
    End Property

    Public Property ConnectionID() As Long Implements ISerialClient.ConnectionID
        Get
            Return (lConnectionID)
        End Get
        Set(ByVal lValue As Long)
            lConnectionID = lValue
        End Set
    End Property

    ''' <summary>
    ''' The new number is used in log prefixes at once, but it opens a port only at the next
    ''' Connect.
    ''' </summary>
    Public Property Port() As Integer Implements ISerialClient.Port
        Get
            Return (iComPort)
        End Get
        Set(ByVal iPort As Integer)
            iComPort = iPort
        End Set
    End Property

    Public ReadOnly Property TotalReceived() As Long Implements ISerialClient.TotalReceived
        Get
            Return lTotalReceived
        End Get
    End Property

    Public ReadOnly Property TotalSend() As Long Implements ISerialClient.TotalSend
        Get
            Return lTotalSend
        End Get
    End Property

    Public Property PollDelay() As Integer
        Get
            Return (iPollDelay)
        End Get
        Set(ByVal iVal As Integer)
            iPollDelay = iVal
        End Set
    End Property

    ''' <summary>
    ''' Speed, DataBits, Parity and StopBits are copied into the DCB only in Connect, so changes
    ''' wait for the next connection.
    ''' </summary>
    Public Property Speed() As Integer
        Get
            Return (iSpeed)
        End Get
        Set(ByVal iVal As Integer)
            iSpeed = iVal
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return (iDataBits)
        End Get
        Set(ByVal iVal As Integer)
            ' CByte throws OverflowException for values outside 0 to 255.
            iDataBits = CByte(iVal)
        End Set
    End Property

    Public Property Parity() As eParity
        Get
            Return (iParity)
        End Get
        Set(ByVal iVal As eParity)
            iParity = iVal
        End Set
    End Property

    Public Property StopBits() As eStopBits
        Get
            Return (iStopBits)
        End Get
        Set(ByVal iVal As eStopBits)
            iStopBits = iVal
        End Set
    End Property

#End Region

#Region "  Buffer "

    ''' <summary>
    ''' Bytes waiting to be taken by Receive; WaitData polls this.
    ''' </summary>
    Public ReadOnly Property ReceiveBufferLen() As Integer Implements ISerialClient.ReceiveBufferLen
        Get
            Return (oReceiveBuf.Len)
        End Get
    End Property

    Public ReadOnly Property SendBufferLen() As Integer Implements ISerialClient.SendBufferLen
        Get
            Return (oSendBuf.Len)
        End Get
    End Property

#End Region

#Region " Threading "

    ''' <summary>
    ''' bConnected and bQuit are set before any thread starts, so the new loops do not exit at once;
    ''' Connected is raised before either thread runs. The worker is created first, and ThreadClient
    ''' later joins it. Both threads are foreground, so the process keeps running until Quit ends
    ''' them.
    ''' </summary>
    Private Sub StartThreads()

        bConnected = True
        bQuit = False
        RaiseEvent Connected(Me)
        RaiseEvent ISerialClient_Connected(Me)

        If bWorkerEnabled Then
            oThreadWork = New Thread(AddressOf ThreadWorker)
            oThreadWork.Name = "Work " & sName & " " & Format(Now, "HHmmss") & " "
            oThreadWork.IsBackground = False
            oThreadWork.Start()
        Else
            oThreadWork = Nothing
        End If
        oThread = New Thread(AddressOf ThreadClient)
        oThread.Name = "Client " & sName & " " & Format(Now, "HHmmss") & " "
        oThread.Priority = ThreadPriority.AboveNormal
        oThread.IsBackground = False
        oThread.Start()
    End Sub

#End Region

#Region " Socket Methods "

    ''' <summary>
    ''' Returns False while a session is running (bQuit False) or while the last one is still
    ''' closing, since ThreadClient clears bConnected last.
    ''' </summary>
    Public Function Connect() As Boolean Implements ISerialClient.Connect
        'Returns True for success, False for failure
        If Not bQuit OrElse bConnected Then Return (False)        'Already Connected, or the last connection not yet closed

        Try
            Dim sPortName As String

            'Ports above COM9 need the device namespace prefix
            sPortName = String.Empty
            ' For example, port 12 opens "\\.\COM12" and port 3 opens "COM3".
            If iComPort > 9 Then sPortName = "\\.\"
            ' Share mode 0 opens the port exclusively, and without FILE_FLAG_OVERLAPPED the reads
            ' and writes complete before returning.
            iComHandle = CreateFile(sPortName & "COM" & iComPort, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            If iComHandle = INVALID_HANDLE_VALUE Then
                LogWrite("Unable to open port " & iComPort)
                Return (False)
            End If

            Dim udtDCB As DCB

            ' A failed read is remembered and checked only after the edits; OrElse then skips
            ' SetCommState, so a failed read still aborts the open.
            Dim bStateRead As Boolean = (GetCommState(iComHandle, udtDCB) <> 0)
            udtDCB.Parity = iParity
            udtDCB.StopBits = iStopBits
            udtDCB.ByteSize = iDataBits
            udtDCB.BaudRate = iSpeed

            ' Windows serial drivers require binary mode.
            udtDCB.fBitFields = udtDCB.fBitFields Or DCBFlags.fBinary

            ' Parity checking is turned on for every parity setting except NOPARITY.
            If (iParity = eParity.NOPARITY) Then udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fParity Else udtDCB.fBitFields = udtDCB.fBitFields Or DCBFlags.fParity
            ' No CTS, DSR or XON/XOFF flow control is used; DTR and RTS are held on, and line
            ' errors do not abort I/O.
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fOutxCtsFlow
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fOutxDsrFlow
            udtDCB.fBitFields = udtDCB.fBitFields Or DCBFlags.fDtrControl
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fDsrSensitivity
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fTXContinueOnXoff
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fOutX
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fInX
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fNull
            udtDCB.fBitFields = udtDCB.fBitFields Or DCBFlags.fRtsControl
            udtDCB.fBitFields = udtDCB.fBitFields And Not DCBFlags.fAbortOnError

            ' These XON/XOFF values are written although fOutX and fInX are cleared above.
            udtDCB.XonLim = 512
            udtDCB.XoffLim = 128
            udtDCB.XonChar = &H11
            udtDCB.XoffChar = &H13
            udtDCB.ErrorChar = 0
            udtDCB.EofChar = 0
            udtDCB.EvtChar = 0

            ' On failure the handle is closed and zeroed, and no thread starts, so bQuit stays
            ' True and a later Connect can retry.
            If Not bStateRead OrElse SetCommState(iComHandle, udtDCB) = 0 Then
                LogWrite("Unable to open port " & iComPort)
                CloseHandle(iComHandle) : iComHandle = 0
                Return (False)
            End If

            StartThreads()
            Return (True)

        Catch
            LogWrite("Unable to open port " & iComPort)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Only signals shutdown and returns at once: the client thread wakes from its idle wait, sees
    ''' bQuit and does the teardown. Threads found suspended are resumed so they can see the flag.
    ''' IsConnected stays True until ThreadClient finishes, so Connect keeps returning False until
    ''' then.
    ''' </summary>
    Public Function Quit() As Boolean Implements ISerialClient.Quit
        Try
            bQuit = True
            oCommEvent.Set()
            If oThreadWork IsNot Nothing AndAlso oThreadWork.ThreadState = ThreadState.Suspended Then oThreadWork.Resume()
            If oThread IsNot Nothing AndAlso oThread.ThreadState = ThreadState.Suspended Then oThread.Resume()

            Return (True)

        Catch : Return (False) : End Try
        'Returns True for success, False for failure
    End Function


#End Region

#Region " Send and Receive Methods "

    ''' <summary>
    ''' Writes on the caller's thread, bypassing oSendBuf and the client thread; it does not check
    ''' bQuit and does not add to TotalSend.
    ''' </summary>
    Public Function SendDirect(ByRef sData() As Byte) As Boolean
        'Returns True for success, False for failure
        Try
            APIWriteCom(iComHandle, sData)
            If bDebugMode Then LogWrite("DirectSend:" & vbNewLine & GeneralConvert.Bytes2Hex(sData))
            Return (True)

        Catch : Return (False) : End Try
    End Function

    'Returns True for success, False for failure
    Function Send(ByVal [sByte] As Byte) As Boolean Implements ISerialClient.Send
        Try
            If bQuit Then Return (False)

            oSendBuf.Write([sByte])
            ' Wakes an idle client thread now rather than after up to PollDelay milliseconds.
            oCommEvent.Set()

            Return (True)

        Catch : Return (False) : End Try
    End Function

    'Send the contents of a byte array
    'Returns True for success, False for failure
    Function Send(ByRef sData() As Byte) As Boolean Implements ISerialClient.Send
        Try
            If bQuit Then Return (False)

            oSendBuf.Write(sData)
            oCommEvent.Set()

            Return (True)

        Catch : Return (False) : End Try
    End Function

    'Send the contents of a string, conversion made using current encoding typoe
    Function Send(ByRef sData As String) As Boolean Implements ISerialClient.Send
        'Returns True for success, False for failure
        Try
            ' Converts the text and goes through the byte-array Send, so the same bQuit check
            ' applies.
            Return Send(GeneralConvert.String2Bytes(sData))

        Catch : Return (False) : End Try
    End Function

    ''' <summary>
    ''' Polls every 50 ms with the condition tested before each sleep, so waits overrun by up to one
    ''' step. For example, iTimeout 120 checks at about 50, 100 and 150 ms. A timeout of 0 only
    ''' checks the buffer once.
    ''' </summary>
    Function WaitData(ByVal iTimeout As Integer, Optional ByVal bMinBytes As Integer = 1) As Boolean Implements ISerialClient.WaitData
        'Returns True for success, False for failure
        Try
            Dim lStart As Long = Now.Ticks \ TimeSpan.TicksPerMillisecond

            If bQuit Then Return (False)
            If (ReceiveBufferLen >= bMinBytes) Then Return (True)

            Do While ((Now.Ticks \ TimeSpan.TicksPerMillisecond) - lStart) < iTimeout
                Thread.Sleep(50)

                If (ReceiveBufferLen >= bMinBytes) Then Return (True)
            Loop

            Return (False)

        Catch : Return (False) : End Try
    End Function

    ''' <summary>
    ''' True once ThreadClient has taken every queued byte out of oSendBuf; it stops early with
    ''' False if IsConnected turns False.
    ''' </summary>
    Function WaitSend(ByVal iTimeout As Integer) As Boolean Implements ISerialClient.WaitSend
        'Returns True for success, False for failure
        Try
            Dim lStart As Long = Now.Ticks \ TimeSpan.TicksPerMillisecond

            If bQuit Then Return (False)
            If (SendBufferLen <= 0) Then Return (True)

            Do While ((Now.Ticks \ TimeSpan.TicksPerMillisecond) - lStart) < iTimeout
                Thread.Sleep(50)

                If (SendBufferLen <= 0) Then Return (True)
                If Not IsConnected Then Return (False)
            Loop

            Return (False)

        Catch : Return (False) : End Try
    End Function

    Public Function Receive() As Byte() Implements ISerialClient.Receive
        Try
            ' After Quit this returns Nothing even if received bytes remain buffered.
            If bQuit Then Return Nothing
            Return oReceiveBuf.Read

        Catch : Return (Nothing) : End Try
    End Function

    Public Function Receive(ByVal iBytes As Integer) As Byte() Implements ISerialClient.Receive
        Try
            If bQuit Then Return Nothing
            Return oReceiveBuf.Read(iBytes)

        Catch : Return (Nothing) : End Try
    End Function

    ''' <summary>
    ''' Same as Receive, but it reads from oReceiveBuf through its Peek.
    ''' </summary>
    Public Function Peek() As Byte() Implements ISerialClient.Peek
        Try
            If bQuit Then Return Nothing
            Return oReceiveBuf.Peek

        Catch : Return (Nothing) : End Try
    End Function

    Public Function Peek(ByVal iBytes As Integer) As Byte() Implements ISerialClient.Peek
        Try
            If bQuit Then Return Nothing
            Return oReceiveBuf.Peek(iBytes)

        Catch : Return (Nothing) : End Try
    End Function


#End Region


#Region " Thread Functions "

    ''' <summary>
    ''' Sleeps on oWorkerEvent, which ThreadClient sets after storing received bytes and again when
    ''' it shuts down; that last signal lets the loop see bQuit and end.
    ''' </summary>
    Private Sub ThreadWorker()
        Dim iBytes As Integer

        Try
            Do While Not bQuit
                'Wait to be switched on
                oWorkerEvent.WaitOne()

                'Process everything in the buffer
                Do While (oReceiveBuf.Len > 0)
                    'Process all data present in the buffer
                    iBytes = oReceiveBuf.Len
                    RaiseEvent Received(Me, iBytes)
                    RaiseEvent ISerialClient_Received(Me, iBytes)
                    If iBytes = oReceiveBuf.Len Then Exit Do    'We'll never exit if a "Read" is implemented in the event
                    'Restart the process since the NOTIFY level has been changed
                Loop
            Loop

        Finally
            ' oThreadWork.Name is read here, so this relies on oThreadWork still referring to this
            ' thread.
            If bDebugMode Then LogWrite(oThreadWork.Name & " killed")
        End Try
    End Sub

    ''' <summary>
    ''' Each pass reads first: while input is queued it drains the port and does not send. Queued
    ''' output is written only when input is empty, and the thread waits up to iPollDelay when there
    ''' is neither.
    ''' </summary>
    Private Sub ThreadClient()
        Dim sBuffer() As Byte                           'Buffer used to read/write the COMM port 
        Dim iBytes As Integer                           'Quantity of bytes in buffers
        Dim sBufferSend As Byte()                       'Buffer used as a temp when sending 

        Try
            Do While Not bQuit
                ' A fresh 8192-byte array each pass caps a single read at 8192 bytes.
                ReDim sBuffer(8191)
                If (APIReadBufferCount(iComHandle) > 0) Then
                    iBytes = APIReadCom(iComHandle, sBuffer, 8192)
                    ' Keeps reading until the driver's input queue is empty, storing and counting
                    ' each chunk and waking the worker.
                    Do While iBytes > 0 'Do until nothing is left
                        If bDebugMode Then LogWrite("Received:" & vbNewLine & GeneralConvert.Bytes2Hex(sBuffer, iBytes))

                        oReceiveBuf.Write(sBuffer, iBytes)
                        oWorkerEvent.Set()
                        lTotalReceived += iBytes

                        'Check for more
                        iBytes = 0
                        If APIReadBufferCount(iComHandle) > 0 Then iBytes = APIReadCom(iComHandle, sBuffer, 8192)
                    Loop

                ElseIf oSendBuf.Len > 0 Then
                    ' Takes everything queued in oSendBuf and writes it in one call.
                    sBufferSend = oSendBuf.Read
                    If sBufferSend IsNot Nothing AndAlso sBufferSend.Length > 0 Then
                        If bDebugMode Then LogWrite("Send:" & vbNewLine & GeneralConvert.Bytes2Hex(sBufferSend))
                        APIWriteCom(iComHandle, sBufferSend) : lTotalSend += sBufferSend.Length
                    End If

                Else
                    If Not bQuit Then oCommEvent.WaitOne(iPollDelay, False)
                End If
            Loop

        Catch
            LogWrite("Error Thread Client (" & Err.Number & "): " & Err.Description)
            bQuit = True
        End Try

        ' Wakes the worker so it sees bQuit, then joins it, so Closed is raised only after the
        ' last Received.
        oWorkerEvent.Set()
        If bDebugMode Then LogWrite(oThread.Name & " killed")
        If oThreadWork IsNot Nothing Then oThreadWork.Join()

        RaiseEvent Closed(Me)
        RaiseEvent ISerialClient_Closed(Me)
        ' Cleared only after Closed is raised, so Closed handlers still see IsConnected True,
        ' and after the handle is closed, so Connect cannot open the port before then.
        CloseHandle(iComHandle) : iComHandle = 0
        bConnected = False
    End Sub

#End Region


#Region " Events "

    ''' <summary>
    ''' Each public event carries the RSClient, while its private twin implements the ISerialClient
    ''' event with the interface type; every raise site raises both.
    ''' </summary>
    Public Event Connected(ByRef oSender As RSClient)
    Private Event ISerialClient_Connected(ByRef oSender As ISerialClient) Implements ISerialClient.Connected
    Public Event Message(ByRef oSender As RSClient, ByVal sMessage As String)
    Private Event ISerialClient_Message(ByRef oSender As ISerialClient, ByVal sMessage As String) Implements ISerialClient.Message
    Public Event Closed(ByRef oSender As RSClient)
    Private Event ISerialClient_Closed(ByRef oSender As ISerialClient) Implements ISerialClient.Closed
    Public Event Received(ByRef oSender As RSClient, ByVal iBytes As Integer)
    Private Event ISerialClient_Received(ByRef oSender As ISerialClient, ByVal iBytes As Integer) Implements ISerialClient.Received

#End Region


End Class
