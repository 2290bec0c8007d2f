Imports System.Windows.Forms

''' <summary>
''' Shows a modal dialog while a timer on the UI thread starts steps in turn; a step returns True
''' when it is done, False to be tried again at the next tick; the first step to throw ends the run
''' and its exception is thrown from Run. Message boxes are closed as they
''' open and their captions kept. After 30 seconds every form is closed.
''' </summary>
Friend Class FormDriver
    Public ReadOnly Messages As New List(Of String)

    Public Function Run(Of T)(ByVal show As Func(Of T), ByVal ParamArray steps() As Func(Of Boolean)) As T
        Dim index As Integer = 0
        Dim running(steps.Length) As Boolean
        Dim started As DateTime = DateTime.Now
        Dim failure As Exception = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                           If form.GetType().Name = "MessageBoxForm" Then Messages.Add(form.Text) : form.Close()
                                       Next
                                       If (DateTime.Now - started).TotalSeconds > 30 Then timer.Stop() : failure = If(failure, New TimeoutException()) : CloseAll()
                                       Dim i As Integer = index
                                       If i >= steps.Length OrElse running(i) Then Return
                                       running(i) = True
                                       ' Posted, so that a step that opens a modal dialog does not hold up the timer.
                                       Threading.SynchronizationContext.Current.Post(Sub(state)
                                                                                         index = i + 1
                                                                                         Dim done As Boolean = True
                                                                                         Try
                                                                                             done = steps(i)()
                                                                                         Catch ex As Exception
                                                                                             failure = If(failure, ex)
                                                                                             index = i
                                                                                             CloseAll()
                                                                                         End Try
                                                                                         running(i) = False
                                                                                         If Not done AndAlso index = i + 1 Then index = i
                                                                                     End Sub, Nothing)
                                   End Sub
            timer.Start()
            Dim result As T = show()
            If failure IsNot Nothing Then Throw New Exception("step " & index & " failed", failure)
            Assert.True(index = steps.Length, "step " & index & " of " & steps.Length & " did not finish")
            Return result
        End Using
    End Function

    Private Shared Sub CloseAll()
        For Each form As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToArray()
            form.Close()
        Next
    End Sub

    ''' <summary>
    ''' The open form of the given type name, or Nothing.
    ''' </summary>
    Public Shared Function FindForm(ByVal typeName As String) As Form
        Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.GetType().Name = typeName AndAlso f.Visible)
    End Function

    Public Shared Function FindControl(Of C As Control)(ByVal parent As Control, ByVal name As String) As C
        Return DirectCast(parent.Controls.Find(name, True)(0), C)
    End Function
End Class
