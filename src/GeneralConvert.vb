Namespace Global.Velvero.MTMSTools

    ''' <summary>
    ''' Conversions between bytes and text.
    ''' </summary>
    Public Class GeneralConvert

        ''' <summary>
        ''' A hex dump of all the bytes, sixteen to a line.
        ''' </summary>
        Public Shared Function Bytes2Hex(ByVal sData() As Byte) As String
            Return Bytes2Hex(sData, sData.Length)
        End Function

        ''' <summary>
        ''' A hex dump of the first iCount bytes, sixteen to a line.
        ''' </summary>
        Public Shared Function Bytes2Hex(ByVal sData() As Byte, ByVal iCount As Integer) As String
            Dim oText As New System.Text.StringBuilder
            For i As Integer = 0 To iCount - 1
                If i > 0 Then oText.Append(If(i Mod 16 = 0, vbNewLine, " "))
                oText.Append(sData(i).ToString("X2"))
            Next
            Return oText.ToString
        End Function

        ''' <summary>
        ''' The text in the current encoding, Encoding.Default.
        ''' </summary>
        Public Shared Function String2Bytes(ByVal sText As String) As Byte()
            Return System.Text.Encoding.Default.GetBytes(sText)
        End Function

    End Class

End Namespace
