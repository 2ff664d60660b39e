' Runs a GazWorker on a background thread while showing a modal wait dialog, then closes with the
' worker's GazDialogResult available through OperationResult. The worker reports back through its
' OperationFinished event, which is marshalled onto the UI thread before the result is stored.
' Cancel aborts the thread and records an eCancelled result instead. The dialog never closes on
' success until more than a second has passed since the work started.
Option Strict Off
Option Explicit On 

Imports ZALLETIA.GazOps.Framework.GazopsCore
Imports System.Threading

Partial Friend Class frmProcessing
	Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()

		' Work starts on activation rather than here, so WorkToDo has already been assigned when
		' the thread is created.
		AddHandler Me.Activated, AddressOf frmProcessing_Activated
	End Sub

    Private mTheWork As GazWorker
    Private mResult As GazDialogResult
    Private oThread As System.Threading.Thread
    Private mError As Exception
    ''' <summary>
    ''' Activated fires every time the form regains focus, so this flag limits the work to a single
    ''' start.
    ''' </summary>
    Private mbDoWork As Boolean = False
    Private bShowPlacePicker As Boolean = False
    Private bShowStreetPicker As Boolean = False
    Private sCaption As String = ""
    Private mErrSink As ExternalErrorConnect
    Private mHelp As ShowHelp
    ''' <summary>
    ''' Becomes True once a result is stored; the timer handler closes the form only after that.
    ''' </summary>
    Private bCanClose As Boolean = False
    Private sStartTime As Date
    ''' <summary>
    ''' After a cancel, a late worker result is ignored so that it cannot replace eCancelled.
    ''' </summary>
    Private mbCancelling As Boolean = False
    Friend Delegate Sub OperationFinishedDelegate(ByVal result As GazDialogResult)

    Friend Property WorkToDo() As GazWorker
        Get
            Return mTheWork
        End Get
        Set(ByVal Value As GazWorker)
            mTheWork = Value
        End Set
    End Property

    Friend ReadOnly Property OperationResult() As GazDialogResult
        Get
            Return mResult
        End Get
    End Property

    Friend Sub SetLaunchPlaceNamePicker(ByVal theCaption As String, ByVal oHelp As ShowHelp, ByVal oError As ExternalErrorConnect)
        sCaption = theCaption
        mHelp = oHelp
        mErrSink = oError
        bShowPlacePicker = True
    End Sub

    Friend Sub SetLaunchStreetPicker(ByVal theCaption As String, ByVal oHelp As ShowHelp, ByVal oError As ExternalErrorConnect)
        sCaption = theCaption
        mHelp = oHelp
        mErrSink = oError
        bShowStreetPicker = True
    End Sub


    Private Sub OperationFinished(ByVal result As GazDialogResult)
        Try
            If mbCancelling = True Then Exit Sub
            ' The event arrives on the worker thread. Invoke re-enters this method on the UI
            ' thread with the same result and blocks the worker until it returns.
            If Me.InvokeRequired = True Then
                Dim args(0) As Object
                args(0) = result
                Me.Invoke(New OperationFinishedDelegate(AddressOf OperationFinished), args)
                Exit Sub
            End If
            mResult = result
            bCanClose = True
            ' Called directly to try an immediate close; the one-second rule still applies.
            tmrFinished_Elapsed(Nothing, Nothing)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts the work once, on a thread that Cancel can abort; the result comes back through
    ''' OperationFinished.
    ''' </summary>
    Private Sub frmProcessing_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        If mbDoWork = True Then Exit Sub
        mbDoWork = True
        sStartTime = Now
        AddHandler mTheWork.OperationFinished, AddressOf OperationFinished
        oThread = New Thread(AddressOf mTheWork.PerformOperation)
        ' As a background thread it does not keep the process alive after the UI exits.
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Try
            mbCancelling = True
            If Not oThread Is Nothing Then oThread.Abort()
            oThread = Nothing
        Catch ex As Exception
        Finally
            ' Runs even if Abort throws, so the caller always gets eCancelled after a cancel.
            mResult = New GazDialogResult(GazDialogResult.OpResult.eCancelled)

            ' Stopping the timer prevents a later tick from closing again with DialogResult OK.
            tmrFinished.Stop()
            Me.Close()
        End Try
    End Sub

    Private Sub tmrFinished_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrFinished.Elapsed
        Try
            If bCanClose = True Then
                Dim oTimeSpan As TimeSpan = Now.Subtract(sStartTime)
                ' Example: a result stored 400 ms after the start leaves the form open, and a tick
                ' at 1200 ms then closes it; anything under a second waits for a later timer tick.
                If oTimeSpan.TotalMilliseconds > 1000 Then
                    tmrFinished.Stop()
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
