Imports System.Net
Imports System.Net.Sockets
Imports ZALLETIA.GazOps.Desktop.StandardUI

Public Class LookupTests

    <Fact>
    Public Sub LookupPostcodeAnswersWithoutAPicker()
        Dim res As GazDialogResult = Show(New UserSteps(), LocalConfig(), "LookupPostcode", "ZX2 4FA")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("ZX2 4FA", res.UniqueID)
        Assert.Equal(449325.0, res.Location.Easting)
    End Sub

    <Fact>
    Public Sub LookupStreetOpensThePickerAndTakesThePickedStreetAsListed()
        Dim steps As New UserSteps()
        steps.Await("frmSimplePicker", Sub(f)
                                           UserSteps.Pick(f, "lstPickList", "Station Road, Kelsford")
                                           UserSteps.Click(f, "butOK")
                                       End Sub)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "LookupStreet", "Station Road")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("S09", res.UniqueID)
        Assert.NotNull(res.LocationEnvelope)
    End Sub

    <Fact>
    Public Sub LookupPlaceOpensThePickerAndFetchesThePickedPlace()
        Dim steps As New UserSteps()
        steps.Await("frmSimplePicker", Sub(f)
                                           UserSteps.Pick(f, "lstPickList", "Ormbury Green")
                                           UserSteps.Click(f, "butOK")
                                       End Sub)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "LookupPlace", "Ormbury")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("P002", res.UniqueID)
        Assert.Equal("940", res.Fields.Item("POPULATION").FieldValue)
        Assert.Equal(454600.0, res.Location.Easting)
    End Sub

    <Fact>
    Public Sub LookupAddressOpensTheAddressPickerOnTheFirstAnswer()
        Dim steps As New UserSteps()
        steps.Await("frmSimpleAddress", Sub(f)
                                            UserSteps.Pick(f, "lstPickList", "16 Mill Road, Ormbury, ZX1 1DA")
                                            UserSteps.Activate(f, "lstPickList")
                                        End Sub)
        steps.Await("frmSimpleAddress", Sub(f) UserSteps.Click(f, "butOK"))
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "LookupAddress", "Mill Road Ormbury")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("100011", res.UniqueID)
        Assert.Equal("16", res.Fields.Item("BUILDING_NUMBER").FieldValue)
    End Sub


    <Fact>
    Public Sub CancelStopsALookupThatGetsNoAnswer()
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim url As String = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/gazops.asmx"
            Dim started As DateTime = Now
            Dim res As GazDialogResult = New UserSteps().Await("frmProcessing", Sub(f) UserSteps.Click(f, "btCancel")).
                Run(Function() GazDialogs.GazDialogs.Run(ServiceConfig(url, "G1"), "LookupStreet", "High Street"))
            Assert.Equal(GazDialogResult.OpResult.eCancelled, res.ResultCode)
            Assert.True(Now.Subtract(started).TotalSeconds < 20)
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TheServicesRefusalsReachTheCaller()
        Using service As GazopsStubs.GazopsServiceStub = GazopsStubs.GazopsServiceStub.Start()
            Dim config As Xml.XmlDocument = ServiceConfig(service.Url, GazopsStubs.GazopsServiceStub.AddressGazetteer)
            Dim lookup As Func(Of String, GazDialogResult.OpResult) = Function(postcode) CType(Show(New UserSteps(), config, "LookupPostcode", postcode), GazDialogResult).ResultCode
            Assert.Equal(GazDialogResult.OpResult.eNotSubscribed, lookup("ZX1 1AA"))
            service.SetSubscription(GazopsStubs.GazopsServiceStub.AddressGazetteer, 1)
            Assert.Equal(GazDialogResult.OpResult.eNoMatchFound, lookup("ZX9 9ZZ"))
            Assert.Equal(GazDialogResult.OpResult.eInsufficientClicks, lookup("ZX1 1AA"))
            config.SelectSingleNode("//SERVICE_PASSWORD").InnerText = "wrong"
            Assert.Equal(GazDialogResult.OpResult.eInvalidSecurityToken, lookup("ZX1 1AA"))
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedConnectionIsAConnectionError()
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim url As String = "http://127.0.0.1:" & CType(closed.LocalEndpoint, IPEndPoint).Port & "/gazops.asmx"
        closed.Stop()
        Dim res As GazDialogResult = New UserSteps().Run(Function() GazDialogs.GazDialogs.Run(ServiceConfig(url, "G1"), "LookupPostcode", "ZX1 1AA"))
        Assert.Equal(GazDialogResult.OpResult.eConnectionError, res.ResultCode)
    End Sub

End Class
