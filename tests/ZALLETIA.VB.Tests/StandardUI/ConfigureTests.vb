Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Xml
Imports GazOpsStubs
Imports ZALLETIA.GazOps.Framework.Utility

''' <summary>The configure and manager dialogs, played through their controls.</summary>
Public Class ConfigureTests

    ''' <summary>
    ''' Switches tabMain to the tabLocal page. It must be called from inside a step callback, while
    ''' the form is shown.
    ''' </summary>
    Private Shared Sub ToLocalTab(ByVal f As Form)
        Dim tabs As TabControl = UserSteps.Ctl(Of TabControl)(f, "tabMain")
        tabs.SelectedTab = tabs.TabPages("tabLocal")
    End Sub

    <Fact>
    Public Sub WebTabSignsInListsTheGazetteersAndTakesOnlyASubscribedOne()
        Using service As GazopsServiceStub = GazopsServiceStub.Start()
            service.SetSubscription(GazopsServiceStub.StreetGazetteer, 5)
            ' unpaidOK starts as True, so the later False assertion proves the OK button really
            ' was read as disabled.
            Dim gazetteers() As String = Nothing, unpaid As String = "", unpaidOK As Boolean = True, paid As String = ""
            Dim steps As New UserSteps()
            ' The first visit to the form fills in the URL and credentials, then clicks btLogin.
            steps.Await("frmConfigureGaz", Sub(f)
                                               UserSteps.Ctl(Of ComboBox)(f, "cboURL").Text = service.Url
                                               UserSteps.Ctl(Of TextBox)(f, "txtUserName").Text = "surveyor"
                                               UserSteps.Ctl(Of TextBox)(f, "txtPassword").Text = "ordnance"
                                               UserSteps.Click(f, "btLogin")
                                           End Sub)
            ' Only StreetGazetteer is subscribed, so the gazetteer shown first after login reports
            ' "Not subscribed." with OK disabled. Setting the combo text to "ZX Streets" then
            ' switches to the subscribed one.
            steps.Await("frmConfigureGaz", Sub(f)
                                               gazetteers = UserSteps.Ctl(Of ComboBox)(f, "cboGaz").Items.Cast(Of String)().ToArray()
                                               unpaid = UserSteps.Ctl(Of Label)(f, "lblRestriction").Text
                                               unpaidOK = UserSteps.Ctl(Of Button)(f, "btOK").Enabled
                                               UserSteps.Ctl(Of ComboBox)(f, "cboGaz").Text = "ZX Streets"
                                           End Sub)
            ' "5 clicks remaining" matches the 5 passed to SetSubscription. Clicking OK here
            ' closes the dialog and hands its XML to Run.
            steps.Await("frmConfigureGaz", Sub(f)
                                               paid = UserSteps.Ctl(Of Label)(f, "lblRestriction").Text
                                               UserSteps.Click(f, "btOK")
                                           End Sub)
            ' A Nothing config takes the Configure branch, which passes an empty string, so the
            ' dialog starts with no configuration.
            Dim xml As XmlDocument = steps.Run(Function() GazDialogs.GazDialogs.Run(Nothing, "Configure", ""))

            Assert.Equal({"ZX Addresses", "ZX Streets"}, gazetteers)
            Assert.Equal("Not subscribed.", unpaid)
            Assert.False(unpaidOK)
            Assert.Equal("5 clicks remaining", paid)
            ' A service-linked configuration records the service gazetteer ID and URL. The address
            ' operation is false for the street gazetteer.
            Assert.Equal("TRUE", xml.SelectSingleNode("/GAZETTEER/LINKED_SERVICE").InnerText)
            Assert.Equal(GazopsServiceStub.StreetGazetteer, xml.SelectSingleNode("/GAZETTEER/SERVICE_GAZ_ID").InnerText)
            Assert.Equal(service.Url, xml.SelectSingleNode("/GAZETTEER/SERVICE_URL").InnerText)
            Assert.Equal("false", xml.SelectSingleNode("//OPERATION[@type='address']").InnerText)
            ' The URL just used is expected first in the history saved under the "GazDialogs"
            ' name.
            Assert.Equal(service.Url, URLHistory.LoadURLHistory("urllist.dat", "GazDialogs")(0))
        End Using
    End Sub

    <Fact>
    Public Sub LocalTabListsTheDriversValidatesTheirPropertiesAndReturnsTheirConfiguration()
        ' Deploy is run first so the local driver appears among the entries listed in cboDrivers.
        LocalGazetteerPublisher.Deploy()
        Dim drivers() As String = Nothing
        Dim steps As New UserSteps()
        ' The first OK is made with a DataFile path that does not exist. It raises a message,
        ' which AwaitMessage dismisses, and the form stays open, so the next step awaits the same
        ' form again.
        steps.Await("frmConfigureGaz", Sub(f)
                                           ToLocalTab(f)
                                           drivers = UserSteps.Ctl(Of ComboBox)(f, "cboDrivers").Items.Cast(Of String)().ToArray()
                                           Dim publisher As Object = UserSteps.Ctl(Of PropertyGrid)(f, "pgGrid").SelectedObject
                                           ' DataFile is set through TypeDescriptor on the
                                           ' PropertyGrid's selected object, so the test needs no
                                           ' reference to that object's type.
                                           TypeDescriptor.GetProperties(publisher)("DataFile").SetValue(publisher, "/nowhere/gaz.xml")
                                           UserSteps.Click(f, "btOK")
                                       End Sub).AwaitMessage()
        steps.Await("frmConfigureGaz", Sub(f)
                                           Dim publisher As Object = UserSteps.Ctl(Of PropertyGrid)(f, "pgGrid").SelectedObject
                                           ' The second OK uses DefaultDataFile, which passes
                                           ' validation and closes the dialog.
                                           TypeDescriptor.GetProperties(publisher)("DataFile").SetValue(publisher, LocalGazetteerEngine.DefaultDataFile)
                                           UserSteps.Click(f, "btOK")
                                       End Sub)
        Dim xml As XmlDocument = steps.Run(Function() GazDialogs.GazDialogs.Run(Nothing, "Configure", ""))

        Assert.Contains("ZX Local Gazetteer", drivers)
        ' Exactly one message is expected, and its text names the rejected path.
        Assert.Equal({"Data file not found: /nowhere/gaz.xml"}, steps.Messages)
        Assert.Equal("FALSE", xml.SelectSingleNode("/GAZETTEER/LINKED_SERVICE").InnerText)
        Assert.Equal("GazOpsLocalDriver.dll", xml.SelectSingleNode("/GAZETTEER/ASSEMBLY_NAME").InnerText)
        Assert.Equal("GazOpsStubs.LocalGazetteerEngine", xml.SelectSingleNode("/GAZETTEER/TYPE_NAME").InnerText)
        ' The DataFile property comes back as a PROPERTY element named DATA_FILE under CONFIG.
        Assert.Equal(LocalGazetteerEngine.DefaultDataFile, xml.SelectSingleNode("/GAZETTEER/CONFIG//PROPERTY[@name='DATA_FILE']").InnerText)
        ' The local driver reports the address operation as true, where the street service
        ' gazetteer reports false.
        Assert.Equal("true", xml.SelectSingleNode("//OPERATION[@type='address']").InnerText)
    End Sub

    <Fact>
    Public Sub ManagerAddsConfiguresRenamesKeepingNamesUniqueAndDeletes()
        Dim config As XmlDocument = LocalConfig()
        ' Giving the existing entry the name "ZX Local Gazetteer" sets up a clash with the next
        ' gazetteer added.
        config.SelectSingleNode("//GAZ_LOCALNAME").InnerText = "ZX Local Gazetteer"
        Dim added() As String = Nothing
        Dim lstGaz As Func(Of Form, ListBox) = Function(f) UserSteps.Ctl(Of ListBox)(f, "lstGaz")
        Dim steps As New UserSteps()
        ' The steps run in this order: add a local gazetteer, try a duplicate rename (refused),
        ' rename to "Kelsford", reconfigure the original entry, delete "Kelsford", and close.
        steps.Await("frmGazManager", Sub(f) UserSteps.Click(f, "btAdd"))
        steps.Await("frmConfigureGaz", Sub(f)
                                           ToLocalTab(f)
                                           UserSteps.Click(f, "btOK")
                                       End Sub)
        steps.Await("frmGazManager", Sub(f)
                                         ' The list is expected to read "ZX Local Gazetteer" and
                                         ' "ZX Local Gazetteer 1". The added entry got the suffix
                                         ' " 1" because its name was already taken.
                                         added = lstGaz(f).Items.Cast(Of String)().ToArray()
                                         UserSteps.Click(f, "btRename")
                                     End Sub)
        ' Renaming to a name already in the list brings up "Cannot have duplicate gazetteer
        ' names". AwaitMessage dismisses it, and the manager form comes back.
        steps.Await("Gazetteer Rename", Sub(f) UserSteps.Answer(f, "ZX Local Gazetteer")).AwaitMessage()
        steps.Await("frmGazManager", Sub(f) UserSteps.Click(f, "btRename"))
        steps.Await("Gazetteer Rename", Sub(f) UserSteps.Answer(f, "Kelsford"))
        steps.Await("frmGazManager", Sub(f)
                                         lstGaz(f).SelectedItem = "ZX Local Gazetteer"
                                         UserSteps.Click(f, "btConfigure")
                                     End Sub)
        ' This step also carries a check that the configure form, opened for the existing local
        ' entry, has tabLocal selected.
        steps.Await("frmConfigureGaz", Sub(f) UserSteps.Click(f, "btOK"), Function(f) UserSteps.Ctl(Of TabControl)(f, "tabMain").SelectedTab.Name = "tabLocal")
        steps.Await("frmGazManager", Sub(f)
                                         lstGaz(f).SelectedItem = "Kelsford"
                                         ' Deleting "Kelsford", the renamed added entry, should
                                         ' leave only the original. Close ends the dialog and
                                         ' returns the list XML.
                                         UserSteps.Click(f, "btDelete")
                                         UserSteps.Click(f, "btClose")
                                     End Sub)
        ' The Manager branch wraps this single config into a GAZETTEER_LIST before showing the
        ' dialog.
        Dim xml As XmlDocument = steps.Run(Function() GazDialogs.GazDialogs.Run(config, "Manager", ""))

        Assert.Equal({"ZX Local Gazetteer", "ZX Local Gazetteer 1"}, added)
        Assert.Equal({"Cannot have duplicate gazetteer names"}, steps.Messages)
        ' The one entry left keeps its name, and its postcode capability is still true after going
        ' through the configure dialog.
        Dim left As XmlNodeList = xml.SelectNodes("/GAZETTEER_CONFIG/GAZETTEER_LIST/GAZETTEER")
        Assert.Equal(1, left.Count)
        Assert.Equal("ZX Local Gazetteer", left(0).SelectSingleNode("GAZ_LOCALNAME").InnerText)
        Assert.Equal("true", left(0).SelectSingleNode("CAPABILITIES//OPERATION[@type='postcode']").InnerText)
    End Sub

End Class
