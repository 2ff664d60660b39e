Option Strict Off
Option Explicit On
Imports System.Xml
Imports ZALLETIA.GazOps.Framework.Discovery
Imports ZALLETIA.GazOps.Framework.GazopsCore
Imports Microsoft.Win32
Imports ZALLETIA.GazOps.Framework.Utility


Partial Friend Class frmConfigureGaz

    ''' <summary>
    ''' Clone of the gazetteer definition assigned through ConfiguredGazetteer. BindExistingUI reads
    ''' it once, on the first activation, to prefill either tab. It stays Nothing when a new
    ''' gazetteer is being configured.
    ''' </summary>
    Private oGazXML As System.Xml.XmlDocument
    ''' <summary>
    ''' Client handed to the login worker in DoLogin. Every credential or URL edit sets it back to
    ''' Nothing, so a later login does not reuse it.
    ''' </summary>
    Private oGaz As GazopsClient
    ''' <summary>
    ''' Service information for the URL in cboURL. ConfigureUI treats Nothing as the logged-out
    ''' state and keeps the gazetteer group and OK disabled until DoLogin or BindExistingUI sets it.
    ''' </summary>
    Private oWebService As GazopsServiceInformation
    ''' <summary>
    ''' Restriction XML keyed by service gazetteer ID. It is recreated empty at each login, so
    ''' BindServiceRestriction only calls the service for IDs it has not already fetched.
    ''' </summary>
    Private oServiceRestrict As Collections.Hashtable
    ''' <summary>
    ''' Gazetteer list returned by the login. Each GAZETTEER node supplies the GAZ_NAME, GAZ_ID and
    ''' GAZ_DESCRIPTION used to fill cboGaz and resolve the selection.
    ''' </summary>
    Private oGazList As Xml.XmlDocument
    ''' <summary>
    ''' Set only by SetServiceRestrictFlags, and True only for a successful result whose status is
    ''' Restricted or Unrestricted. ConfigureUI will not enable OK on the web tab while it is False.
    ''' </summary>
    Private mbLegalService As Boolean = False
    ''' <summary>
    ''' Marker entry put in cboGaz when a saved gazetteer ID is missing from the service list.
    ''' ConfigureUI and cboGaz_SelectedValueChanged compare against this exact text.
    ''' </summary>
    Private kNofFound As String = "Could not be found"
    ''' <summary>
    ''' Recently used service URLs, loaded in the constructor and written back when the form closes.
    ''' </summary>
    Private moURLs As URLHistory
    ''' <summary>
    ''' Local name taken from an existing definition. When it is empty, BuildGazXML uses the
    ''' selected gazetteer or driver name as GAZ_LOCALNAME instead.
    ''' </summary>
    Private msLocalName As String
    ''' <summary>
    ''' Capabilities XML of the selected service gazetteer. BuildGazXML copies its
    ''' OPERATIONS_SUPPORT and COORDINATE_TYPE nodes into the web definition.
    ''' </summary>
    Private oDriverCap As System.Xml.XmlDocument
    ''' <summary>
    ''' Service gazetteer ID written to SERVICE_GAZ_ID. It is set by login results and by choosing a
    ''' name in cboGaz.
    ''' </summary>
    Private mSelectedGazID As String
    ''' <summary>
    ''' Capabilities XML keyed by gazetteer ID, filled alongside oServiceRestrict whenever a
    ''' restriction result is cached.
    ''' </summary>
    Private oDriverCapabilities As Collections.Hashtable
    ''' <summary>
    ''' Set when ConfiguredGazetteer is assigned. Binding can show message boxes and run a login, so
    ''' it waits for the Activated event instead of running inside the setter.
    ''' </summary>
    Private bDoDelayedRun As Boolean = False
    Private mHelp As ShowHelp
    Private mError As ExternalErrorConnect

    'Local Drivers**************

    Private mDVL As DriverList
    ''' <summary>
    ''' Driver list item selected on the local tab. It is the source of GAZ_NAME and GAZ_DESCRIPTION
    ''' for a local definition.
    ''' </summary>
    Private mDVI As DriverListItem
    ''' <summary>
    ''' Publisher of the selected local driver. The property grid edits it, and BuildGazXML and
    ''' btOK_Click read its assembly path, type name, configuration XML and validation from it.
    ''' </summary>
    Private mDVC As DriverPublisher
    ''' <summary>
    ''' Publishers keyed by driver name. Switching back to a driver reuses its publisher, keeping
    ''' any property grid edits, instead of loading a new one.
    ''' </summary>
    Private mDCHash As New Hashtable
    Private msUsingAppName As String = ""

    ''' <summary>
    ''' Folder used to load and save urllist.dat.
    ''' </summary>
    Private msUsingAppStorageFolder As String = ""

    Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
        Set(ByVal Value As ExternalErrorConnect)
            mError = Value
        End Set
    End Property


    ''' <summary>
    ''' Assigning Nothing hides the Help button; any other value shows it.
    ''' </summary>
    Public WriteOnly Property HelpConnector() As ShowHelp
        Set(ByVal Value As ShowHelp)
            mHelp = Value
            If mHelp Is Nothing Then
                Me.btHelp.Visible = False
            Else
                Me.btHelp.Visible = True
            End If
        End Set
    End Property

    Public Property UsingApplicationName() As String
        Get
            Return msUsingAppName
        End Get
        Set(ByVal Value As String)
            msUsingAppName = Value
        End Set
    End Property

    Public Property UsingApplicationStorageFolder() As String
        Get
            Return msUsingAppStorageFolder
        End Get
        Set(ByVal Value As String)
            Me.msUsingAppStorageFolder = Value
        End Set
    End Property

    Public Property FormCaption() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the URL history from the storage folder and falls back to an empty history when
    ''' loading yields Nothing. It then merges in registry URLs and fills cboURL.
    ''' </summary>
    Public Sub New(ByVal sUsingAppStorageFolder As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.msUsingAppStorageFolder = sUsingAppStorageFolder
        moURLs = URLHistory.LoadURLHistory("urllist.dat", sUsingAppStorageFolder)
        If moURLs Is Nothing Then
            moURLs = New URLHistory()
        End If
        ' Must run after moURLs is known to be non-null, because AddESRIURL adds to it without
        ' checking.
        AddESRIURL()
        RebindURLlist()
        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "public interface"

    ''' <summary>
    ''' Refills cboDrivers from mDVL, so mDVL must already be set. It preselects the given item by
    ''' name, or otherwise the first entry. Changing the selection can raise
    ''' cboDrivers_SelectedIndexChanged, which is where the publisher for the driver is loaded or
    ''' taken from mDCHash.
    ''' </summary>
    Private Sub InitiateLocalDrivers(ByVal odli As DriverListItem)
        Dim odlitem As DriverListItem
        Dim oDirlog As ZALLETIA.GazOps.Framework.Discovery.DriverDiscovery
        Dim oDirList As ZALLETIA.GazOps.Framework.Discovery.DriverList
        Me.cboDrivers.Items.Clear()
        For Each odlitem In mDVL
            Me.cboDrivers.Items.Add(odlitem.Name)
        Next
        If Not (odli Is Nothing) Then
            Me.cboDrivers.Text = odli.Name
        Else
            If Me.cboDrivers.Items.Count > 0 Then Me.cboDrivers.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' The grid edits mDVC directly, so changes apply to the publisher object that BuildGazXML and
    ''' validation read later.
    ''' </summary>
    Private Sub BindPropertyGrid()

        If mDVC Is Nothing Then
            Me.pgGrid.SelectedObject = Nothing
        Else
            Me.pgGrid.SelectedObject = mDVC
        End If
    End Sub

    ''' <summary>
    ''' Get builds a new document from the current UI state and returns Nothing while OK is
    ''' disabled. Set keeps a clone and only records the local name. Binding to the controls is
    ''' deferred to the first activation.
    ''' </summary>
    Public Property ConfiguredGazetteer() As System.Xml.XmlDocument
        Get
            Return Me.BuildGazXML
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            If Not value Is Nothing Then
                oGazXML = value.Clone

            Else
                oGazXML = Nothing
            End If

            If Not oGazXML Is Nothing Then
                If Not oGazXML.SelectSingleNode("//GAZ_LOCALNAME") Is Nothing Then
                    Me.msLocalName = oGazXML.SelectSingleNode("//GAZ_LOCALNAME").InnerText
                End If
            End If
            bDoDelayedRun = True


        End Set
    End Property


    ''' <summary>
    ''' Builds one of two shapes. The web tab produces a linked-service definition with URL,
    ''' credentials and service gazetteer ID. The local tab produces the assembly file name and
    ''' folder, type name and driver CONFIG. For example, an AssemblyPath of C:\Drivers\X.dll gives
    ''' ASSEMBLY_NAME X.dll and ASSEMBLY_FOLDER C:\Drivers.
    ''' </summary>
    Private Function BuildGazXML() As System.Xml.XmlDocument
        ' A disabled OK means ConfigureUI found no complete configuration, so callers get Nothing
        ' instead of a partial document.
        If Me.btOK.Enabled = False Then Return Nothing
        Dim out As Xml.XmlDocument
        If Me.tabMain.SelectedTab.Name = "tabWeb" Then
            'Service is online 
            out = New Xml.XmlDocument
            out.LoadXml("<GAZETTEER><GAZ_NAME/><GAZ_LOCALNAME/><GAZ_DESCRIPTION/><CONFIG/><LINKED_SERVICE/><SERVICE_URL/><SERVICE_GAZ_ID/><SERVICE_PASSWORD/><SERVICE_USERNAME/><CAPABILITIES/></GAZETTEER>")
            If Me.msLocalName = "" Then
                out.SelectSingleNode("//GAZ_LOCALNAME").InnerText = Me.cboGaz.Text
            Else
                out.SelectSingleNode("//GAZ_LOCALNAME").InnerText = Me.msLocalName
            End If

            out.SelectSingleNode("//GAZ_NAME").InnerText = Me.cboGaz.Text
            out.SelectSingleNode("//GAZ_DESCRIPTION").InnerText = Me.lblDescription.Text

            out.SelectSingleNode("//SERVICE_URL").InnerText = Me.cboURL.Text
            out.SelectSingleNode("//SERVICE_GAZ_ID").InnerText = Me.mSelectedGazID
            out.SelectSingleNode("//LINKED_SERVICE").InnerText = "TRUE"
            out.SelectSingleNode("//SERVICE_USERNAME").InnerText = Me.txtUserName.Text
            out.SelectSingleNode("//SERVICE_PASSWORD").InnerText = Me.txtPassword.Text
            ' Depends on oDriverCap having been set by BindServiceRestriction for the selected
            ' gazetteer. Only the two named capability nodes are copied.
            out.SelectSingleNode("//CAPABILITIES").InnerXml = Me.oDriverCap.SelectSingleNode("//OPERATIONS_SUPPORT").OuterXml & Me.oDriverCap.SelectSingleNode("//COORDINATE_TYPE").OuterXml
            Return out
        Else
            out = New Xml.XmlDocument
            out.LoadXml("<GAZETTEER><GAZ_NAME/><ASSEMBLY_NAME/><ASSEMBLY_FOLDER/><TYPE_NAME/><GAZ_LOCALNAME/><GAZ_DESCRIPTION/><CONFIG/><LINKED_SERVICE/><CAPABILITIES/></GAZETTEER>")
            If Me.msLocalName = "" Then
                out.SelectSingleNode("//GAZ_LOCALNAME").InnerText = Me.mDVI.Name
            Else
                out.SelectSingleNode("//GAZ_LOCALNAME").InnerText = Me.msLocalName
            End If

            out.SelectSingleNode("//GAZ_NAME").InnerText = Me.mDVI.Name
            out.SelectSingleNode("//ASSEMBLY_NAME").InnerText = System.IO.Path.GetFileName(mDVC.AssemblyPath)
            out.SelectSingleNode("//ASSEMBLY_FOLDER").InnerText = System.IO.Path.GetDirectoryName(mDVC.AssemblyPath)
            out.SelectSingleNode("//TYPE_NAME").InnerText = mDVC.DriverTypeName
            out.SelectSingleNode("//GAZ_DESCRIPTION").InnerText = Me.mDVI.Description

            out.SelectSingleNode("//LINKED_SERVICE").InnerText = "FALSE"
            ' Only the children of the publisher's configuration root are copied, so the
            ' template's CONFIG element becomes their parent.
            out.SelectSingleNode("//CONFIG").InnerXml = mDVC.XMLConfiguration.DocumentElement.InnerXml
            ' A driver is instantiated with Nothing here only to read its capabilities document.
            Dim xmlCapabilities As Xml.XmlDocument = mDVC.InstantiateDriver(Nothing).DriverCapabilities
            out.SelectSingleNode("//CAPABILITIES").InnerXml = xmlCapabilities.SelectSingleNode("//OPERATIONS_SUPPORT").OuterXml & xmlCapabilities.SelectSingleNode("//COORDINATE_TYPE").OuterXml
            xmlCapabilities = Nothing
            Return out
        End If
    End Function
    ''' <summary>
    ''' For a linked service, it reruns the login with the saved URL, credentials and gazetteer ID
    ''' to restore the list, selection and restriction. For a local driver, it finds the installed
    ''' driver whose name equals GAZ_NAME and loads its publisher with the saved CONFIG. If that
    ''' driver is missing, it warns and falls back to the first installed driver.
    ''' </summary>
    Private Sub BindExistingUI()
        If Not oGazXML Is Nothing Then
            ' BuildGazXML writes TRUE or FALSE here, and both convert to Boolean.
            If CType(oGazXML.SelectSingleNode("//LINKED_SERVICE").InnerText, Boolean) = True Then
                'Configure Gaz Dialog should select correct Tab when editing a gazetteer.
                Me.tabMain.SelectedTab = tabWeb
                Me.cboURL.Text = oGazXML.SelectSingleNode("//SERVICE_URL").InnerText
                Me.txtUserName.Text = oGazXML.SelectSingleNode("//SERVICE_USERNAME").InnerText
                Me.txtPassword.Text = oGazXML.SelectSingleNode("//SERVICE_PASSWORD").InnerText

                ' Fresh caches, as in DoLogin, so results from any earlier service are not reused.
                Me.oServiceRestrict = New Hashtable
                Me.oDriverCapabilities = New Hashtable
                Me.oGaz = Nothing
                Me.oWebService = New GazopsServiceInformation(Me.cboURL.Text)
                Dim gw As New GazWorker

                Dim opr As GazDialogResult
                gw.mGaz = Nothing
                gw.msUser = Me.txtUserName.Text
                gw.msPassword = Me.txtPassword.Text
                gw.mGazWebInfo = oWebService
                gw.gazID = oGazXML.SelectSingleNode("//SERVICE_GAZ_ID").InnerText
                ' The result can carry restriction and capabilities for opr.mGazid, and these are
                ' cached below.
                gw.OpWork = GazWorker.optypes.eLoginListItemRestrict

                opr = DoThreadedWork(gw)

                If opr.ResultCode = GazDialogResult.OpResult.eCancelled Then
                    Me.oGaz = Nothing
                    Me.ConfigureUI()
                    Exit Sub
                ElseIf opr.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
                    Me.oGaz = Nothing
                    Me.HandleUIError(opr.ErrorMessage, opr.ErrorStack)
                    Me.ConfigureUI()
                    Exit Sub
                ElseIf opr.ResultCode = GazDialogResult.OpResult.eConnectionError Then
                    Me.oGaz = Nothing
                    Me.HandleConnectionError()
                    Me.ConfigureUI()
                    Exit Sub
                End If
                ' The URL is recorded once the call was neither cancelled nor failed, even if the
                ' credentials are then rejected.
                If Not moURLs Is Nothing Then
                    moURLs.AddOrPromote(Trim(Me.cboURL.Text))
                    Me.RebindURLlist()
                End If
                If Not opr.mbLoginOK Then
                    MessageBox.Show(Me, "Failed to login with these credentials", "Gazetteer Properties", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Me.oGaz = Nothing
                    Me.ConfigureUI()
                    Exit Sub
                End If
                Me.oGazList = opr.mlistGaz
                Me.mSelectedGazID = opr.mGazid

                ' Caching before PopulateGazetteerList matters. Setting cboGaz.Text there can
                ' raise cboGaz_SelectedValueChanged, and BindServiceRestriction then finds this
                ' entry without a second service call.
                If Not opr.mserviceRestrict Is Nothing And Not opr.mGazid = "" Then
                    oServiceRestrict.Add(opr.mGazid, opr.mserviceRestrict)
                End If
                If Not opr.oDriverCapab Is Nothing And Not opr.mGazid = "" Then
                    oDriverCapabilities.Add(opr.mGazid, opr.oDriverCapab)
                End If
                Me.PopulateGazetteerList(opr.mGazid)

            Else
                Dim odlitem As DriverListItem
                Dim moDriverListItem As DriverListItem

                moDriverListItem = Nothing
                Me.mDVC = Nothing
                ' Publishers from any earlier binding are dropped so the saved CONFIG is not mixed
                ' with stale edits.
                mDCHash.Clear()
                ' Assigning mDVL here also stops tabMain_SelectedIndexChanged from running
                ' discovery again.
                mDVL = ZALLETIA.GazOps.Framework.Discovery.DriverDiscovery.ListInstalledGazopsDrivers()
                For Each odlitem In mDVL
                    If odlitem.Name = oGazXML.SelectSingleNode("//GAZ_NAME").InnerText Then
                        moDriverListItem = odlitem
                        Exit For
                    End If
                Next
                If moDriverListItem Is Nothing Then
                    MessageBox.Show(Me, "Failed to find locally installed driver.", "Gazetteer Properties", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' With no installed drivers, mDVC stays Nothing and cboDrivers stays empty, so
                    ' ConfigureUI keeps OK disabled.
                    If mDVL.Count > 0 Then
                        moDriverListItem = Me.mDVL.Item(0)
                        mDVC = ZALLETIA.GazOps.Framework.Discovery.DriverDiscovery.GetDriverPublisher( _
                            moDriverListItem.TypeName, _
                            moDriverListItem.AssemblyPath)
                        mDCHash.Add(moDriverListItem.Name, Me.mDVC)
                    End If
                Else
                    mDVC = ZALLETIA.GazOps.Framework.Discovery.DriverDiscovery.GetDriverPublisher( _
                        moDriverListItem.TypeName, _
                        moDriverListItem.AssemblyPath)
                    Dim xmlConfig As Xml.XmlDocument
                    xmlConfig = New Xml.XmlDocument
                    ' The saved CONFIG element is loaded as its own document, with CONFIG as its
                    ' root.
                    xmlConfig.LoadXml(Me.oGazXML.DocumentElement.SelectSingleNode("CONFIG").OuterXml)
                    Me.mDVC.XMLConfiguration = xmlConfig
                    ' Caching by name matters here. InitiateLocalDrivers selects this driver, and
                    ' cboDrivers_SelectedIndexChanged then reuses this configured publisher
                    ' instead of loading a blank one.
                    mDCHash.Add(moDriverListItem.Name, Me.mDVC)
                End If
                Me.mDVI = moDriverListItem
                Me.InitiateLocalDrivers(Me.mDVI)
                Me.BindPropertyGrid()
                'Configure Gaz Dialog should select correct Tab when editing a gazetteer.
                Me.tabMain.SelectedTab = tabLocal
            End If
        End If
        Me.ConfigureUI()
    End Sub

    ''' <summary>
    ''' While the group is enabled, the labels get a white background so they read as fields;
    ''' otherwise they blend into the form.
    ''' </summary>
    Private Sub DoLabelUI()
        If Me.grpGaz.Enabled Then
            Me.lblDescription.BackColor = System.Drawing.Color.White
            Me.lblRestriction.BackColor = System.Drawing.Color.White
        Else
            Me.lblDescription.BackColor = Me.BackColor
            Me.lblRestriction.BackColor = Me.BackColor
        End If


    End Sub
    ''' <summary>
    ''' On the web tab, it checks in order that the user is logged in, the list is non-empty, the
    ''' selection is not the not-found marker, and the service is legal. The first failing check
    ''' disables OK and exits. Login is enabled only while logged out with a non-blank URL. On the
    ''' local tab, OK is enabled only when a driver is selected.
    ''' </summary>
    Private Sub ConfigureUI()
        If Me.tabMain.SelectedTab.Name = "tabWeb" Then
            If Me.oWebService Is Nothing Then
                Me.btOK.Enabled = False
                Me.grpGaz.Enabled = False

                Me.lblDescription.Text = ""
                Me.lblRestriction.Text = ""
                ' Logging out, such as after a URL edit, also empties the gazetteer list.
                Me.cboGaz.Items.Clear()
                If Trim(Me.cboURL.Text) <> "" Then
                    Me.btLogin.Enabled = True
                Else
                    Me.btLogin.Enabled = False
                End If
                DoLabelUI()
                Exit Sub

            End If

            Me.grpGaz.Enabled = True
            If Me.cboGaz.Items.Count = 0 Then
                Me.btOK.Enabled = False
                Me.lblDescription.Text = ""
                Me.lblRestriction.Text = ""
                Me.btLogin.Enabled = False
                DoLabelUI()
                Exit Sub
            End If
            If Me.cboGaz.Text = Me.kNofFound Then
                Me.btOK.Enabled = False
                Me.lblDescription.Text = ""
                Me.lblRestriction.Text = ""
                Me.btLogin.Enabled = False
                DoLabelUI()
                Exit Sub
            End If
            If Me.mbLegalService = False Then
                Me.btOK.Enabled = False
                Me.btLogin.Enabled = False
                DoLabelUI()
                Exit Sub
            End If
            DoLabelUI()
            Me.btLogin.Enabled = False
            Me.btOK.Enabled = True

        Else
            If Me.cboDrivers.Items.Count > 0 Then
                If Me.cboDrivers.SelectedIndex >= 0 Then
                    Me.btOK.Enabled = True
                Else
                    Me.btOK.Enabled = False
                End If
            Else
                Me.btOK.Enabled = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Changing credentials discards the client so it is not reused with the old login.
    ''' </summary>
    Private Sub txtUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.TextChanged
        Me.oGaz = Nothing
        Me.ConfigureUI()
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        Me.oGaz = Nothing
        Me.ConfigureUI()
    End Sub

    ''' <summary>
    ''' Any URL edit drops the service information. ConfigureUI then returns to the logged-out state
    ''' and Login becomes available again.
    ''' </summary>
    Private Sub cboURL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboURL.TextChanged
        Try
            Me.oGaz = Nothing
            Me.oWebService = Nothing
            Me.ConfigureUI()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btLogin.Click

        Try
            DoLogin()
        Catch ex As Exception
            Me.HandleUIError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the worker inside the modal frmProcessing dialog, blocking until that dialog closes. It
    ''' then returns the dialog's OperationResult and disposes the dialog.
    ''' </summary>
    Private Function DoThreadedWork(ByVal instruct As GazWorker) As GazDialogResult
        Dim frmProcess As New frmProcessing
        frmProcess.WorkToDo = instruct
        frmProcess.ShowDialog(Me)
        DoThreadedWork = frmProcess.OperationResult
        frmProcess.Dispose()

    End Function
    ''' <summary>
    ''' Finds the list node whose GAZ_NAME matches the selection; if names repeat, the last match
    ''' wins. It takes that node's ID and description, then binds its restriction. Blank text and
    ''' the not-found marker skip the lookup.
    ''' </summary>
    Private Sub cboGaz_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboGaz.SelectedValueChanged
        Dim srcGazID As String
        Dim onode As Xml.XmlNode
        If cboGaz.Text <> Me.kNofFound And Me.cboGaz.Text <> "" Then
            For Each onode In oGazList.SelectNodes("//GAZETTEER")
                If onode.SelectSingleNode("GAZ_NAME").InnerText = cboGaz.Text Then
                    srcGazID = onode.SelectSingleNode("GAZ_ID").InnerText
                    Me.mSelectedGazID = srcGazID
                    Me.lblDescription.Text = onode.SelectSingleNode("GAZ_DESCRIPTION").InnerText
                End If
            Next
            Me.BindServiceRestriction(srcGazID)
        End If
        Me.ConfigureUI()
    End Sub

    ''' <summary>
    ''' A cached ID is applied at once. Otherwise the service is asked for restriction and
    ''' capabilities, and an eInternal result is cached and applied. Cancellation or any error
    ''' clears mbLegalService and asks the user to re-select, which keeps OK disabled.
    ''' </summary>
    Private Sub BindServiceRestriction(ByVal gazid As String)
        If Me.oServiceRestrict.Contains(gazid) Then
            Me.SetServiceRestrictFlags(Me.oServiceRestrict.Item(gazid))
            Me.oDriverCap = Me.oDriverCapabilities.Item(gazid)
            Me.ConfigureUI()
        Else
            Dim gw As New GazWorker
            Dim opr As GazDialogResult
            gw.mGaz = Nothing
            gw.mGazWebInfo = Me.oWebService
            gw.msUser = Me.txtUserName.Text
            gw.msPassword = Me.txtPassword.Text
            gw.OpWork = GazWorker.optypes.eRestrictAndCapabilities
            gw.gazID = gazid
            opr = Me.DoThreadedWork(gw)
            If opr.ResultCode = GazDialogResult.OpResult.eCancelled Then
                mbLegalService = False
                Me.lblRestriction.Text = "Operation Cancelled. Please re-select."
                ConfigureUI()
                Exit Sub
            ElseIf opr.ResultCode = GazDialogResult.OpResult.eInternal Then
                Me.ConfigureUI()
                ' The Contains check above means the key is absent here, so Hashtable.Add does not
                ' meet a duplicate.
                Me.oServiceRestrict.Add(gazid, opr.mserviceRestrict)
                Me.oDriverCapabilities.Add(gazid, opr.oDriverCapab)
                Me.oDriverCap = opr.oDriverCapab
                Me.SetServiceRestrictFlags(opr.mserviceRestrict)
                Me.ConfigureUI()
                Exit Sub
            ElseIf opr.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
                mbLegalService = False
                Me.lblRestriction.Text = "Error Occured. Please re-select."
                Me.HandleUIError(opr.ErrorMessage, opr.ErrorStack)
                ConfigureUI()
                Exit Sub
            ElseIf opr.ResultCode = GazDialogResult.OpResult.eConnectionError Then
                mbLegalService = False
                Me.lblRestriction.Text = "Error Occured. Please re-select."
                Me.HandleConnectionError()
                ConfigureUI()
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts from illegal, and only Restricted or Unrestricted make the service legal. For
    ''' example, STATUS Restricted shows the RESTRICTION text in dark green and allows OK. A
    ''' successful result with any other status leaves the label as it was and the service illegal.
    ''' </summary>
    Private Sub SetServiceRestrictFlags(ByVal serviceXML As Xml.XmlDocument)
        Dim srestrict As String
        Me.mbLegalService = False
        If serviceXML.SelectSingleNode("//OPERATION_RESULT").InnerText = "success" Then
            srestrict = serviceXML.SelectSingleNode("//STATUS").InnerText
            If srestrict = "Unsubscribed" Then
                Me.lblRestriction.ForeColor = System.Drawing.Color.Red
                Me.lblRestriction.Text = "Not subscribed."
                Me.mbLegalService = False
            ElseIf srestrict = "Restricted" Then
                Me.lblRestriction.ForeColor = System.Drawing.Color.DarkGreen
                Me.mbLegalService = True
                Me.lblRestriction.Text = serviceXML.SelectSingleNode("//RESTRICTION").InnerText
            ElseIf srestrict = "Unrestricted" Then
                Me.lblRestriction.ForeColor = System.Drawing.Color.Black
                Me.lblRestriction.Text = "No Restrictions"
                Me.mbLegalService = True
            End If
        Else
            Me.mbLegalService = False
            Me.lblRestriction.ForeColor = System.Drawing.Color.Red
            Me.lblRestriction.Text = "Unable to discover current restrictions"
        End If

    End Sub

    ''' <summary>
    ''' Recreates both caches, then builds service information from the URL; if that throws, it is
    ''' reported as a connection error. It then runs the login, list and restriction operation
    ''' through the worker. On success it fills cboGaz, selects the returned ID and records the URL
    ''' in the history.
    ''' </summary>
    Private Sub DoLogin()
        Me.oServiceRestrict = New Hashtable
        Me.oDriverCapabilities = New Hashtable

        Try
            Me.oWebService = New GazopsServiceInformation(Me.cboURL.Text)
        Catch ex As Exception
            Me.oGaz = Nothing
            Me.oWebService = Nothing
            Me.HandleConnectionError()
            ConfigureUI()
            Exit Sub
        End Try
        Dim gw As New GazWorker
        Dim opr As GazDialogResult
        gw.mGaz = Me.oGaz
        gw.mGazWebInfo = Me.oWebService
        gw.msUser = Me.txtUserName.Text
        gw.msPassword = Me.txtPassword.Text
        gw.OpWork = GazWorker.optypes.eLoginListRestrict
        opr = Me.DoThreadedWork(gw)
        If opr.ResultCode = GazDialogResult.OpResult.eCancelled Then
            Me.oGaz = Nothing
            Me.ConfigureUI()
            Exit Sub
        ElseIf opr.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            Me.oGaz = Nothing
            Me.HandleUIError(opr.ErrorMessage, opr.ErrorStack)
            Me.ConfigureUI()
            Exit Sub
        ElseIf opr.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            Me.oGaz = Nothing
            Me.HandleConnectionError()
            Me.ConfigureUI()
            Exit Sub
        Else

            If Not opr.mbLoginOK Then
                MessageBox.Show(Me, "Failed to login with these credentials", "Gazetteer Properties", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.oGaz = Nothing
                Me.ConfigureUI()
                Exit Sub
            End If
            Me.oGazList = opr.mlistGaz
            Me.mSelectedGazID = opr.mGazid



            If Not opr.mserviceRestrict Is Nothing And Not opr.mGazid = "" Then
                oServiceRestrict.Add(opr.mGazid, opr.mserviceRestrict)
            End If
            If Not opr.oDriverCapab Is Nothing And Not opr.mGazid = "" Then
                oDriverCapabilities.Add(opr.mGazid, opr.oDriverCapab)
            End If
            Me.PopulateGazetteerList(opr.mGazid)
            ' Here the URL is added only after the login succeeded and the list was filled.
            If Not moURLs Is Nothing Then
                moURLs.AddOrPromote(Trim(Me.cboURL.Text))
                Me.RebindURLlist()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lists every gazetteer name and selects the one whose ID matches. If a non-empty ID has no
    ''' match, for example 7, the not-found marker is appended and selected, which leaves OK
    ''' disabled. An empty ID selects the first name.
    ''' </summary>
    Private Sub PopulateGazetteerList(ByVal selectgazid As String)
        Dim selectGaz As String = ""

        Me.cboGaz.Items.Clear()
        Dim onode As Xml.XmlNode
        For Each onode In oGazList.SelectNodes("//GAZETTEER")
            Me.cboGaz.Items.Add(onode.SelectSingleNode("GAZ_NAME").InnerText)
            If onode.SelectSingleNode("GAZ_ID").InnerText = selectgazid Then
                selectGaz = onode.SelectSingleNode("GAZ_NAME").InnerText
            End If
        Next
        If Not selectGaz = "" Then
            Me.cboGaz.Text = selectGaz
        Else
            If Not selectgazid = "" Then
                Me.cboGaz.Items.Add(Me.kNofFound)
                Me.cboGaz.Text = kNofFound
            Else
                'select the first one in the list
                If Me.cboGaz.Items.Count > 0 Then
                    Me.cboGaz.Text = Me.cboGaz.Items(0)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reads PUBLISHED_URL read-only from a machine-wide registry key and splits it on four
    ''' semicolons. Each trimmed, non-blank part is added to the history. For example, "a;;;;;;;; b"
    ''' splits into "a", "" and " b", so a and b are added. Any failure, including a missing key, is
    ''' ignored.
    ''' </summary>
    Private Sub AddESRIURL()
        Dim r1 As Microsoft.Win32.RegistryKey
        Dim lpUrls As String
        Dim saryUrls() As String
        Try
            r1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ZALLETIA\\GAZOPS", False)
            lpUrls = r1.GetValue("PUBLISHED_URL", "")
            Dim i As Integer
            If lpUrls <> "" Then
                saryUrls = Split(lpUrls, ";;;;")
                For i = 0 To saryUrls.Length - 1
                    If Trim(saryUrls(i)) <> "" Then
                        Me.moURLs.AddOrPromote(Trim(saryUrls(i)))
                    End If
                Next
            End If
        Catch ex As Exception

        Finally
            If Not r1 Is Nothing Then r1.Close()
        End Try
    End Sub
    ''' <summary>
    ''' cboURL shows the URLs in the order moURLs enumerates them, replacing any earlier items.
    ''' </summary>
    Private Sub RebindURLlist()
        Dim s As String
        If Not moURLs Is Nothing Then
            Me.cboURL.Items.Clear()
            For Each s In moURLs
                Me.cboURL.Items.Add(s)
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Activated fires on every activation; clearing the flag first makes the binding run only
    ''' once.
    ''' </summary>
    Private Sub frmConfigureGaz_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Me.bDoDelayedRun Then
            Me.bDoDelayedRun = False
            Me.BindExistingUI()
        End If
    End Sub

    Private Sub frmConfigureGaz_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Try
            ' A history that cannot be saved is ignored so closing is never blocked.
            URLHistory.SaveURLHistory(Me.moURLs, "urllist.dat", Me.msUsingAppStorageFolder)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        Try
            If Not mHelp Is Nothing Then
                mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.eGazConfig)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends the error to the external connector when one is set; otherwise it shows a message box
    ''' with the stack trace.
    ''' </summary>
    Private Sub HandleUIError(ByVal ex As System.Exception)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ex.StackTrace, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
            End If

        Catch exx As Exception


        End Try
    End Sub
    ''' <summary>
    ''' Same routing as the exception overload, for errors reported back by the worker as text.
    ''' </summary>
    Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ErrStack, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                mError.RaiseShowErrorMessaged(errNessage, ErrStack)
            End If

        Catch exx As Exception


        End Try
    End Sub

    ''' <summary>
    ''' Driver discovery is put off until the local tab is first shown. Afterwards mDVL is non-null,
    ''' so discovery does not repeat, and it is skipped entirely if BindExistingUI already filled
    ''' mDVL.
    ''' </summary>
    Private Sub tabMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabMain.SelectedIndexChanged
        'if tab is local and first time, fill local data
        Try
            If Me.tabMain.SelectedTab.Name = "tabLocal" Then
                If mDVL Is Nothing Then
                    mDVL = ZALLETIA.GazOps.Framework.Discovery.DriverDiscovery.ListInstalledGazopsDrivers
                    Me.InitiateLocalDrivers(Nothing)
                End If
            End If
            Me.ConfigureUI()

        Catch ex As Exception
            Me.HandleUIError(ex)
        End Try
    End Sub

    Private Sub HandleConnectionError()
        MessageBox.Show(Me, "Connection Error. Please check the gazetteer configuration " & vbCrLf & _
                        "and intranet/internet connectivity.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Finds the list item by the selected name. It then reuses the cached publisher for that name,
    ''' or loads one and caches it, and shows the publisher in the grid. Any exception is reported
    ''' through HandleUIError.
    ''' </summary>
    Private Sub cboDrivers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDrivers.SelectedIndexChanged
        Try
            If Me.cboDrivers.Items.Count = 0 Then Exit Sub
            If Me.cboDrivers.SelectedIndex >= 0 Then
                Dim item As DriverListItem
                mDVI = Nothing
                For Each item In mDVL
                    If item.Name = Me.cboDrivers.Text Then
                        Me.mDVI = item
                        Exit For
                    End If

                Next
                If Me.mDCHash.Contains(Me.cboDrivers.Text) Then
                    Me.mDVC = mDCHash.Item(Me.cboDrivers.Text)
                    Me.BindPropertyGrid()
                Else
                    Dim moDriverListItem As DriverListItem
                    Dim moDriverPublisher As DriverPublisher
                    For Each moDriverListItem In mDVL
                        If moDriverListItem.Name = Me.cboDrivers.Text Then
                            moDriverPublisher = ZALLETIA.GazOps.Framework.Discovery.DriverDiscovery.GetDriverPublisher( _
                                moDriverListItem.TypeName, _
                                moDriverListItem.AssemblyPath)
                            Me.mDVC = moDriverPublisher
                            Me.mDCHash.Add(moDriverListItem.Name, Me.mDVC)
                            Me.BindPropertyGrid()
                            Exit For
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            Me.HandleUIError(ex)
        End Try

    End Sub

    Private Sub btOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOK.Click
        Try
            ' The local tab needs the driver's own validation, while web OK was already gated by
            ' ConfigureUI.
            If Me.tabMain.SelectedTab.Name = "tabLocal" Then
                If Me.mDVC Is Nothing Then
                    Exit Sub
                End If
                ' A wait cursor is shown while ConfigurationValidate runs.
                Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Dim st As String = Me.mDVC.ConfigurationValidate
                Windows.Forms.Cursor.Current = Cursors.Default
                ' An empty string means the configuration passed. A non-empty one is the message
                ' shown to the user, and the dialog stays open.
                If st = "" Then
                    Me.Close()
                Else
                    MessageBox.Show(Me, st, "Configuration Failed Validation", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            Me.HandleUIError(ex)
        End Try
    End Sub
End Class
