' Stand-in for a Modbus TCP I/O unit: listens on <IP>:502, holds registers 1 to 1000 (initial values
' from the arguments), answers functions 3 and 16, and exception 2 beyond them. Usage: ModbusDevice.exe <IP> [value] [value] ...
Public Module Program
    Public arrRegisters(999) As Integer

    Sub Main(ByVal args() As String)
        For i As Integer = 1 To args.Length - 1
            arrRegisters(i - 1) = CInt(args(i))
        Next
        Listen(args(0))
    End Sub

    Public Sub Listen(ByVal strIPAddress As String)
        Dim objListener As New TcpListener(IPAddress.Parse(strIPAddress), 502)
        objListener.Start()
        While True
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Serve(objClient.GetStream()))
            objThread.IsBackground = True
            objThread.Start()
        End While
    End Sub

    'MBAP header (transaction, protocol, length, unit), function, address, count[, byte count, values]
    Private Sub Serve(ByVal objStream As NetworkStream)
        Dim arrHeader(7) As Byte
        While ReadAll(objStream, arrHeader)
            Dim arrBody((arrHeader(4) * 256 + arrHeader(5)) - 3) As Byte
            ReadAll(objStream, arrBody)
            Dim intAddress As Integer = arrBody(0) * 256 + arrBody(1)
            Dim intCount As Integer = arrBody(2) * 256 + arrBody(3)
            Dim arrReply() As Byte
            ' Unlike the Modbus protocol, no limit on the register count is checked here; only the
            ' end of the table bounds it, with exception 2.
            If intAddress + intCount > arrRegisters.Length Then
                arrReply = {&H80, 2}
            ElseIf arrHeader(7) = 3 Then
                ReDim arrReply(1 + 2 * intCount)
                arrReply(1) = 2 * intCount
                For i As Integer = 0 To intCount - 1
                    arrReply(2 + 2 * i) = (arrRegisters(intAddress + i) >> 8) And &HFF
                    arrReply(3 + 2 * i) = arrRegisters(intAddress + i) And &HFF
                Next
            ElseIf arrHeader(7) = 16 Then
                For i As Integer = 0 To intCount - 1
                    arrRegisters(intAddress + i) = (arrBody(5 + 2 * i) * 256 + arrBody(6 + 2 * i) + 32768) Mod 65536 - 32768
                Next
                arrReply = {0, arrBody(0), arrBody(1), arrBody(2), arrBody(3)}
            Else
                ' Any other function gets no reply at all, where the Modbus protocol answers with
                ' exception 1, illegal function.
                Continue While
            End If
            arrReply(0) = arrReply(0) Or arrHeader(7)
            Dim arrResponse(6 + arrReply.Length) As Byte
            Array.Copy(arrHeader, arrResponse, 4)
            arrResponse(5) = arrReply.Length + 1
            arrResponse(6) = arrHeader(6)
            arrReply.CopyTo(arrResponse, 7)
            objStream.Write(arrResponse, 0, arrResponse.Length)
        End While
    End Sub

    Private Function ReadAll(ByVal objStream As NetworkStream, ByVal arrBuffer() As Byte) As Boolean
        Dim intRead As Integer = 0
        While intRead < arrBuffer.Length
            Dim intCount As Integer = objStream.Read(arrBuffer, intRead, arrBuffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        End While
        Return True
    End Function
End Module
