Imports System.Windows.Forms

''' <summary>
''' Plays the user on modal dialogs: each step waits until a form with that name (or caption, or a
''' MessageBoxForm) is the top visible form, ready, and no earlier step on it is still running, then
''' acts on it. A timer on the test's thread runs the steps; a step that throws, or 30 seconds gone, closes
''' every open form, so no test hangs.
''' </summary>
Friend Class UserSteps
    Private ReadOnly mSteps As New List(Of Tuple(Of String, Action(Of Form), Func(Of Form, Boolean)))
    Friend ReadOnly Messages As New List(Of String)

    Friend Function Await(ByVal formKey As String, ByVal act As Action(Of Form), Optional ByVal ready As Func(Of Form, Boolean) = Nothing) As UserSteps
        mSteps.Add(Tuple.Create(formKey, act, ready))
        Return Me
    End Function

    ''' <summary>Answers a message box with OK and keeps its text in Messages.</summary>
    Friend Function AwaitMessage() As UserSteps
        Return Await("MessageBoxForm", Sub(f)
                                           Messages.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                           f.Close()
                                       End Sub)
    End Function

    Friend Function Run(Of T)(ByVal show As Func(Of T)) As T
        Dim started As DateTime = Now
        Dim failure As Exception = Nothing
        Dim busy As New HashSet(Of Form)
        Dim closeAll As Action = Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Visible).Reverse().ToArray()
                                         f.Close()
                                     Next
                                 End Sub
        Dim timer As New Timer With {.Interval = 150}
        AddHandler timer.Tick, Sub()
                                   If failure IsNot Nothing Then Return
                                   Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
                                   If Now.Subtract(started).TotalSeconds > 30 Then
                                       failure = New TimeoutException("still open after 30 seconds: " & If(top Is Nothing, "", top.Name & top.Text) & ", " & mSteps.Count & " steps left")
                                       closeAll()
                                       Return
                                   End If
                                   If mSteps.Count = 0 OrElse top Is Nothing OrElse busy.Contains(top) Then Return
                                   Dim stp = mSteps(0)
                                   If top.Name <> stp.Item1 AndAlso top.Text <> stp.Item1 AndAlso top.GetType().Name <> stp.Item1 Then Return
                                   If stp.Item3 IsNot Nothing AndAlso Not stp.Item3.Invoke(top) Then Return
                                   mSteps.RemoveAt(0)
                                   busy.Add(top)
                                   top.BeginInvoke(New Action(Sub()
                                                                  Try
                                                                      stp.Item2.Invoke(top)
                                                                  Catch ex As Exception
                                                                      failure = ex
                                                                      closeAll()
                                                                  Finally
                                                                      busy.Remove(top)
                                                                  End Try
                                                              End Sub))
                               End Sub
        timer.Start()
        Try
            Dim result As T = show()
            If failure IsNot Nothing Then Throw New Exception("a step failed: " & failure.Message, failure)
            Assert.True(mSteps.Count = 0, "steps left undone, the next awaits " & If(mSteps.Count > 0, mSteps(0).Item1, ""))
            Return result
        Finally
            timer.Dispose()
        End Try
    End Function

    ''' <summary>The control of that name anywhere on the form.</summary>
    Friend Shared Function Ctl(Of C As Control)(ByVal f As Form, ByVal name As String) As C
        Return CType(f.Controls.Find(name, True)(0), C)
    End Function

    Friend Shared Sub Click(ByVal f As Form, ByVal name As String)
        Ctl(Of Button)(f, name).PerformClick()
    End Sub

    ''' <summary>Selects the row of the list view whose second column reads text.</summary>
    Friend Shared Sub Pick(ByVal f As Form, ByVal list As String, ByVal text As String)
        Dim lv As ListView = Ctl(Of ListView)(f, list)
        For Each item As ListViewItem In lv.Items
            item.Selected = (item.SubItems(1).Text = text)
        Next
        Assert.Equal(text, lv.SelectedItems(0).SubItems(1).Text)
    End Sub

    ''' <summary>Types into the first text box of the form (an InputBox) and presses its OK.</summary>
    Friend Shared Sub Answer(ByVal f As Form, ByVal text As String)
        f.Controls.OfType(Of TextBox)().First().Text = text
        f.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
    End Sub

    ''' <summary>The second column of every row.</summary>
    Friend Shared Function Rows(ByVal f As Form, ByVal list As String) As String()
        Return Ctl(Of ListView)(f, list).Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).ToArray()
    End Function
End Class
