Namespace Global.Velvero.MTMSTools

    ''' <summary>
    ''' A byte queue that grows past its initial allocation. One thread may write while another
    ''' reads: every member takes the same lock.
    ''' </summary>
    Public Class BufferAllocated

        Private sBuffer() As Byte
        Private iStart As Integer = 0
        Private iLen As Integer = 0

        Public Sub New(ByVal iSize As Integer)
            ReDim sBuffer(Math.Max(iSize, 1) - 1)
        End Sub

        Public ReadOnly Property Len() As Integer
            Get
                SyncLock Me
                    Return iLen
                End SyncLock
            End Get
        End Property

        Public Sub Write(ByVal [sByte] As Byte)
            Write(New Byte() {[sByte]}, 1)
        End Sub

        Public Sub Write(ByVal sData() As Byte)
            Write(sData, sData.Length)
        End Sub

        ''' <summary>
        ''' Appends the first iCount bytes of sData.
        ''' </summary>
        Public Sub Write(ByVal sData() As Byte, ByVal iCount As Integer)
            SyncLock Me
                If iStart + iLen + iCount > sBuffer.Length Then
                    ' Moves the held bytes to the front, into a larger array when they do not fit.
                    Dim sNew() As Byte = sBuffer
                    If iLen + iCount > sBuffer.Length Then ReDim sNew(Math.Max(sBuffer.Length * 2, iLen + iCount) - 1)
                    Array.Copy(sBuffer, iStart, sNew, 0, iLen)
                    sBuffer = sNew
                    iStart = 0
                End If
                Array.Copy(sData, 0, sBuffer, iStart + iLen, iCount)
                iLen += iCount
            End SyncLock
        End Sub

        Public Function Read() As Byte()
            Return Read(Integer.MaxValue)
        End Function

        ''' <summary>
        ''' Takes out at most iBytes bytes.
        ''' </summary>
        Public Function Read(ByVal iBytes As Integer) As Byte()
            SyncLock Me
                Dim sData() As Byte = Peek(iBytes)
                iStart += sData.Length
                iLen -= sData.Length
                If iLen = 0 Then iStart = 0
                Return sData
            End SyncLock
        End Function

        Public Function Peek() As Byte()
            Return Peek(Integer.MaxValue)
        End Function

        ''' <summary>
        ''' Copies at most iBytes bytes and leaves them in.
        ''' </summary>
        Public Function Peek(ByVal iBytes As Integer) As Byte()
            SyncLock Me
                Dim sData(Math.Min(Math.Max(iBytes, 0), iLen) - 1) As Byte
                Array.Copy(sBuffer, iStart, sData, 0, sData.Length)
                Return sData
            End SyncLock
        End Function

    End Class

End Namespace
