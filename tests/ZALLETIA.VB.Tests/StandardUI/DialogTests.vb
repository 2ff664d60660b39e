Imports System.Windows.Forms
Imports ZALLETIA.GazOps.Desktop.StandardUI

''' <summary>The example's Show* dialogs over the local driver stand-in, played through their controls.</summary>
Public Class DialogTests

    <Fact>
    Public Sub PostcodeDialogRefusesAnEmptyFieldSaysNoMatchForAnUnknownOneAndReturnsAFoundOne()
        ' okWhenEmpty starts as True, so the False assertion proves butOK was read as disabled
        ' while the text was only spaces.
        Dim okWhenEmpty As Boolean = True
        Dim steps As New UserSteps()
        ' Text of only spaces disables butOK. The unknown "ZX9 9ZZ" gives "No Match Found" and
        ' leaves the form open, so the second step awaits the same form.
        steps.Await("frmPostcode", Sub(f)
                                       UserSteps.Ctl(Of TextBox)(f, "txtPostcode").Text = "  "
                                       okWhenEmpty = UserSteps.Ctl(Of Button)(f, "butOK").Enabled
                                       UserSteps.Ctl(Of TextBox)(f, "txtPostcode").Text = "ZX9 9ZZ"
                                       UserSteps.Click(f, "butOK")
                                   End Sub).AwaitMessage()
        steps.Await("frmPostcode", Sub(f)
                                       ' The lower-case input "zx1 1aa" is expected to come back
                                       ' in the POSTCODE field as "ZX1 1AA".
                                       UserSteps.Ctl(Of TextBox)(f, "txtPostcode").Text = "zx1 1aa"
                                       UserSteps.Click(f, "butOK")
                                   End Sub)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "Postcode")

        Assert.False(okWhenEmpty)
        Assert.Equal({"No Match Found"}, steps.Messages)
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("ZX1 1AA", res.Fields.Item("POSTCODE").FieldValue)
        Assert.Equal("3", res.Fields.Item("ADDRESS_COUNT").FieldValue)
        ' The easting 452130 lies between the first and third envelope values, 452100 and 452160.
        Assert.Equal(452130.0, res.Location.Easting)
        Assert.Equal("452100,318400,452160,318420", res.LocationEnvelope.CastToString())
    End Sub

    <Fact>
    Public Sub StreetDialogFindsFuzzilyAndReturnsThePickedStreetWithTheCoordinatesOfTheList()
        Dim found() As String = Nothing
        Dim steps As New UserSteps()
        steps.Await("frmFindStreetOrPlace", Sub(f)
                                                ' With chkFuzzy checked, the misspelt "Hig Stret" is
                                                ' expected to list both High Streets.
                                                UserSteps.Ctl(Of TextBox)(f, "txtSearchString").Text = "Hig Stret"
                                                UserSteps.Ctl(Of CheckBox)(f, "chkFuzzy").Checked = True
                                                UserSteps.Click(f, "butFind")
                                            End Sub)
        steps.Await("frmFindStreetOrPlace", Sub(f)
                                                ' Rows reads the rows of the pick list as text, and
                                                ' Pick selects a row by that text.
                                                found = UserSteps.Rows(f, "lstPickList")
                                                UserSteps.Pick(f, "lstPickList", "High Street, Kelsford")
                                                UserSteps.Click(f, "butOK")
                                            End Sub)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "Street")

        Assert.Equal({"High Street, Kelsford", "High Street, Ormbury"}, found)
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        ' The result carries the ID and text of the picked row. Only the presence of the location
        ' and envelope is checked here.
        Assert.Equal("S07", res.UniqueID)
        Assert.Equal("High Street, Kelsford", res.FormattedAddress)
        Assert.NotNull(res.Location)
        Assert.NotNull(res.LocationEnvelope)
    End Sub

    <Fact>
    Public Sub PlaceDialogFetchesTheCoordinatesOfThePickedPlace()
        Dim steps As New UserSteps()
        steps.Await("frmFindStreetOrPlace", Sub(f)
                                                ' Searching "Kelsford" also lists "Little Kelsford".
                                                ' Picking that row yields P004, a Hamlet whose
                                                ' easting of 449300 lies between the envelope values
                                                ' 449000 and 449600.
                                                UserSteps.Ctl(Of TextBox)(f, "txtSearchString").Text = "Kelsford"
                                                UserSteps.Click(f, "butFind")
                                            End Sub)
        steps.Await("frmFindStreetOrPlace", Sub(f)
                                                UserSteps.Pick(f, "lstPickList", "Little Kelsford")
                                                UserSteps.Click(f, "butOK")
                                            End Sub)
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "Place")

        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("P004", res.UniqueID)
        Assert.Equal("Hamlet", res.Fields.Item("PLACE_TYPE").FieldValue)
        Assert.Equal(449300.0, res.Location.Easting)
        Assert.Equal("449000,312300,449600,312900", res.LocationEnvelope.CastToString())
    End Sub

    <Fact>
    Public Sub AddressDialogDrillsDownStepsBackWithPreviousAndAcceptsOneAddress()
        Dim towns(), addresses() As String
        Dim matched As String = ""
        Dim steps As New UserSteps()
        ' Find lists the towns for "Church Lane". Each btSelect goes one level deeper, from town
        ' to addresses to a single match.
        steps.Await("frmAddress", Sub(f)
                                      UserSteps.Ctl(Of TextBox)(f, "txtSearchString").Text = "Church Lane"
                                      UserSteps.Click(f, "butFind")
                                  End Sub)
        steps.Await("frmAddress", Sub(f)
                                      towns = UserSteps.Rows(f, "lstPickList")
                                      UserSteps.Pick(f, "lstPickList", "Ormbury Green")
                                      UserSteps.Click(f, "btSelect")
                                  End Sub)
        steps.Await("frmAddress", Sub(f)
                                      addresses = UserSteps.Rows(f, "lstPickList")
                                      UserSteps.Pick(f, "lstPickList", "3 Church Lane, Ormbury Green, ZX1 3AA")
                                      UserSteps.Click(f, "btSelect")
                                  End Sub)
        steps.Await("frmAddress", Sub(f)
                                      matched = UserSteps.Ctl(Of TextBox)(f, "txtMatch").Text
                                      ' btPrevious goes back one level to the address list, where
                                      ' a different address is picked in place of the first
                                      ' choice.
                                      UserSteps.Click(f, "btPrevious")
                                      UserSteps.Pick(f, "lstPickList", "1 Church Lane, Ormbury Green, ZX1 3AA")
                                      UserSteps.Click(f, "btSelect")
                                  End Sub)
        steps.Await("frmAddress", Sub(f) UserSteps.Click(f, "butOK"))
        Dim res As GazDialogResult = Show(steps, LocalConfig(), "Address")

        ' The towns are sorted before comparing, so the order in which the list shows them does
        ' not matter.
        Assert.Equal({"Ormbury", "Ormbury Green"}, towns.OrderBy(Function(t) t))
        Assert.Equal(2, addresses.Length)
        ' The match shown before going back was "3 Church Lane". The final result is "1 Church
        ' Lane" with ID 100015, so the earlier choice was replaced.
        Assert.Contains("3 Church Lane", matched)
        Assert.Equal(GazDialogResult.OpResult.eSuccess, res.ResultCode)
        Assert.Equal("100015", res.UniqueID)
        ' Replace joins the multi-line FormattedAddress with ", " in the same way Describe does.
        Assert.Equal("1 Church Lane, Ormbury Green, ZX1 3AA", Replace(res.FormattedAddress, vbNewLine, ", "))
        Assert.Equal(454600.0, res.Location.Easting)
    End Sub

End Class
