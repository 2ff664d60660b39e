' Shows a postcode entry dialog and runs the lookup through a GazWorker hosted in a modal
' frmProcessing wait dialog, then reads the returned XML. When OPERATION_RESULT is "success", the
' form stores a GazDialogResult for MatchResult, sets DialogResult to OK and closes. Any other
' outcome shows a message box and leaves the form open, so the user can edit the postcode and try
' again. The caller supplies the gazetteer client, optional envelope, help connector and error
' connector, which are read when a lookup runs.
Imports ZALLETIA.GazOps.Framework.GazopsCore
Imports System.Threading
Imports System.Xml

Partial Friend Class frmPostcode
	Inherits System.Windows.Forms.Form

	Private oThread As System.Threading.Thread
	Private oQuery As GazWorker
	''' <summary>
	''' Set only on a successful match, so MatchResult stays Nothing after a cancelled or failed
	''' lookup.
	''' </summary>
	Private oResult As GazDialogResult
    ''' <summary>
    ''' Optional search bounds handed to each new worker; Nothing is passed through when no envelope
    ''' has been set.
    ''' </summary>
    Private mEnvelope As GazopsEnvelope
    Private oGaz As GazopsClient
    Private mHelp As ShowHelp
    ''' <summary>
    ''' When Nothing, errors are shown in a local message box instead of being raised to the host.
    ''' </summary>
    Private mError As ExternalErrorConnect

	Public Sub New()
		MyBase.New()
        
		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

    Public WriteOnly Property ErrorConnector() As ExternalErrorConnect
        Set(ByVal Value As ExternalErrorConnect)
            mError = Value
        End Set
    End Property


    Public WriteOnly Property HelpConnector() As ShowHelp
        Set(ByVal Value As ShowHelp)
            mHelp = Value
            ' The Help button is visible only while a connector is present, so clicks never reach
            ' a missing connector.
            If mHelp Is Nothing Then
                btHelp.Visible = False
            Else
                btHelp.Visible = True
            End If

        End Set
    End Property

    ''' <summary>
    ''' Replaces any earlier envelope with a new one built from the four coordinates; note the
    ''' parameter order minX, minY, maxX, maxY.
    ''' </summary>
    Public Sub SetBoundingEnvelope(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
        mEnvelope = New GazopsEnvelope()
        mEnvelope.MinX = minX
        mEnvelope.MaxX = maxX
        mEnvelope.MinY = minY
        mEnvelope.MaxY = maxY
    End Sub

    Public Sub SetBoundingEnvelope(ByVal gazenv As GazopsEnvelope)
        mEnvelope = gazenv
    End Sub

    Public Sub ClearBoundingEnvelope()
        ' The next lookup is then sent without bounds.
        mEnvelope = Nothing
    End Sub

    Public Property FormCaption() As System.String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As System.String)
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
            Return oResult
        End Get
    End Property

    Private Sub butOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butOK.Click
        Try
            ' Exceptions from the lookup are reported through HandleUIError instead of leaving the
            ' click handler.
            DoPostcodeLookup(Me.txtPostcode.Text)

        Catch ex As Exception
            Call HandleUIError(ex)
        End Try
    End Sub

    Private Sub HandleThreadResult(ByVal resultXML As XmlDocument)
        ' Exact, case-sensitive comparison on the first OPERATION_RESULT node anywhere in the
        ' document. DialogResult is set before Close so the code that opened this dialog sees OK.
        If resultXML.SelectSingleNode("//OPERATION_RESULT").InnerText = "success" Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            oResult = New GazDialogResult(resultXML.DocumentElement, GazWorker.optypes.ePostcode)
            Me.Close()
        Else
            'no matches.

            Dim sReason As String = resultXML.SelectSingleNode("//OPERATION_RESULT").InnerText
            ' Known failure reasons map to fixed texts, and "Custom Message" shows the
            ' CUSTOM_MESSAGE node's text. Every other reason, including unrecognised ones, is
            ' reported as "No Match Found".
            If sReason = "Invalid Security Token" Then
                MessageBox.Show(Me, "Invalid Security Criteria. Please check configuration.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ElseIf sReason = "Not Subscribed" Then
                MessageBox.Show(Me, "Not subscribed to this service/dataset.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf sReason = "Custom Message" Then
                MessageBox.Show(Me, resultXML.SelectSingleNode("//CUSTOM_MESSAGE").InnerText, Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf sReason = "Insufficient Clicks" Then
                MessageBox.Show(Me, "Insufficient clicks remaining to use this service.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf sReason = "Unsupported Operation" Then
                MessageBox.Show(Me, "Driver does not support this operation.", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, "No Match Found", Me.FormCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' Dropping the worker lets the next OK click start a fresh lookup.
            oQuery = Nothing
            oThread = Nothing
        End If
    End Sub
    ''' <summary>
    ''' ShowDialog blocks until the wait dialog closes itself, so OperationResult is read only after
    ''' the work has finished or been cancelled, and before the dialog is disposed.
    ''' </summary>
    Private Sub DoPostcodeLookup(ByVal matchIdentity As String)
        oQuery = New GazWorker()
        oQuery.mGaz = oGaz
        oQuery.oEnvelope = mEnvelope
        oQuery.msSingleAddressSelect = matchIdentity
        oQuery.OpWork = GazWorker.optypes.ePostcode
        Dim oFrmWait As New frmProcessing()
        oFrmWait.WorkToDo = oQuery

        oFrmWait.ShowDialog(Me)

        Dim result As GazDialogResult = oFrmWait.OperationResult
        oFrmWait.Dispose()
        oFrmWait = Nothing

        ' A cancel does nothing and leaves this form open. Only these four result codes are
        ' handled; any other code is ignored.
        If result.ResultCode = GazDialogResult.OpResult.eCancelled Then
            'do nothing
        ElseIf result.ResultCode = GazDialogResult.OpResult.eRawXML Then
            HandleThreadResult(result.ResultXML)
        ElseIf result.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            Me.HandleUIError(result.ErrorMessage, result.ErrorStack)
        ElseIf result.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            Me.HandleConnectionError()
        End If
    End Sub

    ''' <summary>
    ''' Sends the error to the external connector when one is set and shows the stack trace
    ''' otherwise. Exceptions raised while reporting are swallowed so error handling cannot throw
    ''' again.
    ''' </summary>
    Private Sub HandleUIError(ByVal ex As Exception)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ex.StackTrace, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                mError.RaiseShowErrorMessaged(ex.Message, ex.StackTrace)
            End If
        Catch exm As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Overload for errors the worker returns as message and stack strings rather than as an
    ''' exception.
    ''' </summary>
    Private Sub HandleUIError(ByVal errNessage As String, ByVal ErrStack As String)
        Try
            If mError Is Nothing Then
                MessageBox.Show(Me, "Unnexpected Error: " & ErrStack, "Address Pick List Dialog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                mError.RaiseShowErrorMessaged(errNessage, ErrStack)
            End If
        Catch exm As Exception

        End Try
    End Sub

    Private Sub txtPostcode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPostcode.TextChanged
        Try
            ' OK is enabled only when the text has a non-space character; for example, "   "
            ' disables it.
            If Trim(Me.txtPostcode.Text) <> "" Then
                Me.butOK.Enabled = True
            Else
                Me.butOK.Enabled = False
            End If
        Catch ex As Exception
            Call HandleUIError(ex)

        End Try
    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        If Not (mHelp Is Nothing) Then mHelp.RaiseShowHelpRequested(ShowHelp.HelpStyle.ePostcodeLookup)
    End Sub

    Private Sub HandleConnectionError()
        ' The title is the form's current caption followed by " Error".
        MessageBox.Show(Me, "Connection Error. Please check the gazetteer configuration " & vbCrLf & " and intranet/internet connectivity.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub
End Class
