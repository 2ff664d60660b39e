
''' <summary>
''' Relays an error message and stack text from code in this assembly to event subscribers.
''' </summary>
Public Class ExternalErrorConnect
    Public Event ShowErrorMessage(ByVal errMsg As String, ByVal errStack As String)

    ''' <summary>
    ''' Handlers run synchronously on the caller's thread; with no subscribers, nothing happens.
    ''' </summary>
    Friend Sub RaiseShowErrorMessaged(ByVal errMsg As String, ByVal errStack As String)
        RaiseEvent ShowErrorMessage(errMsg, errStack)
    End Sub

End Class
