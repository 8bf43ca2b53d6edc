<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs a call that may open dialogs on an STA thread, and drives each dialog as it opens.</summary>
Module Ui

    ''' <summary>
    ''' Runs work; whenever a form named in the steps is open, its step runs once on the UI thread.
    ''' The steps are taken in order; forms still open after a minute are closed.
    ''' </summary>
    Function Drive(Of T)(work As Func(Of T), ParamArray steps As (Form As String, Act As Action(Of Form))()) As T
        Dim result As T
        Dim failure As Exception = Nothing
        Dim thread As New Thread(CType(
            Sub()
                Dim stepIndex As Integer = 0
                Dim busy As Boolean = False
                Dim deadline As Date = Now.AddSeconds(60)
                Dim timer As New Windows.Forms.Timer With {.Interval = 200}
                AddHandler timer.Tick,
                    Sub()
                        If Now > deadline Then
                            For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                form.Close()
                            Next
                        End If
                        If busy OrElse stepIndex >= steps.Length Then Return
                        For Each form As Form In Application.OpenForms
                            If form.Name = steps(stepIndex).Form AndAlso form.Visible Then
                                busy = True
                                stepIndex += 1
                                steps(stepIndex - 1).Act(form)
                                busy = False
                                Exit For
                            End If
                        Next
                    End Sub
                timer.Start()
                Try
                    result = work()
                Catch ex As Exception
                    failure = ex
                End Try
                timer.Dispose()
            End Sub, ThreadStart))
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    Function Find(Of C As Control)(form As Form, name As String) As C
        Return CType(form.Controls.Find(name, True)(0), C)
    End Function

End Module
