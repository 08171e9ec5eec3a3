Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class clsModBusTCPIP

    '//Modbus Function Code Constant Declaration
    Private Const fctReadCoil As Byte = 1
    Private Const fctReadDiscreteInputs As Byte = 2
    Private Const fctReadHoldingRegister As Byte = 3
    Private Const fctReadInputRegister As Byte = 4
    Private Const fctWriteSingleCoil As Byte = 5
    Private Const fctWriteSingleRegister As Byte = 6
    Private Const fctWriteMultipleCoils As Byte = 15
    Private Const fctWriteMultipleRegister As Byte = 16
    Private blnSocketConnection As Boolean
    Private IsSocketConnectionSuccessful As Boolean = False
    Private write_data() As Byte
    Public socServer As Socket
    Public remoteIPAddress As IPAddress
    Public remoteEndPoint As IPEndPoint
    Private IsConnectionSuccessful As Boolean = False


#Region "Modbus Connection (Read/Write Data)"
    Public Function ReadRegister_bak(ByVal intDeviceId As Integer, ByVal intStartAddress As Integer, ByVal intLength As Integer) As Byte()
        Dim bytReceive() As Byte
        bytReceive = Nothing
        Try
            write_data = CreateReadHeader(intDeviceId, intStartAddress, intLength, fctReadHoldingRegister)
            socServer.ReceiveTimeout = 30000
            socServer.Send(write_data)
            Try
                Dim read_data() As Byte = New Byte(write_data.Length - 2 + (intLength - 1) * 2) {}
                socServer.Receive(read_data)
                bytReceive = read_data
            Catch ex As Exception
            End Try
        Catch ex As Exception

        End Try
        Return bytReceive
    End Function


    Public Function ReadRegister(ByVal intDeviceId As Int64, ByVal intStartAddress As Int64, ByVal intLength As Int64) As Long()
        Dim lngReceive() As Long
        Dim lngConvert() As Long
        Dim intIncrement As Integer
        Dim intReceiveStart As Integer
        lngReceive = Nothing
        Try
            write_data = CreateReadHeader(intDeviceId, intStartAddress, intLength, fctReadHoldingRegister)
            socServer.ReceiveTimeout = 30000
            socServer.Send(write_data)
            Try
                blnReadResponse = False
                Dim read_data() As Byte = New Byte(write_data.Length - 2 + (intLength - 1) * 2) {}
                Dim intRecv As Integer = socServer.Receive(read_data)

                If intRecv = read_data.Length AndAlso read_data(7) = fctReadHoldingRegister Then
                    If read_data(6) = intDeviceId Then
                        blnReadResponse = True
                    End If
                End If

                ReDim lngConvert((UBound(read_data, 1) - 8) / 2 - 1)
                intReceiveStart = 9
                For intIncrement = 0 To (UBound(read_data, 1) - 8) / 2 - 1
                    lngConvert(intIncrement) = GetRegisterValue(read_data(intReceiveStart), read_data(intReceiveStart + 1))
                    intReceiveStart = intReceiveStart + 2
                Next
                lngReceive = lngConvert
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        Return lngReceive
    End Function

    Private Function CreateReadHeader(ByVal id As Int64, ByVal startAddress As Int64, _
        ByVal length As Int64, ByVal [function] As Byte) As Byte()

        Dim data(11) As Byte '//Declare variable data(11)

        '//Building message according to Modbus/TCP Messaging 
        '//Structure "Modbus Messaging on TCP/IP Implementation Guide

        '//Transaction Identifier 2 Bytes
        '//According to Modbus.org: It is recommended that Modbus clients not 
        '//use zero as a Transaction Identifier
        Dim id_byte() As Byte = BitConverter.GetBytes(CShort(id))
        data(0) = id_byte(0)
        data(1) = id_byte(1)

        '//Protocol Identifier 2 Bytes
        '//It is used for intra-system multiplexing. Its value 
        '//is zero for Modbus.
        '//Left as zero

        '//Field length 2 Bytes
        data(5) = &H6 '//number of following bytes

        '//Unit Identifier 1 Byte
        '//This field is used for intra-system routing purpose. 
        '//It is typically used to communicate to a Modbus+ or 
        '//a Modbus serial line subsystem via a bridge or gateway.
        '//On TCP/IP, this field has no significance. Typically used
        '//  with value = &HFF

        data(6) = CByte(id) '//Represent device no. in ADAM 5000/TCP serial I/O unit.

        '//Modbus Function Code 1 Byte
        data(7) = [function]

        '//Reference number of the first register 2 Bytes
        '//The reference numbers of registers go from 1 to 65536. 
        '//The first register is addressed as zero.
        '//For example: The reference number 40014 corresponds to Holding Register 
        '//address 0013 in the data field of a Modbus message.

        Dim aryBytRefNumber() As Byte = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(CShort((startAddress + 32767) Mod 65536 - 32768)))
        data(8) = aryBytRefNumber(0)
        data(9) = aryBytRefNumber(1)

        '//Number of registers to be read 2 Bytes
        '//according to the standard it should be 1 to 125
        data(11) = CByte(length)


        Return data

    End Function


    Public Function WriteRegister(ByVal intDeviceId As Int64, ByVal intStartAddress As Int64, ByVal intLength As Int64, ByVal bytValue() As Byte) As Boolean

        Try
            Dim read_data() As Byte
            Dim intRecv As Integer
            Dim numBytes As Byte = Convert.ToByte(bytValue.Length)
            write_data = CreateWriteHeader(intDeviceId, intStartAddress, intLength, numBytes, fctWriteMultipleRegister, bytValue)
            Thread.Sleep(500)
            socServer.Send(write_data)
            Thread.Sleep(500)
            read_data = New Byte(write_data.Length - 1) {}
            intRecv = socServer.Receive(read_data)


            If intRecv = 12 Then
                If read_data(7) = write_data(7) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function


    Private Function CreateWriteHeader( _
                ByVal id As Int64, ByVal startAddress As Int64, _
                ByVal numData As Int64, ByVal numBytes As Byte, _
                ByVal [function] As Byte, ByVal values() As Byte) As Byte()

        Dim data(12 + numBytes) As Byte

        '//Transaction Identifier 2 Bytes
        Dim id_byte() As Byte = BitConverter.GetBytes(CShort(id))
        data(0) = id_byte(0)
        data(1) = id_byte(1)

        '//Protocol Identifier 2 Bytes = 0
        '//Length Field 2 Bytes = 7 + bytes of values
        Dim len_byte() As Byte = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(CShort(7 + numBytes)))
        data(4) = len_byte(0)
        data(5) = len_byte(1)

        '//Unit Id 1 Byte
        data(6) = CByte(id)

        '//MODBUS function 1 Byte = 16 (write multiple register)
        data(7) = [function]

        '//add reference address (000)
        Dim refNumberBytes() As Byte = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(CShort((startAddress + 32767) Mod 65536 - 32768)))
        data(8) = refNumberBytes(0)
        data(9) = refNumberBytes(1)

        If [function] >= fctWriteMultipleCoils Then

            Dim numDataBytes() As Byte = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(CShort(numData)))

            '//add number of register
            data(10) = numDataBytes(0)
            data(11) = numDataBytes(1)

            '//add number of bytes
            data(12) = numBytes
        End If


        '//add data (variable number of bytes)
        For i As Integer = 13 To values.Length - 1 + 13
            data(i) = values(i - 13)
        Next


        Return data
    End Function


    Public Function InitializeConnection(ByVal strIPAddress As String) As Boolean
        Try
            socServer = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            remoteIPAddress = IPAddress.Parse(strIPAddress)
            remoteEndPoint = New IPEndPoint(remoteIPAddress, 502)

            Dim result As IAsyncResult = socServer.BeginConnect(remoteEndPoint.Address, remoteEndPoint.Port, Nothing, Nothing)

            IsConnectionSuccessful = result.AsyncWaitHandle.WaitOne(2000, True)


            If socServer.Connected Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function


    Public Function CalDecimalValue(ByVal intFirstValue As Integer, ByVal intSecondValue As Integer) As String
        If intSecondValue < 0 Then
            Return ((256 * intFirstValue) + 256 + intSecondValue).ToString()
        Else
            Return ((256 * intFirstValue) + intSecondValue).ToString()
        End If
    End Function

    Public Function GetRegisterValue(ByVal intFirstValue As Integer, ByVal intSecondValue As Integer) As Long
        Dim lngTargetValue As Long
        lngTargetValue = Convert.ToInt64(MakeString(Hex(intFirstValue)) & MakeString(Hex(intSecondValue)), 16)
        If lngTargetValue >= 32768 Then
            lngTargetValue = lngTargetValue - 65536
        End If
        Return lngTargetValue
    End Function

#End Region

End Class
