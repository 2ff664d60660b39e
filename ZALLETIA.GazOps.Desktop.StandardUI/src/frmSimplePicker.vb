' Shows gazetteer pick-list results for a street or place-name search so the user can choose one
' entry, which the caller then reads back as a GazDialogResult through MatchResult. DoNextGazStep
' takes a search reply, checks its OPERATION_RESULT code and hands a usable reply to LoadPickList,
' which fills the list view and records whether coordinates must be fetched separately. Activating
' an item, or pressing OK, either builds the result straight from the chosen pick-list entry or
' starts a fetch. The fetch runs a GazWorker inside a modal frmProcessing dialog, using the
' gazetteer client and envelope set beforehand. DoNextFetchStep then checks the fetch reply,
' builds the result and closes the form with OK.
Option Strict Off
Option Explicit On 

Partial Friend Class frmSimplePicker

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
        InitializeComponent()

	End Sub

    ''' <summary>
    ''' Help connector; while it is Nothing the help button stays hidden and btHelp_Click does
    ''' nothing.
    ''' </summary>
    Private mHelp As ShowHelp
    ''' <summary>
    ''' Error connector; while it is Nothing, HandleUIError reports errors in its own message box
    ''' instead.
    ''' </summary>
    Private mError As ExternalErrorConnect
    ''' <summary>
    ''' Score of the entry being fetched, set by DoFetchRecord and passed to the GazDialogResult
    ''' constructor in DoNextFetchStep.
    ''' </summary>
    Private dscore As Double = 0

    Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
        Set(ByVal Value As ExternalErrorConnect)
            mError = Value
        End Set
    End Property

    ''' <summary>
    ''' The help button's visibility follows the connector, so assigning Nothing later hides it
    ''' again.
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

    Private oThread As System.Threading.Thread
    Private oResult As GazDialogResult
    Private mMaxTownSize As Long
    Private mMinTownSize As Long
    ''' <summary>
    ''' Set by LoadPickList from the reply's COORDINATES node; True sends item activation down the
    ''' fetch path instead of returning the entry directly.
    ''' </summary>
    Private mbRequiresFetch As Boolean
    Private mbFetching As Boolean

    Private oQueryResult As System.Xml.XmlDocument 'returned xml (for fetch)
    ''' <summary>
    ''' Unrounded score of the activated entry, parsed with the invariant culture; DoNextFetchStep
    ''' copies it into the result's mdMatchScore.
    ''' </summary>
    Private mdTempScore As Double

    Dim oGaz As ZALLETIA.GazOps.Framework.GazopsCore.GazopsClient
    Dim oQuery As GazWorker

    ''' <summary>
    ''' Every check in this form treats any value other than FindPlaceName as a street lookup.
    ''' </summary>
    Private mMode As frmSimplePicker.GazopsFormFindStreetMode

    Private mEnvelope As ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope

    Friend Enum GazopsFormFindStreetMode
        FindStreet = 1
        FindPlaceName = 2
    End Enum

    ' Closing event procedure
    ' Purpose----------- tidy up state information
    Private Sub frmSimplePicker_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Drops the form's references to the gazetteer client and the last worker when the form
        ' closes.
        Try

            'tidy up global data state
            oGaz = Nothing
            oQuery = Nothing
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new envelope each call, replacing any earlier one; the next fetch hands it to the
    ''' worker.
    ''' </summary>
    Public Sub SetBoundingEnvelope(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
        mEnvelope = New ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope
        mEnvelope.MinX = minX
        mEnvelope.MaxX = maxX
        mEnvelope.MinY = minY
        mEnvelope.MaxY = maxY
    End Sub

    ''' <summary>
    ''' With no envelope, the next fetch gives the worker Nothing as its envelope.
    ''' </summary>
    Public Sub ClearBoundingEnvelope()
        mEnvelope = Nothing
    End Sub

    Public Property FormMode() As frmSimplePicker.GazopsFormFindStreetMode
        Get
            Return mMode
        End Get
        Set(ByVal Value As frmSimplePicker.GazopsFormFindStreetMode)
            mMode = Value
            Select Case mMode
                Case GazopsFormFindStreetMode.FindStreet
                Case Else
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Also used as the title of every information message box the form shows.
    ''' </summary>
    Public Property FormCaption() As String
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    Public Property ConfiguredGazetteer() As ZALLETIA.GazOps.Framework.GazopsCore.GazopsClient
        Get
            Return oGaz
        End Get
        Set(ByVal Value As ZALLETIA.GazOps.Framework.GazopsCore.GazopsClient)
            oGaz = Value
        End Set
    End Property

    'final result of this form
    Public ReadOnly Property MatchResult() As GazDialogResult
        Get
            ' Stays Nothing unless an entry is chosen directly or a fetch completes; a cancelled
            ' dialog leaves it unset.
            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Stores the given envelope as it is; either overload, or ClearBoundingEnvelope, replaces it
    ''' later.
    ''' </summary>
    Public Sub SetBoundingEnvelope(ByVal gazenv As ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope)
        Me.mEnvelope = gazenv
    End Sub


    ''' <summary>
    ''' OK is enabled only when the list has rows and no operation is running, so an empty list
    ''' keeps OK disabled even once the work is done.
    ''' </summary>
    Private Sub SetUIState(ByVal inprogress As Boolean)
        'if in progress then disable the OK button
        If lstPickList.Items.Count > 0 Then
            butOK.Enabled = Not inprogress
        Else
            butOK.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs one fetch for the chosen record and waits for it: ShowDialog blocks until frmProcessing
    ''' returns, and the result code then decides whether DoNextFetchStep builds the result or an
    ''' error is reported.
    ''' </summary>
    Private Sub DoFetchRecord(ByVal recordID As String, ByVal score As Double)
        If oThread Is Nothing = False Then
            'client thread is presumed to be same as callee thread
            'otherwise COM marshalling problems occur
            'when arguments can not be marshalled
            Exit Sub
        End If

        SetUIState(True)
        mbFetching = True
        dscore = score

        ' A new worker is made for each fetch and carries the client, envelope, record ID and
        ' fetch type to frmProcessing.
        oQuery = New GazWorker
        oQuery.mGaz = oGaz
        oQuery.oEnvelope = Me.mEnvelope
        oQuery.msFetchID = recordID
        oQuery.OpWork = GazWorker.optypes.eFetch

        ' Place mode fetches with eGazopsPlaceName. Every other mode fetches a street.
        If mMode = GazopsFormFindStreetMode.FindPlaceName Then
            oQuery.meFetchType = ZALLETIA.GazOps.Framework.GazopsCore.eGazopsOperationTypes.eGazopsPlaceName
        Else
            oQuery.meFetchType = ZALLETIA.GazOps.Framework.GazopsCore.eGazopsOperationTypes.eGazopsStreet
        End If

        'start up the thread
        Dim formHost As New frmProcessing
        formHost.WorkToDo = oQuery
        formHost.ShowDialog(Me)

        ' The result is read before the host form is disposed.
        Dim res As GazDialogResult = formHost.OperationResult
        formHost.Dispose()
        formHost = Nothing

        ' Only these four codes are handled; any other code leaves OK in the disabled state set by
        ' SetUIState(True).
        If res.ResultCode = GazDialogResult.OpResult.eCancelled Then
            SetUIState(False)
        ElseIf res.ResultCode = GazDialogResult.OpResult.eRawXML Then
            DoNextFetchStep(res.ResultXML)
        ElseIf res.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            HandleUIError(res.ErrorMessage, res.ErrorStack)
            SetUIState(False)
        ElseIf res.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            HandleConnectionError()
            SetUIState(False)
        End If

    End Sub

    ''' <summary>
    ''' Matches the OPERATION_RESULT text against known failure strings, each showing a message and
    ''' re-enabling the UI; any other value, including success, loads the pick list. A reply without
    ''' OPERATION_RESULT throws here because InnerText is read on Nothing.
    ''' </summary>
    Public Sub DoNextGazStep(ByVal resultXML As System.Xml.XmlDocument)
        '----------------------------------------------

        Dim oREsultCode As String

        oREsultCode = resultXML.DocumentElement.SelectSingleNode("//OPERATION_RESULT").InnerText
        If oREsultCode = "No Match Found" Then
            MessageBox.Show(Me, "No close matches have been found. " & _
                    "Either the query is incorrect or is too vague.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Invalid Security Token" Then
            MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Insufficient Clicks" Then
            MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Not Subscribed" Then
            MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Custom Message" Then
            ' The message shown comes from the reply's own CUSTOM_MESSAGE node.
            MessageBox.Show(Me, resultXML.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Unsupported Operation" Then
            MessageBox.Show(Me, "Driver does not support this operation.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        'Add items to pick list
        LoadPickList(resultXML)
        SetUIState(False)

    End Sub

    ''' <summary>
    ''' Runs the same checks as DoNextGazStep on a fetch reply, but any value not matched as a
    ''' failure completes the dialog with OK and builds the final result from the fetched record.
    ''' </summary>
    Public Sub DoNextFetchStep(ByVal resultXML As System.Xml.XmlDocument)
        '----------------------------------------------

        Dim oREsultCode As String

        oREsultCode = resultXML.DocumentElement.SelectSingleNode("//OPERATION_RESULT").InnerText
        If oREsultCode = "No Match Found" Then
            MessageBox.Show(Me, "The record could not be found " & _
                    "whilst fetching coordinates.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Invalid Security Token" Then
            MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.FormCaption, _
                   MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Insufficient Clicks" Then
            MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Not Subscribed" Then
            MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Custom Message" Then
            MessageBox.Show(Me, resultXML.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        If oREsultCode = "Unsupported Operation" Then
            MessageBox.Show(Me, "Driver does not support this operation.", Me.FormCaption, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetUIState(False)
            Exit Sub
        End If

        SetUIState(False)

        'dialog has been completed
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        If Me.mMode = GazopsFormFindStreetMode.FindPlaceName Then
            ' The result is built from the fetched document's root, tagged with the fetch
            ' operation, the entity type from the mode and the score kept by DoFetchRecord.
            oResult = New GazDialogResult(resultXML.DocumentElement, GazWorker.optypes.eFetch, GazWorker.optypes.ePlace, Me.dscore)
        Else
            oResult = New GazDialogResult(resultXML.DocumentElement, GazWorker.optypes.eFetch, GazWorker.optypes.eStreet, Me.dscore)
        End If


        ' Both scores come from the same parse: SCORE "87.6" gives mdTempScore 87.6, which is also
        ' passed as dscore, so the result holds 87.6, not the 88 shown in the list.
        oResult.mdMatchScore = Me.mdTempScore

        'tidy up
        oQueryResult = Nothing
        Me.Close()

    End Sub

    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Try

            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reporting failures are swallowed so an error handler never throws back into the event
    ''' handler that called it.
    ''' </summary>
    Private Sub HandleUIError(ByVal ex As Exception)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ex.StackTrace, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
            End If
        Catch ex2 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Overload for errors reported by the worker as message and stack text instead of an
    ''' exception.
    ''' </summary>
    Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ErrStack, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                mError.RaiseShowErrorMessaged(errNessage, ErrStack)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each PICK_LIST_ENTRY becomes one row with the formatted score and the description; the
    ''' entry's id attribute is kept in the row's Tag so activation can find the entry again.
    ''' </summary>
    Private Sub LoadPickList(ByVal oXML As System.Xml.XmlDocument)
        Dim oEntry As System.Xml.XmlNode
        Dim oItem As System.Windows.Forms.ListViewItem

        'remove all items from list view
        'Set ListView properties.
        Me.lstPickList.BeginUpdate()
        Me.lstPickList.Items.Clear()
        Me.lstPickList.View = System.Windows.Forms.View.Details
        Me.lstPickList.AllowColumnReorder = False
        Me.lstPickList.FullRowSelect = True
        Me.lstPickList.GridLines = True

        ' The reply is kept so activation can look up the full entry by id.
        oQueryResult = oXML

        For Each oEntry In oXML.DocumentElement.SelectNodes("//PICK_LIST_ENTRY")
            ' The score is rounded to a whole number for display, e.g. "87.6" shows as "  88".
            ' The score is parsed with the invariant culture's number format.
            oItem = New ListViewItem("  " + Me.FormatScore(oEntry.SelectSingleNode("SCORE").InnerText), 0)

            oItem.SubItems.Add(oEntry.SelectSingleNode("DESCRIPTION").InnerText)
            oItem.Tag = oEntry.Attributes.GetNamedItem("id").InnerText

            lstPickList.Items.Add(oItem)
            oItem = Nothing
        Next

        ' If the reply has no COORDINATES node, mbRequiresFetch keeps whatever value it already
        ' had.
        If oXML.SelectSingleNode("//COORDINATES") Is Nothing = False Then
            If oXML.SelectSingleNode("//COORDINATES").InnerText = "fetch" Then
                mbRequiresFetch = True
            Else
                mbRequiresFetch = False
            End If
        End If


        lstPickList.EndUpdate()
        lstPickList.Enabled = True

        If lstPickList.Items.Count > 0 Then
            ' Selecting the first row lets OK act at once without a click in the list.
            lstPickList.Items(0).Selected = True
        End If

    End Sub

    ''' <summary>
    ''' Format with "0" rounds to a whole number; a SCORE that is not a number throws
    ''' FormatException out of LoadPickList.
    ''' </summary>
    Private Function FormatScore(ByVal thescore As String) As String
        Return Format(Double.Parse(thescore, System.Globalization.CultureInfo.InvariantCulture), "0")
    End Function

    Private Sub butOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butOK.Click
        Try
            ' Reuses the activation handler; it ignores its arguments, so passing Nothing is
            ' enough.
            Me.lstPickList_ItemActivate(Nothing, Nothing)
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

    Private Sub lstPickList_ItemActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstPickList.ItemActivate

        Try
            ' No reply is loaded, or the dialog has already completed.
            If oQueryResult Is Nothing Then
                Exit Sub
            End If

            ' Exactly one selected row is required; none or several do nothing.
            If lstPickList.SelectedItems.Count < 1 Then
                Exit Sub
            End If

            If lstPickList.SelectedItems.Count > 1 Then
                Exit Sub
            End If

            Dim oItem As System.Windows.Forms.ListViewItem
            Dim oEntry As System.Xml.XmlNode
            oItem = lstPickList.SelectedItems.Item(0)
            ' The stored id from the row's Tag is placed in an XPath filter on the id attribute to
            ' find the matching entry.
            oEntry = oQueryResult.SelectSingleNode("//PICK_LIST_ENTRY[@id='" & CStr(oItem.Tag) & "']")

            ' When coordinates are already in the pick list, the result is built from the entry
            ' itself and the form closes with OK.
            If mbRequiresFetch = False Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                If mMode = GazopsFormFindStreetMode.FindPlaceName Then
                    oResult = New GazDialogResult(oEntry, GazWorker.optypes.ePlace)
                Else
                    oResult = New GazDialogResult(oEntry, GazWorker.optypes.eStreet)
                End If

                oQueryResult = Nothing
                Me.Close()
                Exit Sub
            Else
                mdTempScore = Double.Parse(oEntry.SelectSingleNode("SCORE").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                ' The fetch is keyed by the entry's IDENTITY child, not by the id attribute used
                ' to find the row.
                DoFetchRecord(oEntry.SelectSingleNode("IDENTITY").InnerText, mdTempScore)
            End If


        Catch ex As Exception
            HandleUIError(ex)
        End Try


    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        If mHelp Is Nothing = False Then
            ' The help topic follows the mode: place lookup for FindPlaceName, street lookup
            ' otherwise.
            If Me.FormMode = GazopsFormFindStreetMode.FindPlaceName Then
                mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.ePlaceLookup)
            Else
                mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.eStreetLookup)
            End If
        End If
    End Sub

    Private Sub HandleConnectionError()
        Dim msg As String
        ' The CR LF pair splits the message over two lines.
        msg = "Connection Error. Please check the gazetteer configuration " + Chr(13) + _
              Chr(10) + "and intranet/internet connectivity."
        MessageBox.Show(Me, msg, Me.Text + " Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

End Class
