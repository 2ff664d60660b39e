' Shows the outcome of a gazetteer address search in one dialog and lets the user drill down
' through pick lists until a single address is matched. BindExistingQuery hands in the first
' result document, and ConfigureViewBasedOnResult redraws the view from whichever document is
' current: a status message, a scored pick list, or the formatted lines of a single match.
' Choosing a list entry or going back edits the drill state, which is the accumulated criteria XML
' plus a single identity. DoDrillDown then either reuses a cached document for that state or runs
' a GazWorker through a modal frmProcessing dialog. Each drill step snapshots the state first, so
' a cancelled query can restore it.
Option Strict On
Option Explicit On 
Imports System.Windows.Forms
Imports System.Xml
Imports ZALLETIA.GazOps.Framework
Imports ZALLETIA.GazOps.Framework.GazopsCore

Friend Class frmSimpleAddress
    Inherits System.Windows.Forms.Form
    Dim mHelp As ShowHelp
    Dim mError As ExternalErrorConnect
    Dim mResult As GazDialogResult
    Dim oGaz As ZALLETIA.GazOps.Framework.GazopsCore.GazopsClient
    ''' <summary>
    ''' Replaced by a new worker on each drill-down query that is not found in the cache.
    ''' </summary>
    Dim oQuery As GazWorker
    ''' <summary>
    ''' Nothing means no bounding envelope; whatever is held here is copied into each new worker by
    ''' DoDrillDown.
    ''' </summary>
    Dim mEnvelope As ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope
    ''' <summary>
    ''' The result document currently on screen; Nothing puts the view into its empty state.
    ''' </summary>
    Dim mDom As Xml.XmlDocument
    Dim mSearchString As String
    Dim mbFuzzy As Boolean
    ''' <summary>
    ''' Serialized PICKLIST_CRITERIA document with one CRITERIA (FIELD, VALUE) child per non-final
    ''' pick taken so far; empty at the top level.
    ''' </summary>
    Dim mSelectCriteria As String
    ''' <summary>
    ''' IDENTITY of the chosen final pick list entry, or empty while still browsing a list.
    ''' </summary>
    Dim mSingleSelect As String
    ''' <summary>
    ''' Taken from the CACHE_ID of the last multi-match result and sent back with later drill
    ''' queries; empty when that result had none.
    ''' </summary>
    Dim mQueryReference As String
    ''' <summary>
    ''' Snapshot of the drill state taken before each step, restored if the user cancels the query.
    ''' </summary>
    Dim mPrevSelectCriteria As String
    Dim mPrevSingleSelect As String
    ''' <summary>
    ''' Maps GetHashKey strings to result documents, so stepping back or repeating a pick reuses a
    ''' result without querying again.
    ''' </summary>
    Dim mHashQueries As New Hashtable
    'THIS CLASS USED FOR ALL THE SEARCHES IN ONE BOX

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts a new search at the top level: criteria and single selection are cleared, and the
    ''' supplied result document is drawn at once.
    ''' </summary>
    Public Sub BindExistingQuery(ByVal sSearchString As String, ByVal bFuzzy As Boolean, ByVal resultXML As Xml.XmlDocument)
        mSearchString = sSearchString
        mbFuzzy = bFuzzy
        mSelectCriteria = ""
        mSingleSelect = ""
        mDom = resultXML
        ConfigureViewBasedOnResult()
    End Sub

    ''' <summary>
    ''' Builds the cache key from the drill state sent to a query, leaving out the gazetteer and
    ''' envelope. For search text high st, fuzzy True and no picks it gives SEARCH:high
    ''' stFUZZY:TrueSELECT:SINGLE:QUERYREF: followed by a space and the query reference.
    ''' </summary>
    Public Function GetHashKey() As String
        Return "SEARCH:" & mSearchString & "FUZZY:" & CStr(mbFuzzy) & "SELECT:" & mSelectCriteria & "SINGLE:" & mSingleSelect & "QUERYREF: " & mQueryReference
    End Function


    Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
        Set(ByVal Value As ExternalErrorConnect)
            mError = Value
        End Set
    End Property
    ''' <summary>
    ''' The help button is shown only while a connector is attached, so btHelp_Click has somewhere
    ''' to raise the request.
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
    ''' <summary>
    ''' Builds a fresh envelope from the corner values; the overload further down stores the
    ''' caller's envelope object instead.
    ''' </summary>
    Public Sub SetBoundingEnvelope(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
        mEnvelope = New GazopsEnvelope
        mEnvelope.MinX = minX
        mEnvelope.MaxX = maxX
        mEnvelope.MinY = minY
        mEnvelope.MaxY = maxY

    End Sub
    Public Sub ClearBoundingEnvelope()
        mEnvelope = Nothing
    End Sub
    Public Property FormCaption() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' DoDrillDown reads this client when it builds each new worker.
    ''' </summary>
    Public Property ConfiguredGazetteer() As GazopsClient
        Get
            Return oGaz
        End Get
        Set(ByVal Value As GazopsClient)
            oGaz = Value
        End Set
    End Property
    Public ReadOnly Property MatchResult() As GazDialogResult
        Get
            Return mResult
        End Get
    End Property

    Public Sub SetBoundingEnvelope(ByVal gazenv As GazopsEnvelope)
        mEnvelope = gazenv
    End Sub

    Private Sub ClearResult()
        lstPickList.Items.Clear()
        mResult = Nothing
    End Sub
    ''' <summary>
    ''' Reports through the error connector when one is attached, otherwise in a message box showing
    ''' the stack trace. Any exception raised while reporting is discarded, so the handler itself
    ''' cannot throw.
    ''' </summary>
    Private Sub HandleUIError(ByVal ex As System.Exception)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ex.StackTrace, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
            End If
        Catch e As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same routing as above, for errors that arrive from a worker result as message and stack
    ''' text.
    ''' </summary>
    Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ErrStack, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                mError.RaiseShowErrorMessaged(errNessage, ErrStack)
            End If
        Catch e As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Parses the score with the invariant culture, so a dot is always the decimal separator, and
    ''' rounds it to a whole number for display; for example 87.6 becomes 88.
    ''' </summary>
    Private Function FormatScore(ByVal thescore As String) As String
        Return Format(Double.Parse(thescore, System.Globalization.CultureInfo.InvariantCulture), "0")
    End Function


    ''' <summary>
    ''' Activating a row acts like pressing Select; btSelect_Click reports its own errors, and this
    ''' handler catches anything else.
    ''' </summary>
    Private Sub lstPickList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstPickList.ItemActivate
        Try
            btSelect_Click(Nothing, Nothing)
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        Try
            If Not mHelp Is Nothing Then
                mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.eAddressPick)
            End If
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Redraws every control from mDom by reading its OPERATION_RESULT text. The first Select
    ''' resets the view for failure statuses and the second shows their messages. Any other status
    ''' falls to Case Else and is treated as a result with one or more matches.
    ''' </summary>
    Private Sub ConfigureViewBasedOnResult()
        Dim lvi As ListViewItem
        Dim lic As Long
        If Not mDom Is Nothing Then
            Select Case mDom.SelectSingleNode("//OPERATION_RESULT").InnerText
                Case "No Match Found"
                    butOK.Enabled = False
                    btPrevious.Enabled = False
                    btSelect.Enabled = False
                    grpMatch.Visible = False
                    lstPickList.Visible = True
                    lstPickList.Items.Clear()
                    txtMatch.Text = ""
                    lstPickList.Items.Clear()
                    'if no match found. check if its too vague to give an error message
                    'if vaguest element(requested dataset) is in the returned dom, it is vague

                    If mDom.SelectNodes("//GAZOPS_VAGUE").Count() = 0 Then
                        MessageBox.Show(Me, "No Match Found. Please refine the query", Me.Text & " Result", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(Me, "Query is too vague. Please refine or change the query.", Me.Text & " Result", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Leaving here keeps the no-match status out of the second Select, whose Case
                    ' Else would otherwise treat it as a result.
                    Exit Sub
                Case "Invalid Security Token", "Not Subscribed", "Insufficient Clicks", "Unsupported Operation", "Custom Message"
                    butOK.Enabled = False
                    btPrevious.Enabled = False
                    btSelect.Enabled = False
                    grpMatch.Visible = False
                    lstPickList.Visible = True
                    txtMatch.Text = ""
                    lstPickList.Items.Clear()
            End Select
            Select Case mDom.SelectSingleNode("//OPERATION_RESULT").InnerText
                Case "Invalid Security Token"
                    MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Not Subscribed"
                    MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Custom Message"
                    ' The text shown comes from the CUSTOM_MESSAGE node of the result.
                    MessageBox.Show(Me, mDom.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Insufficient Clicks"
                    MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "Unsupported Operation"
                    MessageBox.Show(Me, "Driver does not support this operation.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case Else

                    ' Exactly one ADDRESS_MATCH node means a single matched address; zero or
                    ' several go to the pick list branch.
                    If mDom.SelectNodes("//ADDRESS_MATCH").Count = 1 Then
                        SelectiveAddHash()
                        'have a single match. create a result and go straight to confirm page
                        Dim xAdd As XmlNode
                        txtMatch.Text = ""
                        ' The whole result document becomes the dialog's MatchResult.
                        mResult = New GazDialogResult(mDom.DocumentElement, GazWorker.optypes.eDrill)
                        lstPickList.Visible = False
                        lstPickList.Items.Clear()
                        grpMatch.Visible = True
                        For Each xAdd In mDom.SelectNodes("//F[N='GAZOPS_FORMATTED_ADDRESS']/V/ADDLINE")
                            ' Each ADDLINE goes on its own tab-indented line, so the text starts
                            ' with a line break.
                            txtMatch.Text = txtMatch.Text & Chr(13) & Chr(10) & ControlChars.Tab & xAdd.InnerText
                        Next
                        txtMatch.SelectionLength = 0
                        ' Back is offered whenever any pick has been made, whether criteria or a
                        ' final selection.
                        If mSelectCriteria <> "" Or mSingleSelect <> "" Then
                            btPrevious.Enabled = True
                        Else
                            btPrevious.Enabled = False
                        End If
                        btSelect.Enabled = False
                        butOK.Enabled = True
                        butOK.Focus()
                    Else

                        'now for multi match
                        'populate the list with the result
                        If mDom.SelectSingleNode("//CACHE_ID") Is Nothing Then
                            ' Keeps the result's cache reference for the next drill query. It is
                            ' set before SelectiveAddHash, so the key stored for this document
                            ' includes it.
                            mQueryReference = ""
                        Else
                            mQueryReference = mDom.SelectSingleNode("//CACHE_ID").InnerText
                        End If

                        'add the dom to the hash
                        SelectiveAddHash()

                        grpMatch.Visible = False
                        txtMatch.Text = ""
                        lstPickList.Items.Clear()
                        lstPickList.Visible = True
                        lic = 0
                        Dim xPick As XmlNode
                        For Each xPick In mDom.SelectNodes("//PICK_LIST_ENTRY")
                            ' Entries flagged FINAL get image 1 and lead to a single address when
                            ' picked; others get image 0 and narrow the list further.
                            If CBool(xPick.SelectSingleNode("FINAL").InnerText) Then
                                lvi = New ListViewItem(FormatScore(xPick.SelectSingleNode("SCORE").InnerText), 1)
                                lvi.SubItems.Add(xPick.SelectSingleNode("DESCRIPTION").InnerText)
                                ' The tag is the entry id plus two trailing characters, which
                                ' btSelect_Click strips to find the entry again.
                                lvi.Tag = xPick.Attributes.GetNamedItem("id").InnerText & "DD"
                                lstPickList.Items.Add(lvi)
                            Else
                                lvi = New ListViewItem(FormatScore(xPick.SelectSingleNode("SCORE").InnerText), 0)
                                lvi.SubItems.Add(xPick.SelectSingleNode("DESCRIPTION").InnerText)
                                lvi.Tag = xPick.Attributes.GetNamedItem("id").InnerText & "DD"
                                lstPickList.Items.Add(lvi)
                            End If
                            lic = lic + 1
                        Next
                        If lstPickList.Items.Count > 0 Then
                            ' Preselecting the first row lets Select work without a click first.
                            lstPickList.Items.Item(0).Selected = True
                        End If
                        butOK.Enabled = False
                        btSelect.Enabled = lstPickList.Items.Count > 0
                        ' In the list view, Back depends on the criteria only.
                        If mSelectCriteria <> "" Then
                            btPrevious.Enabled = True
                        Else
                            btPrevious.Enabled = False
                        End If
                        lstPickList.Focus()
                    End If
            End Select
        Else
            ' No document, as after an error or connection failure, leaves an empty list with
            ' every action button disabled.
            grpMatch.Visible = False
            txtMatch.Text = ""
            lstPickList.Items.Clear()
            lstPickList.Visible = True
            btPrevious.Enabled = False
            btSelect.Enabled = False
            butOK.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Goes back one drill step: a final selection is dropped first, otherwise the last CRITERIA
    ''' added is removed.
    ''' </summary>
    Private Sub btPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btPrevious.Click
        Try
            mPrevSelectCriteria = mSelectCriteria
            mPrevSingleSelect = mSingleSelect
            If mSingleSelect <> "" Then
                mSingleSelect = ""
                DoDrillDown()
            Else
                Dim domX As New Xml.XmlDocument
                domX.PreserveWhitespace = True
                domX.LoadXml(mSelectCriteria)
                ' Removes the last child, which is the most recently appended CRITERIA. With two
                ' criteria one remains; with one, the criteria string becomes empty and the view
                ' returns to the top level.
                domX.DocumentElement.RemoveChild(domX.DocumentElement.ChildNodes.Item(domX.DocumentElement.ChildNodes.Count - 1))
                If domX.DocumentElement.ChildNodes.Count = 0 Then
                    mSelectCriteria = ""
                Else
                    mSelectCriteria = domX.OuterXml
                End If
                DoDrillDown()
            End If
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the current drill state. A cached document for the key is redrawn directly. Otherwise a
    ''' new GazWorker is filled with the state and run inside the modal processing dialog, and its
    ''' result code decides what is drawn.
    ''' </summary>
    Private Sub DoDrillDown()
        If mHashQueries.Contains(GetHashKey) Then
            mDom = CType(mHashQueries(GetHashKey), Xml.XmlDocument)
            ConfigureViewBasedOnResult()
        Else
            oQuery = New GazWorker
            oQuery.mGaz = oGaz
            oQuery.oEnvelope = mEnvelope
            oQuery.msAddressQueryString = mSearchString
            oQuery.msSingleAddressSelect = mSingleSelect
            oQuery.msPickCriteria = mSelectCriteria
            oQuery.mbfuzzy = mbFuzzy
            oQuery.msQueryReference = mQueryReference
            oQuery.OpWork = GazWorker.optypes.eDrill
            Dim oFrmProcess As frmProcessing
            oFrmProcess = New frmProcessing
            oFrmProcess.WorkToDo = oQuery
            Dim resX As GazDialogResult
            oFrmProcess.ShowDialog(Me)
            resX = oFrmProcess.OperationResult
            oFrmProcess.Dispose()
            oFrmProcess = Nothing
            ' On cancel the previous drill state is restored and the previous mDom is redrawn as it
            ' was.
            If resX.ResultCode = GazDialogResult.OpResult.eCancelled Then
                mSelectCriteria = mPrevSelectCriteria
                mSingleSelect = mPrevSingleSelect
                ConfigureViewBasedOnResult()
            ElseIf resX.ResultCode = GazDialogResult.OpResult.eRawXML Then
                mDom = resX.ResultXML
                ConfigureViewBasedOnResult()
            ElseIf resX.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
                ' After an error mDom is cleared, so the view falls to its empty state.
                HandleUIError(resX.ErrorMessage, resX.ErrorStack)
                mDom = Nothing
                ConfigureViewBasedOnResult()
            ElseIf resX.ResultCode = GazDialogResult.OpResult.eConnectionError Then
                mDom = Nothing
                HandleConnectionError()
                ConfigureViewBasedOnResult()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drills into the highlighted entry. A final entry sets the single selection; any other
    ''' appends a CRITERIA node holding its CRITERIA_FIELD and IDENTITY to the criteria document.
    ''' DoDrillDown then runs the new state.
    ''' </summary>
    Private Sub btSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelect.Click
        Dim myId As String
        Dim mCriNode As XmlNode
        Dim xPick As XmlNode

        Try

            If lstPickList.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            mPrevSelectCriteria = mSelectCriteria
            mPrevSingleSelect = mSingleSelect
            myId = CType(lstPickList.SelectedItems.Item(0).Tag, String)
            ' Drops the two trailing characters added in ConfigureViewBasedOnResult, so a tag of
            ' 7DD gives id 7.
            myId = myId.Substring(0, Len(CType(lstPickList.SelectedItems.Item(0).Tag, String)) - 2)
            xPick = mDom.SelectSingleNode("//PICK_LIST_ENTRY[@id='" & myId & "']")

            If CType(xPick.SelectSingleNode("FINAL").InnerText, Boolean) Then
                mSingleSelect = xPick.SelectSingleNode("IDENTITY").InnerText
                DoDrillDown()
            Else
                Dim domX As New Xml.XmlDocument
                ' Whitespace is preserved so the criteria string reloads exactly as it was
                ' written.
                domX.PreserveWhitespace = True
                If mSelectCriteria <> "" Then
                    domX.LoadXml(mSelectCriteria)
                Else
                    ' At the top level a new empty root is created to hold the first criterion.
                    domX.LoadXml("<PICKLIST_CRITERIA></PICKLIST_CRITERIA>")
                End If
                mCriNode = domX.CreateElement("CRITERIA")
                mCriNode.AppendChild(domX.CreateElement("FIELD"))
                mCriNode.AppendChild(domX.CreateElement("VALUE"))
                mCriNode.SelectSingleNode("FIELD").InnerText = xPick.SelectSingleNode("CRITERIA_FIELD").InnerText
                mCriNode.SelectSingleNode("VALUE").InnerText = xPick.SelectSingleNode("IDENTITY").InnerText
                domX.DocumentElement.AppendChild(mCriNode)
                mSelectCriteria = domX.OuterXml
                DoDrillDown()
            End If

        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the current document under the current key only if the key is new; a cached entry is
    ''' never replaced.
    ''' </summary>
    Private Sub SelectiveAddHash()
        If Not mHashQueries.Contains(GetHashKey) Then
            mHashQueries.Add(GetHashKey, mDom)
        End If
    End Sub
    ''' <summary>
    ''' Shown for connection failures reported by the worker, after mDom has been cleared.
    ''' </summary>
    Private Sub HandleConnectionError()
        MessageBox.Show(Me, "Connection Error. Please check the gazetteer configuration " & vbCrLf & _
                "and intranet/internet connectivity.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    End Sub

End Class
