Namespace Program
Module Program

    ''' <summary>
    ''' Args(0) is the folder to watch and Args(1) is the log path. With fewer than two arguments
    ''' the program exits at once.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        If Args.Length < 2 Then
            Return
        End If

        ' The logger is created outside the Try so the Catch can use it. Errors from its
        ' constructor are not caught here.
        Dim logger As New Logger(Args(1))
        Try
            Dim nevents As New NotifyEvents(logger, Args(0))

            nevents.watcher.AddNotification()

            ' This loop never ends. Once a second it processes queued messages, which keeps the
            ' process running.
            While (1 = 1)
                System.Threading.Thread.Sleep(1000)
                System.Windows.Forms.Application.DoEvents()
            End While
        Catch ex As Exception
            logger.vLogException(ex)
        End Try
    End Sub


End Module
End Namespace
