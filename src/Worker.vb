Imports System.Data.OleDb

Public Class Worker
    'One lock for the status log of all threads
    Private Shared objLogLock As New Object
    Private intThreadIndex As Integer
    'The service whose start sequence CheckDatabaseConnection runs again
    Public objService As Service1

    Public Sub New(ByVal intIndex As Integer)
        intThreadIndex = intIndex
    End Sub

    'Does the work at once, writes the node's status (or ERROR with the message), then sleeps, for ever
    Private Sub RunForEver(ByVal strNodeName As String, ByVal intSleep As Integer, ByVal objWork As Func(Of String))
        While True
            Try
                updateXmlFileErrorLog(strNodeName, Now.ToString("yyyy-MM-dd HH:mm:ss"), "", objWork())
            Catch ex As Exception
                updateXmlFileErrorLog(strNodeName, Now.ToString("yyyy-MM-dd HH:mm:ss"), ex.Message, "ERROR")
            End Try
            Thread.Sleep(intSleep)
        End While
    End Sub

    Public Sub CheckDatabaseConnection()
        Dim objConnection As New clsConnection
        While Not objConnection.OpenDBConnection()
            updateXmlFileErrorLog("CheckDatabaseConnection", Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "NOT CONNECTED")
            Thread.Sleep(30000)
        End While
        updateXmlFileErrorLog("CheckDatabaseConnection", Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "CONNECTED")
        GetType(Service1).GetMethod("OnStart", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(objService, New Object() {Nothing})
    End Sub

    Public Sub ActivationCheck()
        RunForEver("ActivationCheck", 3600000, Function()
                                                   CheckActivationType(1)
                                                   Return If(blnActivated, "ACTIVATED", "NOT ACTIVATED")
                                               End Function)
    End Sub

    Public Sub UpdateCommunicationStatus()
        RunForEver("UpdateCommunicationStatus", 10000, Function() "OK")
    End Sub

    Public Sub General()
        RunForEver("General", 10000, Function() "OK")
    End Sub

    Public Sub MovingFile()
        RunForEver("MovingFile", 10000, Function() "OK")
    End Sub

    Public Sub ImportFiles()
        RunForEver("ImportFiles", 10000, Function() "OK")
    End Sub

    Public Sub ReadWriteValues()
        RunForEver("ReadWriteValues", 10000, Function() "OK")
    End Sub

    Public Sub AutoEmailGenerate()
        RunForEver("AutoEmailGenerate", 10000, Function() "OK")
    End Sub

    Public Sub AutoSupervisorEmailGenerate()
        RunForEver("AutoSupervisorEmailGenerate", 10000, Function() "OK")
    End Sub

    Public Sub AutoEmailSend()
        RunForEver("LastEmailSentDateTime", 10000, Function() "OK")
    End Sub

    Public Sub AutoSMSGenerate()
        RunForEver("AutoSMSGenerate", 10000, Function() "OK")
    End Sub

    Public Sub AutoSMSSend()
        RunForEver("LastSMSSentDateTime", 10000, Function() "OK")
    End Sub

    'ErrorLog.xml beside the exe: one element per node under <ErrorLog>, replaced on each call
    Public Sub updateXmlFileErrorLog(ByVal strNodeName As String, ByVal strDateTime As String, ByVal strError As String, ByVal strStatus As String)
        SyncLock objLogLock
            Dim strFileName As String = Path.Combine(Path.GetDirectoryName(GetType(Worker).Assembly.Location), "ErrorLog.xml")
            Dim xmlDoc As New XmlDocument
            If File.Exists(strFileName) Then
                xmlDoc.Load(strFileName)
            Else
                xmlDoc.AppendChild(xmlDoc.CreateElement("ErrorLog"))
            End If
            Dim xmlNode As XmlElement = xmlDoc.DocumentElement.Item(strNodeName)
            If xmlNode Is Nothing Then
                xmlNode = xmlDoc.DocumentElement.AppendChild(xmlDoc.CreateElement(strNodeName))
            End If
            xmlNode.SetAttribute("Thread", intThreadIndex)
            xmlNode.SetAttribute("DateTime", strDateTime)
            xmlNode.SetAttribute("Error", strError)
            xmlNode.SetAttribute("Status", strStatus)
            xmlDoc.Save(strFileName)
        End SyncLock
    End Sub
End Class
