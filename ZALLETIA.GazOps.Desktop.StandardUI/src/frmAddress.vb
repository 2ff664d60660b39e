Option Strict Off
Option Explicit On 
Imports System.Xml
Imports ZALLETIA.GazOps.Framework.GazopsCore
Partial Friend Class frmAddress
    Inherits System.Windows.Forms.Form

    'A reference to a possibly connected UI component (may be nothing if the dll
    'is running in isolation)
    Private mHelp As ShowHelp
    Private mError As ExternalErrorConnect
    Private mResult As GazDialogResult
    Private oGaz As GazopsClient
    Private oQuery As GazWorker
    Private mEnvelope As GazopsEnvelope
    Private mDom As XmlDocument
    'The values that will make up the gazetteer query string
    Private mSearchString As String
    Private mbFuzzy As Boolean
    Private mSelectCriteria As String
    Private mSingleSelect As String
    Private mQueryReference As String
    'a cache for the marshalled queries - keyed by the current query
    'values (see GetHashKey) - value is an XmlDocument object.
    Private mHashQueries As New Hashtable

    ''' <summary>
    ''' The key joins all five query fields, so any change to search text, fuzzy flag, criteria,
    ''' single select or cache id is a different entry. For "1 High St", not fuzzy, nothing picked,
    ''' the key is "SEARCH:1 High StFUZZY:FalseSELECT:SINGLE:QUERYREF: ".
    ''' </summary>
    Public Function GetHashKey() As String
        Return "SEARCH:" & mSearchString & "FUZZY:" & mbFuzzy & "SELECT:" & mSelectCriteria & "SINGLE:" & mSingleSelect & "QUERYREF: " & mQueryReference
    End Function

    Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
        Set(ByVal Value As ExternalErrorConnect)
            mError = Value
        End Set
    End Property

    Public WriteOnly Property HelpConnector() As ShowHelp
        Set(ByVal Value As ShowHelp)
            mHelp = Value
            ' The Help button is only shown when a help connector is set.
            If mHelp Is Nothing Then
                btHelp.Visible = False
            Else
                btHelp.Visible = True
            End If

        End Set
    End Property
    ''' <summary>
    ''' The arguments come in the order minX, minY, maxX, maxY, not paired by axis.
    ''' </summary>
    Public Sub SetBoundingEnvelope(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
        mEnvelope = New GazopsEnvelope
        mEnvelope.MinX = minX
        mEnvelope.MaxX = maxX
        mEnvelope.MinY = minY
        mEnvelope.MaxY = maxY
    End Sub

    Public Sub ClearBoundingEnvelope()
        ' With no envelope, Nothing is passed to the worker for the next query.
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

#Region "Form Control Event Handlers"


    'Runs the gazetteer query for the typed address.
    Private Sub butFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butFind.Click
        Try
            'if the search box is populated then continue on
            If Trim(txtSearchString.Text) <> "" Then
                'get the params from the fields
                DoFindAddress(txtSearchString.Text, chkFuzzy.Checked)
            Else
                'if not then we get a validation message
                System.Windows.Forms.MessageBox.Show(Me, "Please type in a query address", "Find Address", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

    Private Sub SetUIState(ByVal inprogress As Boolean)
        Dim bSearchStringHasValue As Boolean
        Dim bHasStuffInResultsView As Boolean

        bSearchStringHasValue = Trim(txtSearchString.Text) <> ""
        butFind.Enabled = bSearchStringHasValue

        chkFuzzy.Enabled = True
        txtSearchString.Enabled = True

        bHasStuffInResultsView = lstPickList.Items.Count > 0
        If bHasStuffInResultsView = True Then
            butOK.Enabled = True
        Else
            butOK.Enabled = False
        End If
    End Sub

    Private Sub ClearResult()
        lstPickList.Items.Clear()
        mResult = Nothing
    End Sub

    'Checks to see if the find button can become active
    'off the back of changes to the input query string
    Private Sub txtSearchString_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchString.TextChanged
        Try
            ' This keeps Find disabled while the box is empty or only whitespace.
            If Trim(txtSearchString.Text) <> "" Then
                butFind.Enabled = True
            Else
                butFind.Enabled = False
            End If
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

#End Region

    'Does the actual task of running the query on a separate thread - the 
    'use of frmProcessing. Post result actions are handled by calling ConfigureViewBasedOnResult.
    Private Sub DoFindAddress(ByVal sMatchString As String, ByVal bFuzzy As Boolean)
        Dim fprocessing As frmProcessing
        Dim matchress As GazDialogResult
        ' mResult stays Nothing until a single address is matched, so MatchResult is Nothing after
        ' a search that did not finish.
        ClearResult()


        ' This checks the text box itself, not the sMatchString argument.
        If txtSearchString.Text = "" Then
            MessageBox.Show(Me, "Invalid Search Expression", Me.Text & " Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        'reset the state of the query string construction devices
        mSelectCriteria = ""
        mSingleSelect = ""
        mQueryReference = ""
        ' A new search drops every cached result, because those entries belong to an earlier
        ' search text.
        mHashQueries = New Hashtable

        'set up the query string
        mbFuzzy = chkFuzzy.Checked
        mSearchString = txtSearchString.Text

        'run the query on a separate thread
        oQuery = New GazWorker
        oQuery.mGaz = oGaz
        oQuery.oEnvelope = mEnvelope
        oQuery.msAddressQueryString = mSearchString
        oQuery.msSingleAddressSelect = mSingleSelect
        oQuery.msPickCriteria = mSelectCriteria
        oQuery.mbfuzzy = mbFuzzy
        oQuery.msQueryReference = mQueryReference
        oQuery.OpWork = GazWorker.optypes.eDrill

        fprocessing = New frmProcessing
        fprocessing.WorkToDo = oQuery
        'and show the results
        Call fprocessing.ShowDialog(Me)
        matchress = fprocessing.OperationResult

        fprocessing.Dispose()
        fprocessing = Nothing

        ' This clears mDom before checking the outcome, so a cancelled or failed search ends in
        ' the empty view and not in a stale list.
        mDom = Nothing

        If matchress.ResultCode = GazDialogResult.OpResult.eCancelled Then
            ConfigureViewBasedOnResult()
        ElseIf matchress.ResultCode = GazDialogResult.OpResult.eRawXML Then
            mDom = matchress.ResultXML
            ConfigureViewBasedOnResult()
        ElseIf matchress.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            HandleUIError(matchress.ErrorMessage, matchress.ErrorStack)
            mDom = Nothing
            ConfigureViewBasedOnResult()
        ElseIf matchress.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            HandleConnectionError()
            mDom = Nothing
            ConfigureViewBasedOnResult()
        End If
    End Sub

    Private Sub HandleUIError(ByVal ex As Exception)
        ' Failures here are swallowed, because this runs inside catch blocks and must not throw
        ' again.
        Try
            ' Without an error connector the message box shows the stack trace.
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ex.StackTrace, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
            End If
        Catch exx As Exception
        End Try
    End Sub

    Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ErrStack, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                mError.RaiseShowErrorMessaged(errNessage, ErrStack)
            End If
        Catch exx As Exception
        End Try
    End Sub

    Private Function FormatScore(ByVal thescore As String) As String

        ' This rounds the score to a whole percent, so "87.6" shows as "88". Text that is not
        ' numeric makes the parse throw.
        Return Format(Double.Parse(thescore, System.Globalization.CultureInfo.InvariantCulture), "0")

    End Function

    'Handles the selection of a "drill down" gazetteer query, i.e. the pick list in this
    'case.
    Private Sub lstPickList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstPickList.ItemActivate
        Try
            ' Activating a row runs the same drill down as the Select button. That handler does
            ' not use its sender or e arguments.
            Call btSelect_Click(Nothing, Nothing)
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

    Private Sub ConfigureViewBasedOnResult()
        Dim lEntry As Long
        Dim sResult As String
        Dim olv As System.Windows.Forms.ListViewItem
        Dim oitem As XmlNode
        'configure the user interface based on the result of
        'an attempted resolution of the match held in mDom. This could range
        'from nothing to pick up to going straight to the result
        'in the detail view area
        If Not (mDom Is Nothing) Then
            'check the result of the match iteration
            sResult = mDom.SelectSingleNode("//OPERATION_RESULT").InnerText
            If sResult = "No Match Found" Then
                butOK.Enabled = False
                btPrevious.Enabled = False
                btSelect.Enabled = False
                grpMatch.Visible = False
                lstPickList.Visible = True
                lstPickList.Items.Clear()
                txtMatch.Text = ""
                lstPickList.Items.Clear()
                ' "No Match Found" together with a GAZOPS_VAGUE node means the query matched too
                ' broadly, not that nothing matched.
                If mDom.SelectNodes("//GAZOPS_VAGUE").Count = 0 Then
                    MessageBox.Show(Me, "No Match Found. Please refine the query", Me.Text & " Result", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(Me, "Query is too vague. Please refine or change the query.", Me.Text & " Result", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            ElseIf sResult = "Invalid Security Token" Or sResult = "Not Subscribed" Or sResult = "Insufficient Clicks" Or sResult = "Unsupported Operation" Or sResult = "Custom Message" Then
                butOK.Enabled = False
                btPrevious.Enabled = False
                btSelect.Enabled = False
                grpMatch.Visible = False
                lstPickList.Visible = True
                txtMatch.Text = ""
                lstPickList.Items.Clear()
            End If
            If sResult = "Invalid Security Token" Then
                MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If sResult = "Not Subscribed" Then
                MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If sResult = "Custom Message" Then
                MessageBox.Show(Me, mDom.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If sResult = "Insufficient Clicks" Then
                MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If sResult = "Unsupported Operation" Then
                MessageBox.Show(Me, "Driver does not support this operation.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Exactly one ADDRESS_MATCH is a final result. Zero or several are shown as a pick
            ' list.
            If mDom.SelectNodes("//ADDRESS_MATCH").Count = 1 Then
                SelectiveAddHash()
                txtMatch.Text = ""
                ' This is the only place mResult is set, and it is what MatchResult hands back
                ' after OK closes the dialog.
                mResult = New GazDialogResult(mDom.DocumentElement, GazWorker.optypes.eDrill)
                'hidden the pick list view and show the view of
                'the result
                lstPickList.Visible = False
                lstPickList.Items.Clear()
                grpMatch.Visible = True
                For Each oitem In mDom.SelectNodes("//F[N='GAZOPS_FORMATTED_ADDRESS']/V/ADDLINE")
                    ' Each address line is put after a line break and a tab, so the text starts
                    ' with an empty line.
                    txtMatch.Text = txtMatch.Text & Chr(13) & Chr(10) & Chr(9) & oitem.InnerText
                Next
                txtMatch.SelectionLength = 0
                'set up the buttons
                If (mSelectCriteria <> "") Or (mSingleSelect <> "") Then
                    btPrevious.Enabled = True
                Else
                    btPrevious.Enabled = False
                End If
                btSelect.Enabled = False
                butOK.Enabled = True
                butOK.Focus()
            Else
                'bring up the pick list
                'need to ensure that the cache id is present
                If mDom.SelectSingleNode("//CACHE_ID") Is Nothing Then
                    mQueryReference = ""
                Else
                    ' The cache id has to be read before SelectiveAddHash below, because
                    ' mQueryReference is part of the key this pick list is stored under.
                    mQueryReference = mDom.SelectSingleNode("//CACHE_ID").InnerText
                End If
                SelectiveAddHash()
                grpMatch.Visible = False
                txtMatch.Text = ""
                lstPickList.Items.Clear()
                lstPickList.Visible = True
                lEntry = 0
                For Each oitem In mDom.SelectNodes("//PICK_LIST_ENTRY")
                    ' Under Option Strict Off the FINAL text is converted to Boolean. It must read
                    ' as "True"/"False" or a number, or the conversion throws.
                    If oitem.SelectSingleNode("FINAL").InnerText Then
                        ' Image 1 marks a final entry that resolves to an address, and image 0
                        ' marks one that drills down further.
                        olv = New System.Windows.Forms.ListViewItem(FormatScore(oitem.SelectSingleNode("SCORE").InnerText), 1)
                        olv.SubItems.Add(oitem.SelectSingleNode("DESCRIPTION").InnerText)
                        olv.Tag = oitem.Attributes.GetNamedItem("id").InnerText & "DD"
                        lstPickList.Items.Add(olv)
                    Else
                        olv = New System.Windows.Forms.ListViewItem(FormatScore(oitem.SelectSingleNode("SCORE").InnerText), 0)
                        olv.SubItems.Add(oitem.SelectSingleNode("DESCRIPTION").InnerText)
                        olv.Tag = oitem.Attributes.GetNamedItem("id").InnerText & "DD"
                        lstPickList.Items.Add(olv)
                    End If
                    lEntry = lEntry + 1
                Next
                If lstPickList.Items.Count > 0 Then
                    ' Selecting the first row lets Select be enabled and lets Enter or activation
                    ' drill in without a click.
                    lstPickList.Items(0).Selected = True
                End If
                butOK.Enabled = False
                btSelect.Enabled = lstPickList.SelectedItems.Count > 0
                ' On a pick list only criteria can be removed. At the root list Previous stays
                ' disabled.
                If mSelectCriteria <> "" Then
                    btPrevious.Enabled = True
                Else
                    btPrevious.Enabled = False
                End If
                lstPickList.Focus()
            End If
        Else
            grpMatch.Visible = False
            txtMatch.Text = ""
            lstPickList.Items.Clear()
            lstPickList.Visible = True
            btPrevious.Enabled = False
            btSelect.Enabled = False
            butOK.Enabled = False
        End If
    End Sub

    Private Sub btPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btPrevious.Click
        'revert back to the previous stage of the search if possible. If the
        'current view is that of a matched address then just
        'backup to the pick list level. If the pick list level is being 
        'displayed then remove the last pick list criteria from the
        'current pick list query and attempt to restore the previous state.
        'If all else fails return to the root state of the search.

        Dim doc As XmlDocument

        Try
            ' A single select is only set from a final pick item, so clearing it goes back to the
            ' pick list that led to the matched address.
            If mSingleSelect <> "" Then
                mSingleSelect = ""
                DoDrillDown()
            Else
                doc = New XmlDocument
                doc.PreserveWhitespace = True
                ' This throws if mSelectCriteria is empty. Previous is only enabled when a
                ' criteria or a single select is set, and the exception is caught below.
                doc.LoadXml(mSelectCriteria)
                ' The last child is the most recently added CRITERIA element, because the criteria
                ' XML is only ever built by btSelect_Click with no whitespace between elements.
                doc.DocumentElement.RemoveChild(doc.DocumentElement.ChildNodes.Item(doc.DocumentElement.ChildNodes.Count - 1))
                ' An empty criteria list must become "" rather than an empty PICKLIST_CRITERIA
                ' element, so the key matches the root query and btSelect_Click starts a fresh
                ' document.
                If doc.DocumentElement.ChildNodes.Count = 0 Then
                    mSelectCriteria = ""
                Else
                    mSelectCriteria = doc.OuterXml
                End If
                DoDrillDown()
            End If
        Catch ex As Exception
            HandleUIError(ex)
        End Try
    End Sub

    'Does a drill down request based on the current search criteria
    'The results of these queries are cached so re-tracking through queries can be handled
    'locally.
    Private Sub DoDrillDown()
        Dim matchresult As GazDialogResult
        Dim fproc As frmProcessing
        ' A cached result for the same query state is redrawn locally, with no round trip to the
        ' service.
        If mHashQueries.Contains(GetHashKey()) Then
            'do a local lookup
            mDom = mHashQueries.Item(GetHashKey())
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

            fproc = New frmProcessing
            fproc.WorkToDo = oQuery
            'and show the results
            Call fproc.ShowDialog(Me)
            matchresult = fproc.OperationResult

            fproc.Dispose()
            fproc = Nothing

            ' On cancel mDom is cleared, so the view ends empty. The criteria fields already hold
            ' the new values, which the last result does not match.
            If matchresult.ResultCode = GazDialogResult.OpResult.eCancelled Then
                mDom = Nothing
                ConfigureViewBasedOnResult()
            ElseIf matchresult.ResultCode = GazDialogResult.OpResult.eRawXML Then
                mDom = matchresult.ResultXML
                ConfigureViewBasedOnResult()
            ElseIf matchresult.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
                HandleUIError(matchresult.ErrorMessage, matchresult.ErrorStack)
                mDom = Nothing
                ConfigureViewBasedOnResult()
            ElseIf matchresult.ResultCode = GazDialogResult.OpResult.eConnectionError Then
                HandleConnectionError()
                mDom = Nothing
                ConfigureViewBasedOnResult()
            End If
        End If
    End Sub

    'Drills down on the selected pick list item.
    Private Sub btSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelect.Click
        'if the selected pick item is final then resolve it to a single
        'address. Otherwise add its criteria to the current pick list
        'query and drill down a level.

        Dim itemdom As XmlNode
        Dim criteriadom As XmlDocument
        Dim newnode As XmlNode

        Dim sID As String

        Try
            If lstPickList.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            'get the current pick item that has been selected
            sID = CType(lstPickList.SelectedItems(0).Tag, String).Substring(0, Len(CType(lstPickList.SelectedItems(0).Tag, String)) - 2)
            itemdom = mDom.SelectSingleNode("//PICK_LIST_ENTRY[@id='" & sID & "']")
            If itemdom.SelectSingleNode("FINAL").InnerText Then
                mSingleSelect = itemdom.SelectSingleNode("IDENTITY").InnerText
                DoDrillDown()
            Else
                'create a new node based on this DOM and add to the current set of criteria
                criteriadom = New XmlDocument
                ' Keeping whitespace keeps OuterXml stable. The criteria string goes into the
                ' cache key word for word, so stepping back has to rebuild the exact string an
                ' earlier level was cached under.
                criteriadom.PreserveWhitespace = True
                If mSelectCriteria <> "" Then
                    criteriadom.LoadXml(mSelectCriteria)
                Else
                    criteriadom.LoadXml("<PICKLIST_CRITERIA></PICKLIST_CRITERIA>")
                End If
                newnode = criteriadom.CreateElement("CRITERIA")
                newnode.AppendChild(criteriadom.CreateElement("FIELD"))
                newnode.AppendChild(criteriadom.CreateElement("VALUE"))
                newnode.SelectSingleNode("FIELD").InnerText = itemdom.SelectSingleNode("CRITERIA_FIELD").InnerText
                newnode.SelectSingleNode("VALUE").InnerText = itemdom.SelectSingleNode("IDENTITY").InnerText
                criteriadom.DocumentElement.AppendChild(newnode)
                mSelectCriteria = criteriadom.OuterXml
                DoDrillDown()
            End If
        Catch ex As Exception
            HandleUIError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hashtable.Add throws on a duplicate key, so the Contains check lets a result come back from
    ''' the cache and be redrawn without failing here. Entries are never replaced.
    ''' </summary>
    Private Sub SelectiveAddHash()
        If Not mHashQueries.Contains(GetHashKey()) Then
            mHashQueries.Add(GetHashKey(), mDom)
        End If
    End Sub

    Private Sub HandleConnectionError()
        MessageBox.Show(Me, "Connection Error. Please check the gazetteer configuration " & vbNewLine & "and intranet/internet connectivity.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    End Sub

End Class
