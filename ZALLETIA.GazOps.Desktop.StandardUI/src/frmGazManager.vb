' Lets the user add, rename, delete and configure gazetteer entries held as
' GAZETTEER_LIST/GAZETTEER nodes in an XML configuration document. Setting GazXML rebuilds the
' list box from those nodes, keyed by each node's GAZ_LOCALNAME text. Every edit then changes the
' XML node and the matching list item together, so the two stay in step. Add and Configure open
' frmConfigureGaz and write its result back only when that dialog returns OK. The help and error
' connectors and the application name and folder are read at click time and passed on to that
' child dialog.
Option Strict On
Option Explicit On 

Imports System.Xml

Friend Class frmGazManager

#Region "Member variables and constants"
	''' <summary>
	''' Holds the same document object the caller assigned through GazXML, so every rename, delete,
	''' add or configure edits the caller's document directly.
	''' </summary>
	Private mConfigureXML As XmlDocument
	''' <summary>
	''' Passed on to each frmConfigureGaz; whether it is Nothing also decides whether btHelp is
	''' shown.
	''' </summary>
	Private mHelp As ShowHelp
	''' <summary>
	''' Used by HandleUIError and passed on to each frmConfigureGaz.
	''' </summary>
	Private mError As ExternalErrorConnect
	''' <summary>
	''' Starts empty, so the child dialog gets "" if the caller never sets UsingApplicationName.
	''' </summary>
	Private msUsingAppName As String = ""
	Private msUsingAppStorageFolder As String = ""
#End Region

#Region "Constructors"
	Public Sub New()
		MyBase.New()

		InitializeComponent()

	End Sub
#End Region

   Private Sub btClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClose.Click
       ' All edits have already been written into mConfigureXML, so OK here only tells the caller
       ' the dialog closed normally.
       Me.DialogResult = System.Windows.Forms.DialogResult.OK
       Me.Close()
   End Sub

#Region " Configure "
   Public Property GazXML() As XmlDocument
       Get
           Return mConfigureXML
       End Get
       Set(ByVal value As XmlDocument)
           mConfigureXML = value
           ' Nothing is replaced by an empty skeleton with a GAZETTEER_LIST element, so the
           ' DocumentElement queries elsewhere always have a root to search.
           If mConfigureXML Is Nothing Then
               mConfigureXML = New XmlDocument
               mConfigureXML.LoadXml("<GAZETTEER_CONFIG><CURRENT_GAZ/><CURRENT_METHOD/><GAZETTEER_LIST></GAZETTEER_LIST></GAZETTEER_CONFIG>")
           End If
           ' An empty string makes BindExistingData select the first entry, if there is one.
           Me.BindExistingData("")
       End Set
   End Property

   ''' <summary>
   ''' Clears and refills lstGaz from the XML, then selects the item whose text equals selecteditem
   ''' exactly. If no item matches, the cleared list is left with no selection.
   ''' </summary>
   Private Sub BindExistingData(ByVal selecteditem As String)
       Dim iano As Integer
       Dim gazNode As XmlNode

       Me.lstGaz.Items.Clear()
       ' Each GAZETTEER node needs a GAZ_LOCALNAME child; without one, SelectSingleNode returns
       ' Nothing and reading InnerText throws.
       For Each gazNode In Me.mConfigureXML.DocumentElement.SelectNodes("GAZETTEER_LIST/GAZETTEER")
           Me.lstGaz.Items.Add(gazNode.SelectSingleNode("GAZ_LOCALNAME").InnerText)
       Next
       If selecteditem = "" Then
           If Me.lstGaz.Items.Count > 0 Then
               Me.lstGaz.SelectedIndex = 0
           End If
       Else
           ' Takes the first match, which relies on local names being unique; Add and Rename keep
           ' them unique.
           For iano = 0 To Me.lstGaz.Items.Count - 1
               If CStr(Me.lstGaz.Items.Item(iano)) = selecteditem Then
                   Me.lstGaz.SelectedIndex = iano
                   Exit For
               End If
           Next iano
       End If
       ' Runs after the list is rebuilt, because the button states depend on the new item count.
       Me.ConfigureUI()
   End Sub

   Private Sub ConfigureUI()
       ' These three buttons act on the selected entry, so they are disabled whenever the list is
       ' empty.
       Me.btRename.Enabled = Me.lstGaz.Items.Count > 0
       Me.btDelete.Enabled = Me.lstGaz.Items.Count > 0
       Me.btConfigure.Enabled = Me.lstGaz.Items.Count > 0
   End Sub

#Region "Rename"
   Private Sub btRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRename.Click
       Dim gazNode As XmlNode
       Dim newname As String

       ' The current name is offered as the default. If the user cancels, InputBox returns an
       ' empty string, which the blank-name check below treats as "do nothing".
       newname = InputBox("Please enter a new name:", "Gazetteer Rename", CType(Me.lstGaz.SelectedItem, String))
       ' An unchanged name has to exit here; otherwise the duplicate check below would find the
       ' entry itself and warn.
       If Trim(newname) = CType(Me.lstGaz.SelectedItem, String) Then
           Exit Sub
       End If
       If Trim(newname) = "" Then
           Exit Sub
       End If
       ' Compares the trimmed new name against every entry's GAZ_LOCALNAME before anything is
       ' changed, so a rejected rename leaves both the XML and the list untouched.
       For Each gazNode In Me.mConfigureXML.DocumentElement.SelectNodes("GAZETTEER_LIST/GAZETTEER")
           '<GAZETTEER>                  
           '	<GAZ_LOCALNAME>MVM</GAZ_LOCALNAME> 
           '	<GAZ_STATUS /> 
           '	<GAZ_SOLUTION>GazopsSoln</GAZ_SOLUTION> 
           '	<GAZ_CAPABILITY /> 
           '	<GAZ_DATACLASS>UPRN</GAZ_DATACLASS> 
           '	<GAZ_GROUP>UPRN</GAZ_GROUP> 
           '	<GAZ_SRV>ZALLETIA.Core.DataAPI.UPRN</GAZ_SRV> 
           '	<GAZ_METH>GetMulti</GAZ_METH> 
           '	<GAZ_CTYP>ESRI_WS_CLIENT</GAZ_CTYP> 
           '	<GAZ_METADATA>MVMMetadata</GAZ_METADATA> 
           '	<GAZ_CONFIG>MVMConfig</GAZ_CONFIG> 
           '	<GAZ_OUTPUT /> 
           '	<GAZ_DESCRIPTION /> 
           '	<GAZ_AUTHORITY /> 
           '	<GAZ_CLASSIFICATION>NotProtected</GAZ_CLASSIFICATION> 
           '	<GAZ_ISPURE>TRUE</GAZ_ISPURE> 
           '	<GAZ_SECGAZ />
           '</GAZETTEER>              
           If gazNode.SelectSingleNode("GAZ_LOCALNAME").InnerText = Trim(newname) Then
               Call System.Windows.Forms.MessageBox.Show(Me, "Cannot have duplicate gazetteer names", "Gazetteer Rename Failed", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
               Return
           End If
       Next
       ' Finds the node through the list's current text. This works only because the list text and
       ' GAZ_LOCALNAME are kept identical.
       For Each gazNode In Me.mConfigureXML.DocumentElement.SelectNodes("GAZETTEER_LIST/GAZETTEER")
           '<GAZETTEER>                  
           '	<GAZ_LOCALNAME>MVM</GAZ_LOCALNAME> 
           '	<GAZ_STATUS /> 
           '	<GAZ_SOLUTION>GazopsSoln</GAZ_SOLUTION> 
           '	<GAZ_CAPABILITY /> 
           '	<GAZ_DATACLASS>UPRN</GAZ_DATACLASS> 
           '	<GAZ_GROUP>UPRN</GAZ_GROUP> 
           '	<GAZ_SRV>ZALLETIA.Core.DataAPI.UPRN</GAZ_SRV> 
           '	<GAZ_METH>GetMulti</GAZ_METH> 
           '	<GAZ_CTYP>ESRI_WS_CLIENT</GAZ_CTYP> 
           '	<GAZ_METADATA>MVMMetadata</GAZ_METADATA> 
           '	<GAZ_CONFIG>MVMConfig</GAZ_CONFIG> 
           '	<GAZ_OUTPUT /> 
           '	<GAZ_DESCRIPTION /> 
           '	<GAZ_AUTHORITY /> 
           '	<GAZ_CLASSIFICATION>NotProtected</GAZ_CLASSIFICATION> 
           '	<GAZ_ISPURE>TRUE</GAZ_ISPURE> 
           '	<GAZ_SECGAZ />
           '</GAZETTEER>              
           If gazNode.SelectSingleNode("GAZ_LOCALNAME").InnerText = CType(Me.lstGaz.SelectedItem, String) Then
               gazNode.SelectSingleNode("GAZ_LOCALNAME").InnerText = Trim(newname)
               ' Items.Add appends, so a renamed entry moves to the end of the list while its XML
               ' node keeps its place. Example: renaming B to D in A, B, C shows A, C, D with D
               ' selected, while the XML order is A, D, C.
               Me.lstGaz.Items.Remove(Me.lstGaz.SelectedItem)
               Me.lstGaz.SelectedIndex = Me.lstGaz.Items.Add(Trim(newname))
               Exit For
           End If
       Next
       Me.ConfigureUI()
   End Sub
#End Region

#Region "Delete"
   Private Sub btDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDelete.Click
       Dim gazNode As XmlNode

       ' Finds the XML node whose local name equals the selected list text.
       For Each gazNode In Me.mConfigureXML.DocumentElement.SelectNodes("GAZETTEER_LIST/GAZETTEER")
           '<GAZETTEER>                  
           '	<GAZ_LOCALNAME>MVM</GAZ_LOCALNAME> 
           '	<GAZ_STATUS /> 
           '	<GAZ_SOLUTION>GazopsSoln</GAZ_SOLUTION> 
           '	<GAZ_CAPABILITY /> 
           '	<GAZ_DATACLASS>UPRN</GAZ_DATACLASS> 
           '	<GAZ_GROUP>UPRN</GAZ_GROUP> 
           '	<GAZ_SRV>ZALLETIA.Core.DataAPI.UPRN</GAZ_SRV> 
           '	<GAZ_METH>GetMulti</GAZ_METH> 
           '	<GAZ_CTYP>ESRI_WS_CLIENT</GAZ_CTYP> 
           '	<GAZ_METADATA>MVMMetadata</GAZ_METADATA> 
           '	<GAZ_CONFIG>MVMConfig</GAZ_CONFIG> 
           '	<GAZ_OUTPUT /> 
           '	<GAZ_DESCRIPTION /> 
           '	<GAZ_AUTHORITY /> 
           '	<GAZ_CLASSIFICATION>NotProtected</GAZ_CLASSIFICATION> 
           '	<GAZ_ISPURE>TRUE</GAZ_ISPURE> 
           '	<GAZ_SECGAZ />
           '</GAZETTEER>              
           If gazNode.SelectSingleNode("GAZ_LOCALNAME").InnerText = CType(Me.lstGaz.SelectedItem, String) Then
               ' Removes the node from its parent, GAZETTEER_LIST. The loop exits at once
               ' afterwards, so the node list is not walked any further after it has changed.
               gazNode.ParentNode.RemoveChild(gazNode)
               gazNode = Nothing
               Me.lstGaz.Items.Remove(Me.lstGaz.SelectedItem)
               ' After a delete, the first remaining entry is selected so the buttons act on a
               ' real item.
               If Me.lstGaz.Items.Count > 0 Then
                   Me.lstGaz.SelectedIndex = 0
               End If
               Exit For
           End If
       Next
       Me.ConfigureUI()
   End Sub
#End Region

#Region "Configure"
   Private Sub btConfigure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btConfigure.Click
       Dim selectedNode As XmlNode = Nothing
       Dim gazNode As XmlNode
       Dim frmGazService As frmConfigureGaz
       Dim iResult As DialogResult
       Dim bootGazXML As XmlDocument

       ' Finds the node that matches the selection. If none matches, the click does nothing.
       For Each gazNode In Me.mConfigureXML.DocumentElement.SelectNodes("GAZETTEER_LIST/GAZETTEER")
           '<GAZETTEER>                  
           '	<GAZ_LOCALNAME>MVM</GAZ_LOCALNAME> 
           '	<GAZ_STATUS /> 
           '	<GAZ_SOLUTION>GazopsSoln</GAZ_SOLUTION> 
           '	<GAZ_CAPABILITY /> 
           '	<GAZ_DATACLASS>UPRN</GAZ_DATACLASS> 
           '	<GAZ_GROUP>UPRN</GAZ_GROUP> 
           '	<GAZ_SRV>ZALLETIA.Core.DataAPI.UPRN</GAZ_SRV> 
           '	<GAZ_METH>GetMulti</GAZ_METH> 
           '	<GAZ_CTYP>ESRI_WS_CLIENT</GAZ_CTYP> 
           '	<GAZ_METADATA>MVMMetadata</GAZ_METADATA> 
           '	<GAZ_CONFIG>MVMConfig</GAZ_CONFIG> 
           '	<GAZ_OUTPUT /> 
           '	<GAZ_DESCRIPTION /> 
           '	<GAZ_AUTHORITY /> 
           '	<GAZ_CLASSIFICATION>NotProtected</GAZ_CLASSIFICATION> 
           '	<GAZ_ISPURE>TRUE</GAZ_ISPURE> 
           '	<GAZ_SECGAZ />
           '</GAZETTEER>              
           If gazNode.SelectSingleNode("GAZ_LOCALNAME").InnerText = CType(Me.lstGaz.SelectedItem, String) Then
               selectedNode = gazNode
               Exit For
           End If
       Next
       If selectedNode Is Nothing Then
           Exit Sub
       End If
       ' Copies the selected node into a separate document so the child dialog edits only the
       ' copy. The original changes only if the child returns OK.
       bootGazXML = New XmlDocument
       bootGazXML.LoadXml(selectedNode.OuterXml)
       frmGazService = New frmConfigureGaz(Me.UsingApplicationStorageFolder)
       frmGazService.HelpConnector = mHelp
       frmGazService.ErrorConnector = mError
       frmGazService.ConfiguredGazetteer = bootGazXML
       frmGazService.UsingApplicationName = Me.UsingApplicationName
       frmGazService.UsingApplicationStorageFolder = Me.UsingApplicationStorageFolder
       iResult = frmGazService.ShowDialog(Me)
       If iResult = System.Windows.Forms.DialogResult.OK Then
           ' Replaces only the children of the existing GAZETTEER element, so the entry keeps its
           ' position in GAZETTEER_LIST. The list is then rebuilt and reselects the entry by its
           ' possibly changed name.
           selectedNode.InnerXml = frmGazService.ConfiguredGazetteer.DocumentElement.InnerXml
           Me.BindExistingData(selectedNode.SelectSingleNode("GAZ_LOCALNAME").InnerText)
       End If
       ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here once
       ' its result has been read.
       frmGazService.Dispose()
   End Sub
#End Region

#Region "Add"
   Private Sub btAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAdd.Click
       Dim frmGazService As frmConfigureGaz
       Dim bootGazXML As XmlDocument
       Dim localNameNode As XmlNode
       Dim iResult As DialogResult
       Dim root As XmlNode

       frmGazService = New frmConfigureGaz(Me.UsingApplicationStorageFolder)
       ' Unlike Configure, no existing entry is passed to the child dialog; ConfiguredGazetteer is
       ' set to Nothing.
       frmGazService.ConfiguredGazetteer = Nothing
       frmGazService.HelpConnector = mHelp
       frmGazService.ErrorConnector = mError
       frmGazService.UsingApplicationName = Me.UsingApplicationName
       frmGazService.UsingApplicationStorageFolder = Me.UsingApplicationStorageFolder
       iResult = frmGazService.ShowDialog(Me)

       If iResult = System.Windows.Forms.DialogResult.OK Then
           root = Me.mConfigureXML.DocumentElement.SelectSingleNode("GAZETTEER_LIST")
           bootGazXML = frmGazService.ConfiguredGazetteer
           ' Takes the first GAZ_LOCALNAME found anywhere in the returned document.
           localNameNode = bootGazXML.SelectSingleNode(".//GAZ_LOCALNAME")
           ' Checks uniqueness against lstGaz, which holds the same names as the XML after
           ' BindExistingData.
           localNameNode.InnerText = Me.MakeUniqueName(localNameNode.InnerText)
           ' Appends by string concatenation. Setting InnerXml reparses the whole list, so every
           ' existing child node of GAZETTEER_LIST is replaced by a new node object.
           root.InnerXml = root.InnerXml & bootGazXML.DocumentElement.OuterXml
           ' Rebuilds the list and selects the new entry under its final, possibly suffixed name.
           Me.BindExistingData(localNameNode.InnerText)
       End If
       frmGazService.Dispose()
   End Sub

   ''' <summary>
   ''' Returns cname unchanged if it is free. Otherwise it tries the trimmed name followed by a
   ''' space and 1, 2, and so on. Example: if "MVM" and "MVM 1" exist, the result is "MVM 2".
   ''' </summary>
   Private Function MakeUniqueName(ByVal cname As String) As String
       Dim ano As Integer
       Dim thename As String

       thename = cname
       ano = 0
       Do Until Me.NameExists(thename) = False
           ano = ano + 1
           thename = Trim(cname) & " " & CType(ano, String)
       Loop
       Return thename
   End Function

   ''' <summary>
   ''' Uses exact string equality against the list items, not against the XML nodes.
   ''' </summary>
   Private Function NameExists(ByVal thename As String) As Boolean
       Dim item As String

       For Each item In Me.lstGaz.Items
           If thename = item Then Return True
       Next
       Return False
   End Function
#End Region
#End Region

#Region "Supported Properties and Methods"
''' -----------------------------------------------------------------------------
''' <summary>
'''      If set then indicates a class that handles error messages. The connector should 
'''      provide graceful handling of a null reference if the Property is not assigned
''' </summary>
   ''' <exceptions cref="">none</exceptions>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
	Set(ByVal Value As ExternalErrorConnect)
		Me.mError = Value
	End Set
End Property
''' -----------------------------------------------------------------------------
''' <summary>
'''     If set then indicates a class that handles help requests. The connector should 
'''     provide graceful handling of a null reference if the Property is not assigned
''' </summary>
   ''' <exceptions cref="">none</exceptions>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public WriteOnly Property HelpConnector() As ShowHelp
	Set(ByVal Value As ShowHelp)
		' The help button is shown only while a help connector is assigned, so btHelp_Click never
		' needs a connector that is absent.
		Me.mHelp = Value
		If Me.mHelp Is Nothing Then
			Me.btHelp.Visible = False
		Else
			Me.btHelp.Visible = True
		End If
	End Set
End Property
''' -----------------------------------------------------------------------------
''' <summary>
'''     A proprty that indicates the name of the application UI class that is calling this class
''' </summary>
   ''' <exceptions cref="">none</exceptions>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Property UsingApplicationName() As String
	Get
		Return msUsingAppName
	End Get
	Set(ByVal Value As String)
		msUsingAppName = Value
	End Set
End Property
''' -----------------------------------------------------------------------------
''' <summary>
'''     A proprty that indicates the local working folder of the application UI class that is calling this class
''' </summary>
   ''' <exceptions cref="">none</exceptions>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Property UsingApplicationStorageFolder() As String
	Get
		Return msUsingAppStorageFolder
	End Get
	Set(ByVal Value As String)
		msUsingAppStorageFolder = Value
	End Set
End Property
#End Region

#Region "Form Event Handlers"
   Private Sub frmGazManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
       Me.ConfigureUI()
   End Sub

   Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
       If mHelp Is Nothing = False Then
           ' Asks the connector to show help for the gazetteer service manager topic.
           mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.eGazServiceManager)
       End If
   End Sub
#End Region

   ''' <summary>
   ''' Reports an exception through the error connector, or shows a warning box with the stack trace
   ''' if no connector is set. Any exception raised while reporting is discarded.
   ''' </summary>
   Private Sub HandleUIError(ByVal ex As Exception)
       Try
           If Me.mError Is Nothing Then
               Call System.Windows.Forms.MessageBox.Show(Me, _
                  "Unnexpected Error: " & ex.StackTrace, _
                 "Address Pick List Dialog", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
           Else
               Me.mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
           End If
       Catch excp As Exception
       End Try
   End Sub
   ''' <summary>
   ''' Does the same as the exception overload, but takes a message and a stack trace as strings.
   ''' </summary>
   Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
       Try
           If Me.mError Is Nothing Then
               Call System.Windows.Forms.MessageBox.Show(Me, _
                  "Unnexpected Error: " & ErrStack, _
                 "Address Pick List Dialog", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
           Else
               Me.mError.RaiseShowErrorMessaged(errNessage, ErrStack)
           End If
       Catch excp As Exception
       End Try
   End Sub
End Class
