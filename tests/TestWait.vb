Friend Module TestWait

    ''' <summary>
    ''' Polls, pumping the window messages, until fnDone holds or five seconds pass: the parts
    ''' write, send and receive on their own timers and threads.
    ''' </summary>
    Friend Function WaitFor(ByVal fnDone As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 250
            Try
                If fnDone() Then Return True
            Catch ex As IOException ' a file that is being written
            End Try
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
        Return fnDone()
    End Function

End Module
