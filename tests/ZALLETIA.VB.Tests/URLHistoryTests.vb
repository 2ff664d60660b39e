Imports ZALLETIA.GazOps.Framework.Utility

Public Class URLHistoryTests

    <Fact>
    Public Sub MostRecentFirstAtMostNineSavedAndReadBack()
        ' A new app name per run keeps this saved file apart from other runs.
        Dim app As String = "URLHistoryTests" & Guid.NewGuid().ToString("N")
        Dim hist As New URLHistory()
        For i As Integer = 1 To 11
            hist.AddOrPromote("http://host/" & i)
        Next
        ' Eleven adds keep 11 down to 3. Promoting 5 moves it to the front without adding, giving
        ' 5, 11, 10, 9, 8, 7, 6, 4, 3.
        hist.AddOrPromote("http://host/5")

        URLHistory.SaveURLHistory(hist, "urls.xml", app)
        Dim loaded As URLHistory = URLHistory.LoadURLHistory("urls.xml", app)

        Assert.Equal(9, loaded.Count)
        Assert.Equal("http://host/5", loaded(0))
        Assert.Equal("http://host/11", loaded(1))
        Assert.Equal("http://host/3", loaded(8))
    End Sub

    <Fact>
    Public Sub AMissingHistoryLoadsAsNothing()
        ' When no file was saved for the app, the result is Nothing rather than an empty history.
        Assert.Null(URLHistory.LoadURLHistory("none.xml", "NoSuchApp" & Guid.NewGuid().ToString("N")))
    End Sub

End Class
