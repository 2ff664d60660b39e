Imports ZALLETIA.GazOps.Framework.Utility

Public Class UserSafeTests

    <Fact>
    Public Sub UserDataIsKeptPerApplicationAndReadBack()
        Dim app As String = "UserSafeTests" & Guid.NewGuid().ToString("N")
        Dim safe As New UserSafe()

        safe.SaveUserData("settings", app, "<GAZETTEER>one</GAZETTEER>")
        ' The second save replaces the first for the same key and app.
        safe.SaveUserData("settings", app, "<GAZETTEER>two</GAZETTEER>")

        Assert.Equal("<GAZETTEER>two</GAZETTEER>", safe.LoadUserData("settings", app))
        ' Data saved under one app name is not seen under another; a missing entry reads as an
        ' empty string.
        Assert.Equal("", safe.LoadUserData("settings", app & "Other"))
    End Sub

End Class
