''' <summary>
''' The device a test plays: the master end of a pseudo-terminal, whose other end RSClient opens
''' through the link COMn in the current folder, where the kernel32 stand-in looks for it.
''' </summary>
Friend Class Device
    Implements IDisposable

    Private Declare Function posix_openpt Lib "libc" (ByVal iFlags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal iFd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal iFd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal iFd As Integer) As IntPtr
    Private Declare Function symlink Lib "libc" (ByVal sTarget As String, ByVal sLink As String) As Integer
    Private Declare Function unlink Lib "libc" (ByVal sPath As String) As Integer
    Private Declare Function read Lib "libc" (ByVal iFd As Integer, ByVal sBuffer() As Byte, ByVal iCount As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal iFd As Integer, ByVal sBuffer() As Byte, ByVal iCount As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (ByVal iFd As Integer) As Integer

    Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, O_NONBLOCK As Integer = &H800
    Private Const EIO As Integer = 5

    Private iMaster As Integer
    Private ReadOnly sLink As String
    Public ReadOnly Path As String

    Public Sub New(ByVal iPort As Integer)
        iMaster = posix_openpt(O_RDWR Or O_NOCTTY Or O_NONBLOCK)
        If iMaster < 0 OrElse grantpt(iMaster) <> 0 OrElse unlockpt(iMaster) <> 0 Then Throw New InvalidOperationException("no pseudo-terminal")
        Path = Marshal.PtrToStringAnsi(ptsname(iMaster))
        sLink = "COM" & iPort
        unlink(sLink)
        symlink(Path, sLink)
    End Sub

    Public Sub Write(ByVal sText As String)
        Dim sData() As Byte = Encoding.ASCII.GetBytes(sText)
        write(iMaster, sData, New IntPtr(sData.Length))
    End Sub

    ''' <summary>
    ''' What the device has received, up to iCount bytes or until two seconds have passed.
    ''' </summary>
    Public Function Read(ByVal iCount As Integer) As String
        Dim oText As New StringBuilder, sBuffer(iCount - 1) As Byte
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Do While oText.Length < iCount AndAlso oWatch.ElapsedMilliseconds < 2000
            Dim iRead As Integer = read(iMaster, sBuffer, New IntPtr(iCount - oText.Length)).ToInt32
            If iRead > 0 Then oText.Append(Encoding.ASCII.GetString(sBuffer, 0, iRead)) Else Thread.Sleep(10)
        Loop
        Return oText.ToString
    End Function

    ''' <summary>
    ''' True once nobody holds the port end open.
    ''' </summary>
    Public ReadOnly Property PortClosed() As Boolean
        Get
            Return read(iMaster, New Byte(0) {}, New IntPtr(1)).ToInt32 < 0 AndAlso Marshal.GetLastWin32Error = EIO
        End Get
    End Property

    ''' <summary>
    ''' The line settings of the port end, as `stty -a` shows them.
    ''' </summary>
    Public Function Settings() As String
        Dim oStty As Process = Process.Start(New ProcessStartInfo("stty", "-a -F " & Path) With {.RedirectStandardOutput = True, .UseShellExecute = False})
        Dim sSettings As String = oStty.StandardOutput.ReadToEnd
        oStty.WaitForExit()
        Return sSettings
    End Function

    ''' <summary>
    ''' Closes the device end once; later calls close nothing.
    ''' </summary>
    Public Sub HangUp()
        If iMaster >= 0 Then close(iMaster)
        iMaster = -1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HangUp()
        unlink(sLink)
    End Sub

End Class
