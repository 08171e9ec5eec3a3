' Stand-in for the GSMComm library and the GSM modem behind it, neither of which can be had here:
' GsmCommMain appends each message, number and text, to the file named by its port.
Namespace Global.GSMCommunication
    Public Class GsmCommMain
        Private strPortName As String

        Public Sub New(ByVal strPort As String, ByVal intBaudRate As Integer, ByVal intTimeout As Integer)
            strPortName = strPort
        End Sub

        Public Sub Open()
        End Sub

        Public Sub SendMessage(ByVal objPdu As PDUConverter.SmsSubmitPdu)
            File.AppendAllText(strPortName, objPdu.strNumber & " " & objPdu.strText & vbLf)
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace

Namespace Global.PDUConverter
    Public Class SmsSubmitPdu
        Friend strText, strNumber As String

        Public Sub New(ByVal strUserDataText As String, ByVal strDestinationAddress As String, ByVal strSmscAddress As String)
            strText = strUserDataText
            strNumber = strDestinationAddress
        End Sub
    End Class
End Namespace
