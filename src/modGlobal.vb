Imports System.Data.OleDb

Public Module modGlobal
    Public strConnectionString As String = ConfigurationManager.AppSettings("ConnectionString")

    'Email settings filled by CheckEmail
    Public strSMTPAuthentication As String
    Public strSMTPSSL As String
    Public strCompanyName As String
    Public strSMTPEmailAddress As String
    Public strSMTPAddress As String
    Public strSMTPUserName As String
    Public strSMTPPassword As String
    Public intEmailPort As Integer

    'Serial port and SMS settings filled by CheckSMS
    Public strCommunicationPort As String
    Public strParity As String
    Public intBaudRate As Integer
    Public intDataBits As Integer
    Public intStopBits As Integer
    Public strSMSOption As String
    Public intSMSDelay As Integer

    Public blnReadResponse As Boolean
    Public strImportedFileReadPath As String
    Public blnActivated As Boolean
    Public intTotalNoOfInstrumentCNT As Integer
    Public dtInstrument As DataTable

    Public Function MakeString(ByVal strHex As String) As String
        ' Pads on the left to at least two characters: "A" gives "0A", and longer strings are
        ' unchanged.
        Return strHex.PadLeft(2, "0"c)
    End Function

    Public Sub GetImportedFileReadPath()
        Dim conn As New OleDbConnection(strConnectionString)
        Try
            conn.Open()
            Dim myCommand As New OleDbCommand("Execute ApplicationSetup_ImportedFilePath", conn)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader
            While (myReader.Read())
                ' The last row read wins; with no rows the path keeps its earlier value, and
                ' errors reach the caller once the connection is closed.
                strImportedFileReadPath = myReader.Item("ImportedFileReadPath")
            End While
            myReader.Close()
        Finally
            conn.Close()
        End Try
    End Sub

    'intType 0: generate the request key when no digital key is stored at all
    Public Sub CheckActivationType(ByVal intType As Integer)
        Dim strActivationKey As String = ""
        Dim strRequestKey As String = ""
        Dim conn As New OleDbConnection(strConnectionString)
        Try
            conn.Open()
            Dim myCommand As New OleDbCommand("Execute ApplicationSetup_ActivationCheck", conn)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader
            While (myReader.Read())
                ' ToString turns a database NULL into an empty string, so a missing key counts as
                ' no key; with several rows, the last one wins.
                strActivationKey = myReader.Item("ActivationKey").ToString
                strRequestKey = myReader.Item("ActivationRequestKey").ToString
            End While
            myReader.Close()

            ' A request key is built from the machine name and saved only with type 0, and only
            ' while no activation key is stored; type 1 just rereads the keys.
            If intType = 0 And strActivationKey = "" Then
                strRequestKey = clsCryptography.Encrypt(Environment.MachineName)
                myCommand = New OleDbCommand("Execute ApplicationSetup_UpdateActivationRequestKey ?", conn)
                myCommand.Parameters.AddWithValue("@ActivationRequestKey", strRequestKey)
                myCommand.ExecuteNonQuery()
            End If

            ' Activated only when both keys are present and the decrypted activation key equals
            ' the request key, so a cleared request key under type 1 leaves this False.
            blnActivated = strActivationKey <> "" AndAlso strRequestKey <> "" AndAlso clsCryptography.Decrypt(strActivationKey) = strRequestKey
        Finally
            conn.Close()
        End Try
    End Sub

    Public Sub initiateTotalNoOfInstrumentCNT()
        Dim dtList As New DataTable
        ' Given a closed connection, the adapter opens and closes it itself; the new table
        ' replaces dtInstrument whole, so a loop already walking the old table keeps its own rows.
        Call New OleDbDataAdapter(New OleDbCommand("Execute Instrument_List", New OleDbConnection(strConnectionString))).Fill(dtList)
        dtInstrument = dtList
        intTotalNoOfInstrumentCNT = dtInstrument.Rows.Count
    End Sub
End Module
