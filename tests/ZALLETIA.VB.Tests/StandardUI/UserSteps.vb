Imports System.Windows.Forms

''' <summary>
''' Plays the user on modal dialogs: each step waits until a form with that name (or caption, or a
''' MessageBoxForm) is the top visible form, then acts on it. A timer on the test's thread runs the
''' steps; after 30 seconds it closes every open form, so no test hangs.
''' </summary>
Friend Class UserSteps
    Private ReadOnly mSteps As New List(Of Tuple(Of String, Func(Of Form, Boolean), Action(Of Form)))
    Friend ReadOnly Messages As New List(Of String)

    Friend Function Await(ByVal formKey As String, ByVal act As Action(Of Form), Optional ByVal ready As Func(Of Form, Boolean) = Nothing) As UserSteps
        mSteps.Add(Tuple.Create(formKey, ready, act))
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
        Dim timedOut As Boolean = False
        Dim timer As New Timer With {.Interval = 150}
        AddHandler timer.Tick, Sub()
                                   Dim open() As Form = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToArray()
                                   If Now.Subtract(started).TotalSeconds > 30 Then
                                       timedOut = True
                                       For Each f As Form In open.Reverse() : f.Close() : Next
                                   ElseIf mSteps.Count > 0 AndAlso open.Length > 0 Then
                                       Dim top As Form = open(open.Length - 1)
                                       Dim stp = mSteps(0)
                                       If (top.Name = stp.Item1 OrElse top.Text = stp.Item1 OrElse top.GetType().Name = stp.Item1) AndAlso (stp.Item2 Is Nothing OrElse stp.Item2(top)) Then
                                           mSteps.RemoveAt(0)
                                           top.BeginInvoke(stp.Item3, top)
                                       End If
                                   End If
                               End Sub
        timer.Start()
        Try
            Dim result As T = show()
            Assert.False(timedOut, "the dialogs were still open after 30 seconds")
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
End Class
