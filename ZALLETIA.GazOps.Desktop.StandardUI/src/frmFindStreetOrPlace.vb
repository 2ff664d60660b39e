' Shows a modal dialog that looks up a street or place name through a gazetteer client and returns
' the record the user picks. A search runs in two steps: DoFindStreetOrPlace hands a GazWorker to
' a frmProcessing dialog, and DoNextGazStep checks the status in the returned XML before
' LoadPickList fills the list. When the result says coordinates must be fetched, choosing an entry
' starts a second worker round trip through DoFetchRecord and DoNextFetchStep. Otherwise the
' pick-list node itself becomes the result. Callers set ConfiguredGazetteer, the mode, the town
' sizes and the envelope before searching, and read MatchResult afterwards, while oQueryResult,
' mbRequiresFetch and mdTempScore carry state from the pick-list step to the fetch step.
Imports System.Threading
Imports System.Xml
Imports ZALLETIA.GazOps.Framework.GazopsCore
Imports System.ComponentModel


Class frmFindStreetOrPlace
    Inherits System.Windows.Forms.Form

    'error connector
    Dim mHelp As ShowHelp
    Dim mError As ExternalErrorConnect
    ''' <summary>
    ''' Holds the match score passed into DoFetchRecord, so DoNextFetchStep can build its result
    ''' with it after the worker returns.
    ''' </summary>
    Dim score As Double = 0
    ''' <summary>
    ''' Errors are reported through this connector when it is set; HandleUIError falls back to a
    ''' message box when it is Nothing.
    ''' </summary>
    Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
        Set(ByVal Value As ExternalErrorConnect)
            mError = Value
        End Set
    End Property

    ''' <summary>
    ''' btHelp is shown only while a connector is set, so assigning Nothing hides the Help button
    ''' and btHelp_Click then does nothing.
    ''' </summary>
    Public WriteOnly Property HelpConnector() As ShowHelp
        Set(ByVal Value As ShowHelp)
            mHelp = Value

            If mHelp Is Nothing Then
                btHelp.Visible = False
            Else
                btHelp.Visible = True
            End If


        End Set
    End Property

    Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'default the maximum and minun town values to unset (-1 = not set)
        mMaxTownSize = -1
        ' Search mode defaults to streets; mMinTownSize keeps its field default of 0 unless set
        ' through MinTownSize.
        mMode = GazopsFormFindStreetMode.FindStreet

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private oThread As Thread
    Private oResult As GazDialogResult

    ''' <summary>
    ''' Town size limits are passed to the worker only in FindPlaceName mode; -1 marks the maximum
    ''' as unset.
    ''' </summary>
    Private mMaxTownSize As Long
    Private mMinTownSize As Long
    ''' <summary>
    ''' True when the last pick list's COORDINATES node read "fetch". It only changes when that node
    ''' exists, so a result without it keeps the previous search's setting.
    ''' </summary>
    Private mbRequiresFetch As Boolean
    Private mbFetching As Boolean
    ''' <summary>
    ''' Pick-list XML is kept so a selected entry's node can be found again by its id. It is set to
    ''' Nothing once a result has been taken, which makes later activations exit early.
    ''' </summary>
    Private oQueryResult As XmlDocument
    ''' <summary>
    ''' Holds the parsed SCORE of the chosen entry, which is copied onto the fetched result's
    ''' mdMatchScore.
    ''' </summary>
    Private mdTempScore As Double
    Private oGaz As GazopsClient
    Private oQuery As GazWorker
    Private mMode As GazopsFormFindStreetMode
    ''' <summary>
    ''' Nothing means no envelope; the value is handed unchanged to every worker.
    ''' </summary>
    Private mEnvelope As GazopsEnvelope

    ''' <summary>
    ''' Every branch tests only for FindPlaceName, so any value other than FindPlaceName acts as
    ''' FindStreet.
    ''' </summary>
    Friend Enum GazopsFormFindStreetMode
        ' ********************************************** 
        '   Description:    search modes
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        FindStreet = 1
        FindPlaceName = 2
    End Enum

    Public Sub SetBoundingEnvelope(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
        ' ********************************************** 
        '   Description:    sets bounding envelope for gaz address work
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        mEnvelope = New GazopsEnvelope
        mEnvelope.MinX = minX
        mEnvelope.MaxX = maxX
        mEnvelope.MinY = minY
        mEnvelope.MaxY = maxY
    End Sub

    Public Sub ClearBoundingEnvelope()
        ' ********************************************** 
        '   Description:    clears bounding envelope
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        mEnvelope = Nothing
    End Sub

    Public Property MaxTownSize() As Long
        ' ********************************************** 
        '   Description:    gets or sets the max town size for place names
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        Get
            Return mMaxTownSize
        End Get
        Set(ByVal Value As Long)
            mMaxTownSize = Value
        End Set
    End Property

    Public Property MinTownSize() As Long
        ' ********************************************** 
        '   Description:    gets or sets the min town size for place names
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        Get
            Return mMinTownSize
        End Get
        Set(ByVal Value As Long)
            mMinTownSize = Value
        End Set
    End Property

    Public Property FormMode() As GazopsFormFindStreetMode
        Get
            ' ********************************************** 
            '   Description:    returns the form mode
            '   Assumptions:    
            '   Parameters:     
            '   Returns:        
            '   Throws:         
            ' ********************************************** 
            Return mMode
        End Get
        Set(ByVal Value As GazopsFormFindStreetMode)
            ' ********************************************** 
            '   Description:    sets the form mode
            '   Assumptions:    
            '   Parameters:     
            '   Returns:        
            '   Throws:         
            ' ********************************************** 
            mMode = Value
            Select Case mMode
                Case GazopsFormFindStreetMode.FindPlaceName
                Case GazopsFormFindStreetMode.FindStreet
            End Select
        End Set
    End Property

    Public Property FormCaption() As String
        ' ********************************************** 
        '   Description:    restores the form caption
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    Public Property ConfiguredGazetteer() As GazopsClient
        ' ********************************************** 
        '   Description:    exposes the configured gazetteer object
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        Get
            Return oGaz
        End Get
        Set(ByVal Value As GazopsClient)
            oGaz = Value
        End Set
    End Property

    Public ReadOnly Property MatchResult() As GazDialogResult
        ' ********************************************** 
        '   Description:    returns the chosen gazops record
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        Get
            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Stores the given envelope as is, replacing one built by the other overload; Nothing has the
    ''' same effect as ClearBoundingEnvelope.
    ''' </summary>
    Public Sub SetBoundingEnvelope(ByVal gazenv As GazopsEnvelope)
        ' ********************************************** 
        '   Description:    set bounding envelope
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 
        mEnvelope = gazenv

    End Sub

    Private Sub butFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butFind.Click
        Try
            ' Blank or whitespace-only text never reaches a search; the user gets a prompt
            ' instead. Exceptions rethrown from DoFindStreetOrPlace land in the Catch and are
            ' reported.
            If Trim(txtSearchString.Text) <> "" Then
                Me.DoFindStreetOrPlace(txtSearchString.Text, chkFuzzy.Checked)
            Else
                MessageBox.Show(Me, "Please type in a query address", "Find Address", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As System.Exception
            Call HandleUIError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Find needs an idle form and non-blank text. OK needs an idle form and at least one pick-list
    ''' row, so it stays disabled after an empty or failed search.
    ''' </summary>
    Private Sub SetUIState(ByVal inprogress As Boolean)
        butFind.Enabled = Not inprogress And Not (Trim(txtSearchString.Text) = "")
        chkFuzzy.Enabled = Not inprogress
        txtSearchString.Enabled = Not inprogress
        If lstPickList.Items.Count > 0 Then
            butOK.Enabled = Not inprogress
        Else
            butOK.Enabled = False
        End If
    End Sub

    Private Sub ClearResult()
        lstPickList.Items.Clear()
        oResult = Nothing
    End Sub

    ''' <summary>
    ''' Keeps Find in step with the text while the form is idle; SetUIState applies the same rule
    ''' again when a search ends.
    ''' </summary>
    Private Sub txtSearchString_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearchString.TextChanged
        Try
            If Trim(txtSearchString.Text) <> "" Then
                butFind.Enabled = True
            Else
                butFind.Enabled = False
            End If
        Catch ex As System.Exception
            Call HandleUIError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs one search by building a worker from the current settings, running it under the modal
    ''' processing dialog and branching on its result code. Only eRawXML goes on to DoNextGazStep;
    ''' every other code resets the UI here. Returns at once when oThread holds a thread.
    ''' </summary>
    Private Sub DoFindStreetOrPlace(ByVal sMatchString As String, ByVal bFuzzy As Boolean)

        If Not oThread Is Nothing Then
            'already doing something
            Exit Sub
        End If

        ' The old list and result are dropped before searching, so a failed search leaves nothing
        ' to choose.
        Call ClearResult()
        SetUIState(True)
        mbFetching = False
        oQuery = New GazWorker
        oQuery.mGaz = oGaz
        oQuery.oEnvelope = mEnvelope
        ' Caps the pick list at 500 entries.
        oQuery.mlMaxReturnRecords = 500
        oQuery.msAddressQueryString = sMatchString
        oQuery.mbfuzzy = bFuzzy
        If mMode = GazopsFormFindStreetMode.FindPlaceName Then
            oQuery.mlTownMaxSize = mMaxTownSize
            oQuery.mlTownMinSize = mMinTownSize

            oQuery.OpWork = GazWorker.optypes.ePlace

        Else
            oQuery.OpWork = GazWorker.optypes.eStreet
        End If
        Dim oProcessing As frmProcessing

        oProcessing = New frmProcessing

        oProcessing.WorkToDo = oQuery
        ' ShowDialog blocks until the processing dialog closes, so OperationResult is complete
        ' when it is read below.
        oProcessing.ShowDialog(Me)
        Dim orr As GazDialogResult
        orr = oProcessing.OperationResult
        oProcessing.Dispose()
        oProcessing = Nothing
        If orr.ResultCode = GazDialogResult.OpResult.eCancelled Then

            SetUIState(False)

        ElseIf orr.ResultCode = GazDialogResult.OpResult.eRawXML Then

            ' If the XML cannot be handled, the form is reset before the exception is rethrown to
            ' butFind_Click, which reports it.
            Try
                Me.DoNextGazStep(orr.ResultXML)
            Catch
                Me.ClearResult()
                Me.SetUIState(False)
                Throw
            End Try

        ElseIf orr.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            Me.HandleUIError(orr.ErrorMessage, orr.ErrorStack)
            Me.ClearResult()
            Me.SetUIState(False)
        ElseIf orr.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            Call HandleConnectionError()
            Me.ClearResult()
            Me.SetUIState(False)
        End If

    End Sub

    ''' <summary>
    ''' Second step for results that need coordinates: fetches the chosen record by its identity,
    ''' using the same processing-dialog pattern as the search. Unlike the search, the pick list is
    ''' kept on errors and cancellation, so the user can pick another entry.
    ''' </summary>
    Private Sub DoFetchRecord(ByVal recordID As String, ByVal dscore As Double)

        If Not oThread Is Nothing Then
            'already doing something
            Exit Sub
        End If
        SetUIState(True)
        mbFetching = True
        ' Saved for DoNextFetchStep, which runs after the worker returns and needs the score for
        ' the result.
        score = dscore
        oQuery = New GazWorker
        oQuery.mGaz = oGaz
        oQuery.oEnvelope = mEnvelope
        oQuery.msFetchID = recordID
        oQuery.OpWork = GazWorker.optypes.eFetch
        If mMode = GazopsFormFindStreetMode.FindPlaceName Then
            ' The fetch type follows the form mode, so a record is fetched as the same kind that
            ' was searched for.
            oQuery.meFetchType = eGazopsOperationTypes.eGazopsPlaceName
        Else
            oQuery.meFetchType = eGazopsOperationTypes.eGazopsStreet
        End If

        Dim oProcessing As frmProcessing

        oProcessing = New frmProcessing

        oProcessing.WorkToDo = oQuery
        oProcessing.ShowDialog(Me)
        Dim orr As GazDialogResult
        orr = oProcessing.OperationResult
        oProcessing.Dispose()
        oProcessing = Nothing
        If orr.ResultCode = GazDialogResult.OpResult.eCancelled Then
            SetUIState(False)
        ElseIf orr.ResultCode = GazDialogResult.OpResult.eRawXML Then
            Me.DoNextFetchStep(orr.ResultXML)
        ElseIf orr.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            Me.HandleUIError(orr.ErrorMessage, orr.ErrorStack)
            Me.SetUIState(False)
        ElseIf orr.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            Call HandleConnectionError()
            Me.SetUIState(False)
        End If

    End Sub

    ''' <summary>
    ''' Reads the status in OPERATION_RESULT; six known failure strings each show a message, clear
    ''' the list and reset the UI. Any other status, including success, is treated as a pick list. A
    ''' document without OPERATION_RESULT throws a NullReferenceException, which DoFindStreetOrPlace
    ''' catches and rethrows.
    ''' </summary>
    Public Sub DoNextGazStep(ByVal resultXML As XmlDocument)

        Dim s As String

        s = resultXML.DocumentElement.SelectSingleNode("//OPERATION_RESULT").InnerText

        If s = "No Match Found" Then
            MessageBox.Show(Me, "No close matches have been found. Either the query is incorrect or is too vague.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        ElseIf s = "Invalid Security Token" Then
            MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        ElseIf s = "Insufficient Clicks" Then
            MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        ElseIf s = "Not Subscribed" Then
            MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        ElseIf s = "Custom Message" Then
            ' For "Custom Message" the text shown comes from the CUSTOM_MESSAGE node of the same
            ' document.
            MessageBox.Show(Me, resultXML.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        ElseIf s = "Unsupported Operation" Then
            MessageBox.Show(Me, "Driver does not support this operation.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        End If


        Call LoadPickList(resultXML)

        SetUIState(False)
    End Sub

    ''' <summary>
    ''' Runs the same status checks as DoNextGazStep, but only "Unsupported Operation" clears the
    ''' pick list; other failures keep it for another try. Any other status counts as success: the
    ''' dialog result becomes OK, MatchResult is built from the fetched document and the form is
    ''' hidden.
    ''' </summary>
    Public Sub DoNextFetchStep(ByVal resultXML As XmlDocument)


        Dim s As String

        s = resultXML.DocumentElement.SelectSingleNode("//OPERATION_RESULT").InnerText

        If s = "No Match Found" Then
            MessageBox.Show(Me, "The record could not be found whilst fetching coordinates.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        ElseIf s = "Invalid Security Token" Then
            MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        ElseIf s = "Insufficient Clicks" Then
            MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        ElseIf s = "Not Subscribed" Then
            MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        ElseIf s = "Custom Message" Then
            MessageBox.Show(Me, resultXML.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        ElseIf s = "Unsupported Operation" Then
            MessageBox.Show(Me, "Driver does not support this operation.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ClearResult()
            SetUIState(False)
            Exit Sub
        Else
            SetUIState(False)
            Me.DialogResult = DialogResult.OK
            If mMode = GazopsFormFindStreetMode.FindPlaceName Then
                ' The result is built from the fetched document, the eFetch operation and the
                ' searched kind. mdMatchScore is then set from mdTempScore, which equals score
                ' because both come from the same parsed SCORE in lstPickList_ItemActivate.
                oResult = New GazDialogResult(resultXML.DocumentElement, GazWorker.optypes.eFetch, GazWorker.optypes.ePlace, score)
            Else
                oResult = New GazDialogResult(resultXML.DocumentElement, GazWorker.optypes.eFetch, GazWorker.optypes.eStreet, score)
            End If
            oResult.mdMatchScore = mdTempScore
            ' Clearing oQueryResult makes any further activation exit at its first check.
            oQueryResult = Nothing
            Me.Hide()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Reports an exception through mError when it is set; otherwise it shows only the stack trace
    ''' in a message box. Anything thrown while reporting is swallowed, so the callers' Catch blocks
    ''' cannot throw again.
    ''' </summary>
    Private Sub HandleUIError(ByVal ex As System.Exception)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ex.StackTrace, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
            End If
        Catch ex1 As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Works like the exception overload, but takes an error that the worker returned as text.
    ''' </summary>
    Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ErrStack, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                mError.RaiseShowErrorMessaged(errNessage, ErrStack)
            End If
        Catch ex1 As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Drops the form's references to the gazetteer client and the worker when the form closes;
    ''' oResult is left untouched, so MatchResult stays readable.
    ''' </summary>
    Private Sub frmFindStreetOrPlace_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try

            oGaz = Nothing
            oQuery = Nothing

        Catch ex As System.Exception
            Call HandleUIError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the list view with one row per PICK_LIST_ENTRY: a rounded score column, then the
    ''' DESCRIPTION, with the entry's id attribute in Tag for lookup later. Each entry needs SCORE,
    ''' DESCRIPTION and an id, or reading InnerText throws.
    ''' </summary>
    Private Sub LoadPickList(ByVal oXML As XmlDocument)
        Dim lvItem As ListViewItem
        Dim oNode As XmlNode
        ' BeginUpdate and EndUpdate hold back redraws while the rows are added.
        lstPickList.BeginUpdate()
        lstPickList.Items.Clear()
        lstPickList.View = View.Details
        lstPickList.AllowColumnReorder = False
        lstPickList.FullRowSelect = True
        lstPickList.GridLines = True

        ' Kept for lstPickList_ItemActivate, which finds the chosen node in this document by id.
        oQueryResult = oXML

        For Each oNode In oXML.DocumentElement.SelectNodes("//PICK_LIST_ENTRY")

            lvItem = New ListViewItem("  " & FormatScore(oNode.SelectSingleNode("SCORE").InnerText), 0)
            lvItem.SubItems.Add(oNode.SelectSingleNode("DESCRIPTION").InnerText)
            lvItem.Tag = oNode.Attributes.GetNamedItem("id").InnerText
            Call lstPickList.Items.Add(lvItem)

        Next

        ' Only "fetch" turns on the second fetch step; any other text turns it off, and a missing
        ' node leaves the flag as it was.
        If oXML.DocumentElement.SelectSingleNode("//COORDINATES") Is Nothing = False Then
            If oXML.DocumentElement.SelectSingleNode("//COORDINATES").InnerText = "fetch" Then
                mbRequiresFetch = True
            Else
                mbRequiresFetch = False
            End If
        End If


        lstPickList.EndUpdate()
        lstPickList.Enabled = True

        ' Selecting the first row lets OK take it without a click.
        If lstPickList.Items.Count > 0 Then
            lstPickList.Items.Item(0).Selected = True
        End If


    End Sub

    ''' <summary>
    ''' Parses the score with the invariant culture, so a decimal point is read the same under any
    ''' locale, then rounds it to a whole number: "87.6" shows as "88". Text that is not a number
    ''' throws FormatException.
    ''' </summary>
    Private Function FormatScore(ByVal thescore As String) As String
        Return Format(Double.Parse(thescore, System.Globalization.CultureInfo.InvariantCulture), "0")
    End Function

    Private Sub butOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butOK.Click
        Try
            ' Sends OK through the same path as activating a row; the handler reads neither
            ' argument, so passing Nothing for both changes nothing.
            Call lstPickList_ItemActivate(Nothing, Nothing)
        Catch ex As System.Exception
            Call HandleUIError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the single selected row into the dialog's result. Without a fetch step, the pick-list
    ''' node is the result and the form closes. With one, the entry's SCORE and IDENTITY start
    ''' DoFetchRecord, and the result is set later in DoNextFetchStep.
    ''' </summary>
    Private Sub lstPickList_ItemActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstPickList.ItemActivate
        Dim oLvItem As ListViewItem
        Dim oNode As XmlNode

        Try
            'get the record thats been chosen...
            If oQueryResult Is Nothing = True Then
                Exit Sub
            End If
            ' Zero or several selected rows are ignored, so exactly one row must be selected.
            If lstPickList.SelectedItems.Count = 0 Then
                Exit Sub
            End If

            If lstPickList.SelectedItems.Count > 1 Then
                Exit Sub
            End If

            oLvItem = lstPickList.SelectedItems.Item(0)
            ' The Tag set in LoadPickList is matched against the id attribute to get the full
            ' entry node.
            oNode = oQueryResult.SelectSingleNode("//PICK_LIST_ENTRY[@id='" & oLvItem.Tag & "']")

            If Me.mbRequiresFetch = False Then

                'everything is OK!!!
                Me.DialogResult = DialogResult.OK
                If mMode = GazopsFormFindStreetMode.FindPlaceName Then
                    oResult = New GazDialogResult(oNode, GazWorker.optypes.ePlace)

                Else
                    oResult = New GazDialogResult(oNode, GazWorker.optypes.eStreet)

                End If
                oQueryResult = Nothing
                Me.Close()
                Exit Sub
            Else
                Dim sScore As String
                sScore = oNode.SelectSingleNode("SCORE").InnerText


                ' SCORE is parsed here the same way as in FormatScore, but kept unrounded for the
                ' result.
                mdTempScore = Double.Parse(sScore, System.Globalization.CultureInfo.InvariantCulture)
                Me.DoFetchRecord(oNode.SelectSingleNode("IDENTITY").InnerText, mdTempScore)
                Exit Sub
            End If
        Catch ex As System.Exception
            Call HandleUIError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' The help style follows FormMode: place lookup in FindPlaceName mode, street lookup
    ''' otherwise.
    ''' </summary>
    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        If mHelp Is Nothing = False Then
            If FormMode = GazopsFormFindStreetMode.FindPlaceName Then
                mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.ePlaceLookup)
            Else
                mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.eStreetLookup)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Shown for eConnectionError from either worker step; its title is the current caption
    ''' followed by " Error".
    ''' </summary>
    Private Sub HandleConnectionError()
        ' ********************************************** 
        '   Description:    handles connection error
        '   Assumptions:    
        '   Parameters:     
        '   Returns:        
        '   Throws:         
        ' ********************************************** 

        MessageBox.Show(Me, "Connection Error. Please check the gazetteer configuration " & vbNewLine & "and intranet/internet connectivity.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
End Class
