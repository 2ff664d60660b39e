Imports System.Windows.Forms
Imports System.Net
Imports System.Net.Sockets
Imports ZALLETIA.GazOps.Desktop.StandardUI

''' <summary>
''' Each test runs GazDialogs.Run through UserSteps.Run, which plays the user's clicks on the forms
''' named in its queued steps. A step that throws, a step left undone, or a dialog still open after
''' 30 seconds fails the test.
''' </summary>
Public Class LookupTests

    <Fact>
    Public Sub LookupPostcodeAnswersWithoutAPicker()
        ' No steps are queued, so any form that opened would sit untouched until Run's 30-second
        ' limit closed it and failed the test. A pass therefore shows the postcode is answered
        ' without a dialog.
        Dim res As GazDialogResult = Show(New UserSteps(), LocalConfig(), "LookupPostcode", "ZX2 4FA")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        ' UniqueID echoes the postcode text itself.
        Assert.Equal("ZX2 4FA", res.UniqueID)
        Assert.Equal(449325.0, res.Location.Easting)
    End Sub

    <Fact>
    Public Sub LookupStreetOpensThePickerAndTakesThePickedStreetAsListed()
        Dim steps As New UserSteps()
        ' This step fires only once frmSimplePicker is the top visible form. Pick selects by the
        ' second column and asserts that the row was found before OK is clicked.
        steps.Await("frmSimplePicker", Sub(f)
                                           UserSteps.Pick(f, "lstPickList", "Station Road, Kelsford")
                                           UserSteps.Click(f, "butOK")
                                       End Sub)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "LookupStreet", "Station Road")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        ' The expected id belongs to the row picked by its listed text, so this checks that the
        ' selection reached the result.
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
        ' The place's attributes come back as text in Fields, keyed by name.
        Assert.Equal("940", res.Fields.Item("POPULATION").FieldValue)
        Assert.Equal(454600.0, res.Location.Easting)

        ' A data set with a decimal coordinate, read where the culture writes a decimal comma
        Dim data As String = IO.Path.Combine(IO.Path.GetTempPath(), "decimal-gazetteer.xml")
        ' Under de-DE the dot is a group separator, so a culture-sensitive parse would misread
        ' 452300.5. The exact values asserted below show the reader parses these attributes
        ' independently of culture.
        IO.File.WriteAllText(data, "<GAZETTEER_DATA><PLACE id=""P1"" name=""Ormbury"" type=""Town"" population=""1"" e=""452300.5"" n=""318400.25"" minx=""452000.5"" miny=""318000"" maxx=""452600"" maxy=""318800""/></GAZETTEER_DATA>")
        Dim config As Xml.XmlDocument = LocalConfig()
        ' Replacing the whole CONFIG content leaves DATA_FILE, pointing at the temp file, as the
        ' only property the driver sees.
        config.SelectSingleNode("//CONFIG").InnerXml = "<PROPERTY_GROUP name=""DATA""><PROPERTY name=""DATA_FILE"">" & data & "</PROPERTY></PROPERTY_GROUP>"
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is saved before the switch and restored in Finally, so a failed lookup
        ' cannot leave de-DE on this thread for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' OK is clicked without a Pick, so the asserts rely on the picker returning the one
            ' place in the file.
            res = Show(New UserSteps().Await("frmSimplePicker", Sub(f) UserSteps.Click(f, "butOK")), config, "LookupPlace", "Ormbury")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(452300.5, res.Location.Easting)
        Assert.Equal(452000.5, res.LocationEnvelope.MinX)
    End Sub

    <Fact>
    Public Sub LookupAddressOpensTheAddressPickerOnTheFirstAnswerAndSelectDrillsIntoThePreselectedEntry()
        ' first is filled inside the step on the UI thread and read after Show returns. It keeps
        ' the top row exactly as the dialog first listed it.
        Dim first As String = ""
        Dim steps As New UserSteps()
        steps.Await("frmSimpleAddress", Sub(f)
                                            first = UserSteps.Rows(f, "lstPickList")(0)
                                            UserSteps.Click(f, "btSelect")
                                        End Sub)
        ' A drill cancelled while its waiting window shows leaves the list as it was, and Select drills again
        steps.Await("frmProcessing", Sub(f) UserSteps.Click(f, "btCancel"))
        steps.Await("frmSimpleAddress", Sub(f) UserSteps.Click(f, "btSelect"))
        ' The ready check keeps this step queued until butOK is enabled. A click on a disabled
        ' button does nothing, so clicking earlier would leave the dialog open until the time
        ' limit.
        steps.Await("frmSimpleAddress", Sub(f) UserSteps.Click(f, "butOK"), Function(f) UserSteps.Ctl(Of Button)(f, "butOK").Enabled)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "LookupAddress", "Mill Road Ormbury")
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("14 Mill Road, Ormbury, ZX1 1DA", first)
        ' FormattedAddress puts each part on its own line. Joined with commas, it must equal the
        ' first listed row, showing that Select drilled into the preselected entry.
        Assert.Equal(first, Replace(res.FormattedAddress, vbNewLine, ", "))
    End Sub


    <Fact>
    Public Sub CancelStopsALookupThatGetsNoAnswer()
        ' Port 0 lets the system choose a free port. The listener accepts connections but never
        ' answers, so the lookup waits until it is cancelled.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim url As String = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/gazops.asmx"
            Dim started As DateTime = Now
            Dim worker As Threading.Thread = Nothing
            ' This reads frmProcessing's private oThread by reflection. Cancel is then clicked
            ' only once a worker thread exists, and the test keeps it to join later.
            Dim working As Func(Of Form, Boolean) = Function(f)
                                                        worker = CType(f.GetType().GetField("oThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), Threading.Thread)
                                                        Return worker IsNot Nothing
                                                    End Function
            Dim res As GazDialogResult = New UserSteps().Await("frmProcessing", Sub(f) UserSteps.Click(f, "btCancel"), working).
                Run(Function() GazDialogs.GazDialogs.Run(ServiceConfig(url, "G1"), "LookupStreet", "High Street"))
            Assert.Equal(GazDialogResult.OpResult.eCancelled, res.ResultCode)
            ' The cancel must end the dialog well before any wait on the silent server would give
            ' up.
            Assert.True(Now.Subtract(started).TotalSeconds < 20)
            ' Join returns False if the worker is still running five seconds after the dialog
            ' closed.
            Assert.True(worker.Join(5000), "the cancelled worker thread still runs")
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TheServicesRefusalsReachTheCaller()
        Using service As GazopsStubs.GazopsServiceStub = GazopsStubs.GazopsServiceStub.Start()
            Dim config As Xml.XmlDocument = ServiceConfig(service.Url, GazopsStubs.GazopsServiceStub.AddressGazetteer)
            ' lookup closes over config, so the later password change applies to every call after
            ' it. Show returns Object, hence the CType.
            Dim lookup As Func(Of String, GazDialogResult.OpResult) = Function(postcode) CType(Show(New UserSteps(), config, "LookupPostcode", postcode), GazDialogResult).ResultCode
            Assert.Equal(GazDialogResult.OpResult.eNotSubscribed, lookup("ZX1 1AA"))
            ' After SetSubscription the same service answers differently. An unknown postcode
            ' reports no match, and the earlier postcode now reports insufficient clicks instead
            ' of not subscribed.
            service.SetSubscription(GazopsStubs.GazopsServiceStub.AddressGazetteer, 1)
            Assert.Equal(GazDialogResult.OpResult.eNoMatchFound, lookup("ZX9 9ZZ"))
            Assert.Equal(GazDialogResult.OpResult.eInsufficientClicks, lookup("ZX1 1AA"))
            config.SelectSingleNode("//SERVICE_PASSWORD").InnerText = "wrong"
            Assert.Equal(GazDialogResult.OpResult.eInvalidSecurityToken, lookup("ZX1 1AA"))
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedConnectionIsAConnectionError()
        ' The port is taken and released at once, so a connection to it is refused rather than
        ' left unanswered as in the cancel test.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim url As String = "http://127.0.0.1:" & CType(closed.LocalEndpoint, IPEndPoint).Port & "/gazops.asmx"
        closed.Stop()
        Dim res As GazDialogResult = New UserSteps().Run(Function() GazDialogs.GazDialogs.Run(ServiceConfig(url, "G1"), "LookupPostcode", "ZX1 1AA"))
        Assert.Equal(GazDialogResult.OpResult.eConnectionError, res.ResultCode)
    End Sub

End Class
