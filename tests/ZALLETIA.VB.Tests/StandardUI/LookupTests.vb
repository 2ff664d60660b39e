Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports ZALLETIA.GazOps.Desktop.StandardUI

Public Class LookupTests

    Friend Shared Function ServiceConfig(ByVal url As String, ByVal gazId As String, ByVal user As String, ByVal password As String) As XmlDocument
        Dim config As New XmlDocument
        config.LoadXml("<GAZETTEER><GAZ_NAME/><GAZ_LOCALNAME/><LINKED_SERVICE>TRUE</LINKED_SERVICE><SERVICE_URL/><SERVICE_GAZ_ID/><SERVICE_USERNAME/><SERVICE_PASSWORD/></GAZETTEER>")
        config.SelectSingleNode("//SERVICE_URL").InnerText = url
        config.SelectSingleNode("//SERVICE_GAZ_ID").InnerText = gazId
        config.SelectSingleNode("//SERVICE_USERNAME").InnerText = user
        config.SelectSingleNode("//SERVICE_PASSWORD").InnerText = password
        Return config
    End Function

    <Fact>
    Public Sub CancelStopsALookupThatGetsNoAnswer()
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim url As String = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/gazops.asmx"
            Dim started As DateTime = Now
            Dim res As GazDialogResult = New UserSteps().Await("frmProcessing", Sub(f) UserSteps.Click(f, "btCancel")).
                Run(Function() GazDialogs.GazDialogs.Run(ServiceConfig(url, "G1", "u", "p"), "LookupStreet", "High Street"))
            Assert.Equal(GazDialogResult.OpResult.eCancelled, res.ResultCode)
            Assert.True(Now.Subtract(started).TotalSeconds < 20)
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ARefusedConnectionIsAConnectionError()
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim url As String = "http://127.0.0.1:" & CType(closed.LocalEndpoint, IPEndPoint).Port & "/gazops.asmx"
        closed.Stop()
        Dim res As GazDialogResult = New UserSteps().Run(Function() GazDialogs.GazDialogs.Run(ServiceConfig(url, "G1", "u", "p"), "LookupPostcode", "ZX1 1AA"))
        Assert.Equal(GazDialogResult.OpResult.eConnectionError, res.ResultCode)
    End Sub

End Class
