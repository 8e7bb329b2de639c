' Forms run on the test thread: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Closes the message boxes that the code under test shows, so that no test waits on one.</summary>
Friend Module MessageBoxes

    ''' <summary>Runs the action and gives the titles of the boxes it showed.</summary>
    Friend Function Closing(ByVal action As Action) As List(Of String)
        Dim titles As New List(Of String)
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                        titles.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            action()
        Finally
            closer.Dispose()
        End Try
        Return titles
    End Function

End Module
