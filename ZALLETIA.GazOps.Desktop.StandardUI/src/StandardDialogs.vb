' Wraps the gazetteer forms (postcode, street, place, address, gazetteer manager and
' configuration) behind calls that each set up a form with the shared help and error connectors,
' show it modally (over the owner window when one is given), turn its outcome into a
' GazDialogResult or XmlDocument, and dispose it. The Lookup methods first run a GazWorker search
' inside a frmProcessing dialog. They then read the OPERATION_RESULT text in the returned XML, and
' either open a picker form on the matches or map the failure text to a result code. Shared
' factory methods build a GazopsClient from saved config XML or from a driver assembly, each time
' with a new DesktopCacheEngine, which holds one DataSet in memory. The application name and
' storage folder given to the constructor reach only the manager and configure dialogs.
Option Strict Off
Option Explicit On 
Imports System.Xml
Imports System.Data
Imports ZALLETIA.GazOps.Framework.GazopsCore

Public Class StandardDialogs
    ''' <summary>
    ''' Help connector handed unchanged to every form this class opens; it is never checked for
    ''' Nothing here.
    ''' </summary>
    Dim mHelp As ShowHelp
    Dim msUsingAppName As String
    Dim msUsingAppFolderStorageName As String
    ''' <summary>
    ''' Error sink handed to every form alongside mHelp, so form errors are reported through the
    ''' caller's connector.
    ''' </summary>
    Dim mErrSink As ExternalErrorConnect
    ''' <summary>
    ''' Blank names fall back to defaults so the manager and configure forms always receive a
    ''' non-empty name and folder; VB Trim returns "" for Nothing, so a Nothing argument gets the
    ''' default too, e.g. "  " becomes "GazopsUnset".
    ''' </summary>
    Public Sub New(ByVal sUsingAppName As String, ByVal sUsingAppFolderStorageName As String, ByVal oHelp As ShowHelp, ByVal oErrorSink As ExternalErrorConnect)
        MyBase.New()
        mHelp = oHelp
        mErrSink = oErrorSink
        msUsingAppName = sUsingAppName
        msUsingAppFolderStorageName = sUsingAppFolderStorageName
        If Trim(msUsingAppName) = "" Then msUsingAppName = "Gazops Application"
        If Trim(msUsingAppFolderStorageName) = "" Then msUsingAppFolderStorageName = "GazopsUnset"
    End Sub

    ''' <summary>
    ''' Only a DialogResult of OK returns the form's MatchResult; Cancel, closing the window or any
    ''' other result yields a new eCancelled result, so callers never see a partial match.
    ''' </summary>
    Public Function ShowPostcodeDialog(ByVal oGaz As GazopsClient, ByVal sDialogCaption As String, ByVal oEnvelope As GazopsEnvelope, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim dres As System.Windows.Forms.DialogResult
        Dim frmPC As New frmPostcode
        frmPC.FormCaption = sDialogCaption
        frmPC.ConfiguredGazetteer = oGaz
        frmPC.HelpConnector = mHelp
        frmPC.ErrorConnector = mErrSink
        frmPC.SetBoundingEnvelope(oEnvelope)
        ' With an owner the dialog is modal over that window; without one ShowDialog picks the
        ' active window itself.
        If ownerhwnd Is Nothing = False Then
            dres = frmPC.ShowDialog(ownerhwnd)
        Else
            dres = frmPC.ShowDialog()
        End If
        If dres = Windows.Forms.DialogResult.OK Then
            ShowPostcodeDialog = frmPC.MatchResult
        Else
            ShowPostcodeDialog = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
        End If
        ' MatchResult has already been read into the return value, so disposing the form here does
        ' not lose the answer.
        frmPC.Dispose()
        frmPC = Nothing
        ' Lets the message loop process pending messages, such as repainting the area the closed
        ' dialog covered, before control returns to the caller.
        Windows.Forms.Application.DoEvents()
    End Function
    ''' <summary>
    ''' Uses the same form class as ShowStreetDialog but in FindPlaceName mode, and passes the town
    ''' size limits to the form as MaxTownSize and MinTownSize; the OK/cancel mapping is the same as
    ''' in ShowPostcodeDialog.
    ''' </summary>
    Public Function ShowPlaceDialog(ByVal oGaz As GazopsClient, ByVal sDialogCaption As String, ByVal oEnvelope As GazopsEnvelope, ByVal lMaxSize As Integer, ByVal lMinSize As Integer, ByVal lMaxNumRecords As Integer, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim dres As Windows.Forms.DialogResult
        Dim frmFind As New frmFindStreetOrPlace
        frmFind.HelpConnector = mHelp
        frmFind.FormCaption = sDialogCaption
        frmFind.ErrorConnector = mErrSink
        frmFind.MaxTownSize = lMaxSize
        frmFind.MinTownSize = lMinSize
        frmFind.FormMode = frmFindStreetOrPlace.GazopsFormFindStreetMode.FindPlaceName
        frmFind.ConfiguredGazetteer = oGaz
        frmFind.SetBoundingEnvelope(oEnvelope)
        If ownerhwnd Is Nothing = False Then
            dres = frmFind.ShowDialog(ownerhwnd)
        Else
            dres = frmFind.ShowDialog()
        End If
        If dres = Windows.Forms.DialogResult.OK Then
            ShowPlaceDialog = frmFind.MatchResult
        Else
            ShowPlaceDialog = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
        End If
        frmFind.Dispose()
        frmFind = Nothing
        Windows.Forms.Application.DoEvents()
    End Function
    ''' <summary>
    ''' FindStreet mode of frmFindStreetOrPlace, with no town size limits; OK returns the form's
    ''' MatchResult and every other outcome returns eCancelled.
    ''' </summary>
    Public Function ShowStreetDialog(ByVal oGaz As GazopsClient, ByVal sDialogCaption As String, ByVal oEnvelope As GazopsEnvelope, ByVal lMaxNumRecords As Integer, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim dres As System.Windows.Forms.DialogResult
        Dim frmStreet As New frmFindStreetOrPlace
        frmStreet.FormCaption = sDialogCaption
        frmStreet.ConfiguredGazetteer = oGaz
        frmStreet.HelpConnector = mHelp
        frmStreet.ErrorConnector = mErrSink
        frmStreet.FormMode = frmFindStreetOrPlace.GazopsFormFindStreetMode.FindStreet
        frmStreet.SetBoundingEnvelope(oEnvelope)
        If ownerhwnd Is Nothing = False Then
            dres = frmStreet.ShowDialog(ownerhwnd)
        Else
            dres = frmStreet.ShowDialog()
        End If
        If dres = Windows.Forms.DialogResult.OK Then
            ShowStreetDialog = frmStreet.MatchResult
        Else
            ShowStreetDialog = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
        End If
        frmStreet.Dispose()
        frmStreet = Nothing
        Windows.Forms.Application.DoEvents()
    End Function
    ''' <summary>
    ''' Same show-and-map pattern as the other Show methods, using frmAddress; the envelope is
    ''' passed through SetBoundingEnvelope before the form is shown.
    ''' </summary>
    Public Function ShowAddressDialog(ByVal oGaz As GazopsClient, ByVal sDialogCaption As String, ByVal oEnvelope As GazopsEnvelope, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim dRes As System.Windows.Forms.DialogResult
        Dim frmFind As New frmAddress
        frmFind.FormCaption = sDialogCaption
        frmFind.ConfiguredGazetteer = oGaz
        frmFind.HelpConnector = mHelp
        frmFind.ErrorConnector = mErrSink
        frmFind.SetBoundingEnvelope(oEnvelope)
        If ownerhwnd Is Nothing = False Then
            dRes = frmFind.ShowDialog(ownerhwnd)
        Else
            dRes = frmFind.ShowDialog()
        End If
        If dRes = Windows.Forms.DialogResult.OK Then
            ShowAddressDialog = frmFind.MatchResult
        Else
            ShowAddressDialog = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
        End If
        frmFind.Dispose()
        frmFind = Nothing
        Windows.Forms.Application.DoEvents()
    End Function
    ''' <summary>
    ''' Non-interactive postcode lookup: the search text goes in msSingleAddressSelect, and
    ''' frmProcessing runs the worker while it is shown. The outcome comes from
    ''' frmProc.OperationResult, not from the DialogResult, which is not consulted. No picker
    ''' follows; a successful XML reply is turned straight into the returned result.
    ''' </summary>
    Public Function LookupPostcode(ByVal searchText As String, ByVal oGaz As GazopsClient, ByVal oEnvelope As GazopsEnvelope, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim gazWork As New GazWorker
        Dim frmProc As New frmProcessing
        gazWork.msSingleAddressSelect = searchText
        gazWork.mGaz = oGaz
        gazWork.OpWork = GazWorker.optypes.ePostcode
        gazWork.oEnvelope = oEnvelope
        frmProc.WorkToDo = gazWork
        Dim dres As System.Windows.Forms.DialogResult
        If ownerhwnd Is Nothing = False Then
            dres = frmProc.ShowDialog(ownerhwnd)
        Else
            dres = frmProc.ShowDialog()
        End If
        Dim OpRes As GazDialogResult
        OpRes = frmProc.OperationResult
        ' Cancelled, error and connection-error results carry no usable XML, so they are returned
        ' as produced by the processing form; every other code must carry a ResultXML with an
        ' OPERATION_RESULT element somewhere in it.
        If OpRes.ResultCode = GazDialogResult.OpResult.eCancelled Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            GoTo endHere
        Else
            With OpRes.ResultXML
                ' For postcodes the success word is "success", and the result is rebuilt from the
                ' document element with the ePostcode operation type so GazDialogResult can
                ' interpret the matched data.
                If .SelectSingleNode("//OPERATION_RESULT").InnerText = "success" Then
                    OpRes = New GazDialogResult(OpRes.ResultXML.DocumentElement, GazWorker.optypes.ePostcode)
                Else
                    ' Maps known service failure texts to result codes; the comparison is exact
                    ' and case-sensitive, so any unlisted or differently spelled text, e.g.
                    ' "invalid security token", ends as eNoMatchFound.
                    Select Case .SelectSingleNode("//OPERATION_RESULT").InnerText
                        Case "Invalid Security Token"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInvalidSecurityToken)
                        Case "Custom Message"
                            ' For "Custom Message" the displayable text is taken from the
                            ' CUSTOM_MESSAGE element, which must then exist in the reply.
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eCustomMessage, .SelectSingleNode("//CUSTOM_MESSAGE").InnerText)
                        Case "Not Subscribed"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNotSubscribed)
                        Case "Insufficient Clicks"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInsufficientClicks)
                        Case "Unsupported Operation"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eUnsupported)
                        Case Else
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNoMatchFound)
                    End Select
                End If
            End With
        End If
' Every path, including the early GoTo exits, passes through here, so the processing form is
' disposed exactly once whatever the outcome.
endHere:
        frmProc.Dispose()
        frmProc = Nothing
        LookupPostcode = OpRes
    End Function
    ''' <summary>
    ''' Free-text street search: the query, fuzzy flag and record limit go to the worker, and
    ''' frmProcessing runs it. A "matches" reply opens frmSimplePicker in FindStreet mode so the
    ''' user can choose one street; other replies map to failure codes as in LookupPostcode.
    ''' </summary>
    Public Function LookupStreet(ByVal sCaption As String, ByVal searchText As String, ByVal bFuzzy As Boolean, ByVal oGaz As GazopsClient, ByVal oEnvelope As GazopsEnvelope, ByVal lMaxNumRecords As Integer, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim gazWork As New GazWorker
        Dim frmProc As New frmProcessing
        gazWork.msAddressQueryString = searchText
        gazWork.mGaz = oGaz
        gazWork.OpWork = GazWorker.optypes.eStreet
        gazWork.mbfuzzy = bFuzzy
        gazWork.mlMaxReturnRecords = lMaxNumRecords
        gazWork.oEnvelope = oEnvelope
        frmProc.WorkToDo = gazWork
        Dim dres As System.Windows.Forms.DialogResult
        If ownerhwnd Is Nothing = False Then
            dres = frmProc.ShowDialog(ownerhwnd)
        Else
            dres = frmProc.ShowDialog()
        End If
        Dim OpRes As GazDialogResult
        ' The result is captured before the processing form is disposed on the next lines, so the
        ' picker shown later is not owned alongside a live processing form.
        OpRes = frmProc.OperationResult
        frmProc.Dispose()
        frmProc = Nothing
        If OpRes.ResultCode = GazDialogResult.OpResult.eCancelled Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            GoTo endHere
        Else
            With OpRes.ResultXML
                ' Street and place searches report found sets with "matches", not the "success"
                ' used by the postcode and address lookups.
                If .SelectSingleNode("//OPERATION_RESULT").InnerText = "matches" Then
                    Dim frm As New frmSimplePicker
                    frm.FormMode() = frmSimplePicker.GazopsFormFindStreetMode.FindStreet
                    frm.ConfiguredGazetteer = oGaz
                    frm.FormCaption = sCaption
                    frm.ErrorConnector = mErrSink
                    frm.HelpConnector = mHelp
                    ' The picker is loaded with the found set before ShowDialog, so it opens
                    ' already listing the matches.
                    frm.DoNextGazStep(OpRes.ResultXML) 'first time calls show found set
                    Dim Tres As System.Windows.Forms.DialogResult
                    If ownerhwnd Is Nothing = False Then
                        Tres = frm.ShowDialog(ownerhwnd)
                    Else
                        Tres = frm.ShowDialog()
                    End If
                    ' Unlike the Show methods, only an explicit Cancel becomes eCancelled; OK or
                    ' any other DialogResult returns the picker's MatchResult.
                    If Tres = Windows.Forms.DialogResult.Cancel Then
                        OpRes = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
                    Else
                        OpRes = frm.MatchResult
                    End If
                    frm.Dispose()
                    frm = Nothing
                Else
                    Select Case .SelectSingleNode("//OPERATION_RESULT").InnerText
                        Case "Invalid Security Token"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInvalidSecurityToken)
                        Case "Not Subscribed"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNotSubscribed)
                        Case "Custom Message"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eCustomMessage, .SelectSingleNode("//CUSTOM_MESSAGE").InnerText)
                        Case "Insufficient Clicks"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInsufficientClicks)
                        Case "Unsupported Operation"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eUnsupported)
                        Case Else
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNoMatchFound)
                    End Select
                End If
            End With
        End If
endHere:
        LookupStreet = OpRes
    End Function
    ''' <summary>
    ''' Same flow as LookupStreet with town size limits added and FindPlaceName mode on the picker.
    ''' frmProcessing additionally receives the caption and both connectors through
    ''' SetLaunchPlaceNamePicker, which the other lookups do not call.
    ''' </summary>
    Public Function LookupPlace(ByVal sCaption As String, ByVal searchText As String, ByVal bFuzzy As Boolean, ByVal oGaz As GazopsClient, ByVal oEnvelope As GazopsEnvelope, ByVal lMaxSize As Integer, ByVal lMinSize As Integer, ByVal lMaxNumRecords As Integer, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim gazWork As New GazWorker
        Dim frmProc As New frmProcessing
        gazWork.msAddressQueryString = searchText
        gazWork.mGaz = oGaz
        gazWork.mlMaxReturnRecords = lMaxNumRecords
        gazWork.mlTownMaxSize = lMaxSize
        gazWork.mlTownMinSize = lMinSize
        gazWork.OpWork = GazWorker.optypes.ePlace
        gazWork.mbfuzzy = bFuzzy
        gazWork.oEnvelope = oEnvelope
        ' Set before WorkToDo, so the processing form already holds the caption and connectors
        ' when it starts the work on ShowDialog.
        frmProc.SetLaunchPlaceNamePicker(sCaption, mHelp, mErrSink)
        frmProc.WorkToDo = gazWork
        Dim dRes As System.Windows.Forms.DialogResult
        If ownerhwnd Is Nothing = False Then
            dRes = frmProc.ShowDialog(ownerhwnd)
        Else
            dRes = frmProc.ShowDialog()
        End If
        Dim OpRes As GazDialogResult
        OpRes = frmProc.OperationResult
        frmProc.Dispose()
        frmProc = Nothing
        If OpRes.ResultCode = GazDialogResult.OpResult.eCancelled Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            GoTo endHere
        Else
            With OpRes.ResultXML
                ' A "matches" reply opens the picker seeded with the found places; other texts
                ' fall through to the same failure mapping as the street lookup.
                If .SelectSingleNode("//OPERATION_RESULT").InnerText = "matches" Then
                    Dim frm As New frmSimplePicker
                    frm.FormMode() = frmSimplePicker.GazopsFormFindStreetMode.FindPlaceName
                    frm.ConfiguredGazetteer = oGaz
                    frm.FormCaption = sCaption
                    frm.ErrorConnector = mErrSink
                    frm.HelpConnector = mHelp
                    frm.DoNextGazStep(OpRes.ResultXML) 'first time calls show matchset
                    Dim Tres As System.Windows.Forms.DialogResult
                    If ownerhwnd Is Nothing = False Then
                        Tres = frm.ShowDialog(ownerhwnd)
                    Else
                        Tres = frm.ShowDialog()
                    End If
                    ' Only Cancel maps to eCancelled; any other close returns the picker's
                    ' MatchResult, as in LookupStreet.
                    If Tres = Windows.Forms.DialogResult.Cancel Then
                        OpRes = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
                    Else
                        OpRes = frm.MatchResult
                    End If
                    frm.Dispose()
                    frm = Nothing
                Else
                    Select Case .SelectSingleNode("//OPERATION_RESULT").InnerText
                        Case "Invalid Security Token"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInvalidSecurityToken)
                        Case "Not Subscribed"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNotSubscribed)
                        Case "Custom Message"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eCustomMessage, .SelectSingleNode("//CUSTOM_MESSAGE").InnerText)
                        Case "Insufficient Clicks"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInsufficientClicks)
                        Case "Unsupported Operation"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eUnsupported)
                        Case Else
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNoMatchFound)
                    End Select
                End If
            End With
        End If
endHere:
        LookupPlace = OpRes
    End Function
    ''' <summary>
    ''' Address search using the eDrill worker operation, with no record or town size limits. On
    ''' "success" it opens frmSimpleAddress, bound to the original text, fuzzy flag and reply XML,
    ''' so the user refines the result there.
    ''' </summary>
    Public Function LookupAddress(ByVal sCaption As String, ByVal searchText As String, ByVal bFuzzy As Boolean, ByVal oGaz As GazopsClient, ByVal oEnvelope As GazopsEnvelope, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As GazDialogResult
        Dim gazWork As New GazWorker
        Dim frmProc As New frmProcessing
        gazWork.msAddressQueryString = searchText
        gazWork.mGaz = oGaz
        gazWork.OpWork = GazWorker.optypes.eDrill
        gazWork.mbfuzzy = bFuzzy
        gazWork.oEnvelope = oEnvelope
        frmProc.WorkToDo = gazWork
        Dim dres As System.Windows.Forms.DialogResult
        If ownerhwnd Is Nothing = False Then
            dres = frmProc.ShowDialog(ownerhwnd)
        Else
            dres = frmProc.ShowDialog()
        End If
        Dim OpRes As GazDialogResult
        ' Unlike LookupStreet and LookupPlace, the processing form is not disposed until endHere,
        ' so it stays alive while the address form is shown.
        OpRes = frmProc.OperationResult
        If OpRes.ResultCode = GazDialogResult.OpResult.eCancelled Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eConnectionError Then
            GoTo endHere
        ElseIf OpRes.ResultCode = GazDialogResult.OpResult.eErrorOccured Then
            GoTo endHere
        Else
            With OpRes.ResultXML
                If .SelectSingleNode("//OPERATION_RESULT").InnerText = "success" Then
                    Dim frm As New frmSimpleAddress
                    frm.ConfiguredGazetteer = oGaz
                    frm.FormCaption = sCaption
                    frm.ErrorConnector = mErrSink
                    frm.HelpConnector = mHelp
                    ' The form receives the same search text and fuzzy flag that produced this
                    ' reply, together with the reply itself, rather than starting from an empty
                    ' query.
                    frm.BindExistingQuery(searchText, bFuzzy, OpRes.ResultXML)
                    Dim Tres As System.Windows.Forms.DialogResult
                    If ownerhwnd Is Nothing = False Then
                        Tres = frm.ShowDialog(ownerhwnd)
                    Else
                        Tres = frm.ShowDialog()
                    End If
                    ' Only Cancel maps to eCancelled; any other DialogResult returns the address
                    ' form's MatchResult.
                    If Tres = Windows.Forms.DialogResult.Cancel Then
                        OpRes = New GazDialogResult(GazDialogResult.OpResult.eCancelled)
                    Else
                        OpRes = frm.MatchResult
                    End If
                    frm.Dispose()
                    frm = Nothing
                Else
                    Select Case .SelectSingleNode("//OPERATION_RESULT").InnerText
                        Case "Invalid Security Token"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInvalidSecurityToken)
                        Case "Not Subscribed"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNotSubscribed)
                        Case "Custom Message"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eCustomMessage, .SelectSingleNode("//CUSTOM_MESSAGE").InnerText)
                        Case "Insufficient Clicks"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eInsufficientClicks)
                        Case "Unsupported Operation"
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eUnsupported)
                        Case Else
                            OpRes = New GazDialogResult(GazDialogResult.OpResult.eNoMatchFound)
                    End Select
                End If
            End With
        End If
' Reached on every path, so the processing form is disposed whether the lookup failed early or the
' address form was shown.
endHere:
        frmProc.Dispose()
        frmProc = Nothing
        LookupAddress = OpRes
    End Function
    ''' <summary>
    ''' Edits a copy of the caller's gazetteer list, so the caller's document is never changed by
    ''' the form. The form's GazXML is returned whatever DialogResult the form closes with; a
    ''' Nothing input gives the form Nothing to start from.
    ''' </summary>
    Public Function ShowGazetteerManagerDialog(ByVal sDialogCaption As String, ByVal GazListConfigXML As XmlDocument, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As XmlDocument
        Dim frmGazManage As frmGazManager
        Dim frmRes As System.Windows.Forms.DialogResult
        Dim xmlOut As XmlDocument
        If GazListConfigXML Is Nothing Then
            xmlOut = Nothing
        Else
            xmlOut = New XmlDocument
            ' Reloading OuterXml into a new XmlDocument gives an independent deep copy, e.g.
            ' adding a node in the form leaves GazListConfigXML untouched.
            xmlOut.LoadXml(GazListConfigXML.OuterXml)
        End If
        frmGazManage = New frmGazManager
        frmGazManage.Text = sDialogCaption
        frmGazManage.HelpConnector = mHelp
        frmGazManage.ErrorConnector = mErrSink
        frmGazManage.UsingApplicationStorageFolder = msUsingAppFolderStorageName
        frmGazManage.UsingApplicationName = msUsingAppName
        frmGazManage.GazXML = xmlOut
        If ownerhwnd Is Nothing = False Then
            frmRes = frmGazManage.ShowDialog(ownerhwnd)
        Else
            frmRes = frmGazManage.ShowDialog()
        End If
        ' GazXML is read before Dispose so the edited document survives the form.
        ShowGazetteerManagerDialog = frmGazManage.GazXML
        frmGazManage.Dispose()
    End Function
    ''' <summary>
    ''' Takes the configuration as a string and returns the edited configuration only when the form
    ''' closes with OK, otherwise Nothing. A blank or whitespace string starts the form with no
    ''' gazetteer. Malformed XML makes LoadXml throw an XmlException, which is not caught here.
    ''' </summary>
    Public Function ShowGazetteerConfigureDialog(ByVal sDialogCaption As String, ByVal GazConfigXML As String, ByVal ownerhwnd As System.Windows.Forms.IWin32Window) As XmlDocument
        Dim frmConfGaz As frmConfigureGaz
        Dim oGazcopy As XmlNode
        Dim xmlDocGaz As XmlDocument
        Dim xmlIn As XmlDocument = Nothing
        Dim frmRes As System.Windows.Forms.DialogResult
        ' The storage folder is given to the constructor as well as to the
        ' UsingApplicationStorageFolder property set below.
        frmConfGaz = New frmConfigureGaz(msUsingAppFolderStorageName)
        If Trim(GazConfigXML) = "" Then
            frmConfGaz.ConfiguredGazetteer = Nothing
        Else
            xmlIn = New XmlDocument
            xmlIn.LoadXml(GazConfigXML)
        End If
        ' xmlIn is still Nothing when the input string was blank, so this one assignment covers
        ' both cases.
        frmConfGaz.ConfiguredGazetteer = xmlIn
        frmConfGaz.HelpConnector = mHelp
        frmConfGaz.UsingApplicationName = msUsingAppName
        frmConfGaz.UsingApplicationStorageFolder = msUsingAppFolderStorageName
        frmConfGaz.ErrorConnector = mErrSink
        frmConfGaz.FormCaption = sDialogCaption
        If ownerhwnd Is Nothing = False Then
            frmRes = frmConfGaz.ShowDialog(ownerhwnd)
        Else
            frmRes = frmConfGaz.ShowDialog()
        End If
        If frmRes = Windows.Forms.DialogResult.OK Then
            ShowGazetteerConfigureDialog = frmConfGaz.ConfiguredGazetteer
        Else
            ShowGazetteerConfigureDialog = Nothing
        End If
        frmConfGaz.Dispose()
    End Function
    ''' <summary>
    ''' Builds a client from a saved config whose root holds the settings as child elements.
    ''' LINKED_SERVICE selects between a remote service (URL, gazetteer ID, user name, password) and
    ''' a local driver (assembly name, type name, CONFIG block, optional folder). Any exception,
    ''' such as a missing element or an unparsable flag, makes the function return Nothing, with no
    ''' reason given to the caller.
    ''' </summary>
    Public Shared Function DesktopGazetteerFromConfigXML(ByVal oConfig As XmlDocument) As GazopsClient
        'gazetteer created from saved config
        Dim oCacheengine As DesktopCacheEngine
        Dim oNode As XmlNode
        Dim xdConfig As XmlDocument
        Dim soConfigAsmFolder As String = ""
        Try
            oNode = oConfig.DocumentElement
            ' CBool accepts "True"/"False" in any case and numeric text ("0" is False, "1" is
            ' True); other text such as "yes" throws InvalidCastException, which the Catch turns
            ' into Nothing.
            If CBool(oNode.SelectSingleNode("LINKED_SERVICE").InnerText) Then
                DesktopGazetteerFromConfigXML = New GazopsClient(oNode.SelectSingleNode("SERVICE_URL").InnerText, oNode.SelectSingleNode("SERVICE_GAZ_ID").InnerText, oNode.SelectSingleNode("SERVICE_USERNAME").InnerText, oNode.SelectSingleNode("SERVICE_PASSWORD").InnerText)
            Else
                oCacheengine = New DesktopCacheEngine
                xdConfig = New XmlDocument
                ' OuterXml includes the CONFIG tag itself, so CONFIG becomes the root element of
                ' the document passed to the driver.
                xdConfig.LoadXml(oNode.SelectSingleNode("CONFIG").OuterXml)
                soConfigAsmFolder = ""
                ' ASSEMBLY_FOLDER is optional; a missing or all-whitespace value, e.g. "   ",
                ' trims to "" and selects the constructor that takes no folder.
                If oNode.SelectSingleNode("ASSEMBLY_FOLDER") Is Nothing = False Then
                    soConfigAsmFolder = Trim(oNode.SelectSingleNode("ASSEMBLY_FOLDER").InnerText)
                End If
                If soConfigAsmFolder = "" Then
                    DesktopGazetteerFromConfigXML = New GazopsClient(oNode.SelectSingleNode("ASSEMBLY_NAME").InnerText, oNode.SelectSingleNode("TYPE_NAME").InnerText, xdConfig, oCacheengine)
                Else
                    DesktopGazetteerFromConfigXML = New GazopsClient(oNode.SelectSingleNode("ASSEMBLY_NAME").InnerText, soConfigAsmFolder, oNode.SelectSingleNode("TYPE_NAME").InnerText, xdConfig, oCacheengine)
                End If
            End If
        Catch ex As Exception
            DesktopGazetteerFromConfigXML = Nothing
        End Try
    End Function
    ' New gazOps Creation methods
    Public Shared Function DesktopGazetteerByDriver(ByVal assemblyName As String, ByVal AddressMatchTypeName As String, ByVal oConfig As XmlDocument) As GazopsClient
        'create GazopsClient after instanciating correct address match type
        Dim oCacheengine As DesktopCacheEngine
        ' Each call creates a fresh cache engine, so clients built here never share cached
        ' datasets; any failure in building the client returns Nothing instead of throwing.
        Try
            oCacheengine = New DesktopCacheEngine
            DesktopGazetteerByDriver = New GazopsClient(assemblyName, AddressMatchTypeName, oConfig, oCacheengine)
        Catch ex As Exception
            DesktopGazetteerByDriver = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overload that also passes the folder holding the driver assembly file; otherwise it behaves
    ''' like the overload above, returning Nothing on any exception.
    ''' </summary>
    Public Shared Function DesktopGazetteerByDriver(ByVal sAssemblyFileName As String, ByVal sAssemblyFileFolder As String, ByVal AddressMatchTypeName As String, ByVal oConfig As XmlDocument) As GazopsClient
        'create GazopsClient after instanciating correct address match type
        Dim oCacheengine As DesktopCacheEngine
        Try
            oCacheengine = New DesktopCacheEngine
            DesktopGazetteerByDriver = New GazopsClient(sAssemblyFileName, sAssemblyFileFolder, AddressMatchTypeName, oConfig, oCacheengine)
        Catch ex As Exception
            DesktopGazetteerByDriver = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each call returns a new instance carrying only the eConnectionError code.
    ''' </summary>
    Public Function ConnectionErrorResult() As GazDialogResult
        'implimentation of inteface class with error connectivity to preserve namespace from GazDialogResult classes
        ConnectionErrorResult = New GazDialogResult(GazDialogResult.OpResult.eConnectionError)
    End Function
End Class

''' <summary>
''' Single-slot in-memory cache: each save replaces the one held DataSet and returns a new ID, and
''' load ignores the ID it is given.
''' </summary>
Public Class DesktopCacheEngine
    Inherits ZALLETIA.GazOps.Framework.GazopsCore.CacheEngine
    ''' <summary>
    ''' The only cached DataSet; Nothing before the first save and after PurgeCache.
    ''' </summary>
    Dim mDataset As DataSet
    ''' <summary>
    ''' Counter behind the returned IDs; it belongs to this instance and is not reset by PurgeCache.
    ''' </summary>
    Dim mCounter As Integer = 0
    ''' <summary>
    ''' Drops the held DataSet but keeps the counter, e.g. after saves returning "C1" and "C2", a
    ''' purge, then another save returns "C3".
    ''' </summary>
    Public Sub PurgeCache()
        mDataset = Nothing
    End Sub
    ''' <summary>
    ''' The ID is not checked, so an older ID gets the latest DataSet: after saving A as "C1" and B
    ''' as "C2", loading "C1" returns B, and after a purge any ID returns Nothing.
    ''' </summary>
    Public Overrides Function LoadDatasetFromCache(ByVal casheID As String) As DataSet
        Return mDataset
    End Function
    Public Overrides Function SaveDatasetToCache(ByVal cacheDataSet As DataSet) As String
        mDataset = cacheDataSet
        ' VB integer arithmetic is overflow-checked by default, so a save past Integer.MaxValue
        ' throws OverflowException instead of wrapping.
        mCounter = mCounter + 1
        Return "C" & mCounter
    End Function
End Class
