Imports System.Xml
Imports GazOpsStubs
Imports ZALLETIA.GazOps.Desktop.StandardUI
Imports ZALLETIA.GazOps.Framework.GazopsCore

''' <summary>007's GazopsClient and GazopsServiceInformation against the service and driver stand-ins.</summary>
Public Class ClientTests

    ''' <summary>
    ''' Reads the OPERATION_RESULT text of a reply. If that node is absent, SelectSingleNode returns
    ''' Nothing and the InnerText call throws.
    ''' </summary>
    Private Shared Function Result(ByVal reply As XmlDocument) As String
        Return reply.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText
    End Function

    ''' <summary>
    ''' SecurityToken holds a time, the "GZTOKEN:" marker, and then the token, as the assignment in
    ''' the first test shows. Index 1 is the part after the marker. Without the marker, Split yields
    ''' a single element and the indexing throws.
    ''' </summary>
    Private Shared Function Token(ByVal client As GazopsClient) As String
        Return Split(client.SecurityToken, "GZTOKEN:")(1)
    End Function

    <Fact>
    Public Sub ServiceModeSignsInOnFirstUseRenewsAnExpiredTokenAndLogsInOnceMoreWhenTheServiceRefusesIt()
        Using service As GazopsServiceStub = GazopsServiceStub.Start()
            service.SetSubscription(GazopsServiceStub.AddressGazetteer)
            Dim client As New GazopsClient(service.Url, GazopsServiceStub.AddressGazetteer, "surveyor", "ordnance")
            Assert.Equal("", Token(client))

            Assert.Equal("success", Result(client.PostcodeMatch("ZX1 1AA", Nothing)))
            Dim first As String = Token(client)
            ' The first token issued by GazopsServiceStub is expected to begin with "20:".
            Assert.StartsWith("20:", first)

            ' Rewriting the time part to one minute ago while keeping the same token makes the
            ' client treat it as expired. The next call is expected to come back with a renewed
            ' token.
            client.SecurityToken = CStr(Now.AddMinutes(-1)) & "GZTOKEN:" & first
            Assert.Equal("matches", Result(client.StreetMatch("Mill Lane", False, Nothing, 10)))
            Dim renewed As String = Token(client)
            Assert.NotEqual(first, renewed)

            ' ExpireTokens makes the service refuse a token the client still holds as current.
            ' PlaceNameMatch must still answer "matches", and the token must change again.
            service.ExpireTokens()
            Assert.Equal("matches", Result(client.PlaceNameMatch("Wrenham", False, 0, 0, Nothing, 10)))
            Assert.NotEqual(renewed, Token(client))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedCredentialsAnswerInvalidSecurityTokenWithoutAskingTheService()
        Using service As GazopsServiceStub = GazopsServiceStub.Start()
            service.SetSubscription(GazopsServiceStub.AddressGazetteer)
            Dim client As New GazopsClient(service.Url, GazopsServiceStub.AddressGazetteer, "surveyor", "wrong")
            ' With a wrong password the call answers "Invalid Security Token" instead of a match,
            ' and the token part is left as "FAILED".
            Assert.Equal("Invalid Security Token", Result(client.PostcodeMatch("ZX1 1AA", Nothing)))
            Assert.Equal("FAILED", Token(client))
        End Using
    End Sub

    <Fact>
    Public Sub LocalModeLoadsTheDriverFromItsFolderAndHandsTheCallersCacheToTheDrillDown()
        Dim cache As New DesktopCacheEngine
        ' Local mode takes an assembly name, the folder returned by
        ' LocalGazetteerPublisher.Deploy, a type name, an empty config and the caller's cache. The
        ' assertions check that the CACHE_ID from the drill-down resolves in that same cache.
        Dim client As New GazopsClient("GazOpsLocalDriver.dll", LocalGazetteerPublisher.Deploy(), "GazOpsStubs.LocalGazetteerEngine", New XmlDocument, cache)
        Assert.False(client.bConfiguredAsWebService)
        Assert.Null(client.WebServiceInformation)
        Dim reply As XmlDocument = client.DrillDownAddressQuery("Church Lane", "", "", "", False, Nothing)
        Assert.Equal("success", Result(reply))
        Assert.Equal(2, reply.SelectNodes("//PICK_LIST_ENTRY").Count)
        Assert.NotNull(cache.LoadDatasetFromCache(reply.SelectSingleNode("//CACHE_ID").InnerText))
    End Sub

    <Fact>
    Public Sub ServiceInformationChecksLoginsListsGazetteersReportsRestrictionsAndHandsOutAGazetteer()
        Using service As GazopsServiceStub = GazopsServiceStub.Start()
            ' The subscription allows 3 clicks. That number reappears in the restriction text and
            ' has dropped to 2 after the two calls made on the client later in the test.
            service.SetSubscription(GazopsServiceStub.StreetGazetteer, 3)
            Dim info As New GazopsServiceInformation(service.Url)
            ' "planner" is refused with "ordnance" and accepted with "kelsford".
            Assert.False(info.CheckLogin("planner", "ordnance"))
            Assert.True(info.CheckLogin("planner", "kelsford"))
            Assert.Equal(2, info.ListGazetteers().SelectNodes("//GAZETTEER").Count)
            Dim restriction As XmlDocument = info.GetServiceRestriction(GazopsServiceStub.StreetGazetteer, "planner", "kelsford")
            Assert.Equal("Restricted", restriction.SelectSingleNode("//STATUS").InnerText)
            Assert.Equal("3 clicks remaining", restriction.SelectSingleNode("//RESTRICTION").InnerText)

            Dim gaz As GazopsClient = info.GetNamedGazetteer(GazopsServiceStub.StreetGazetteer, "planner", "kelsford")
            ' The street gazetteer answers the address drill-down with "Unsupported Operation" but
            ' still serves a postcode match. After both calls the restriction reads "2 clicks
            ' remaining", one fewer than the 3 it started with.
            Assert.Equal("Unsupported Operation", Result(gaz.DrillDownAddressQuery("Mill Lane", "", "", "", False, Nothing)))
            Assert.Equal("success", Result(gaz.PostcodeMatch("ZX2 4BA", Nothing)))
            Assert.Equal("2 clicks remaining", gaz.GetServiceRestriction().SelectSingleNode("//RESTRICTION").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub AnOpenServiceNeedsNoLogin()
        Using service As GazopsServiceStub = GazopsServiceStub.Start()
            ' With OpenAccess set, empty credentials are enough, and the token part becomes
            ' "NOTREQUIRED" instead of a signed-in token.
            service.OpenAccess = True
            service.SetSubscription(GazopsServiceStub.AddressGazetteer)
            Dim client As New GazopsClient(service.Url, GazopsServiceStub.AddressGazetteer, "", "")
            Assert.Equal("success", Result(client.PostcodeMatch("ZX1 1AA", Nothing)))
            Assert.Equal("NOTREQUIRED", Token(client))
        End Using
    End Sub

End Class
