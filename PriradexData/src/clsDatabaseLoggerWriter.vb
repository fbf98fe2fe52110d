' Buffers log lines in a synchronized queue and, once a second on a timer thread, appends every
' queued line to the file in cFileName. The timer is stopped while draining, so two drains never
' overlap. A line whose write fails has already been dequeued and is lost.
Imports System.Collections
Public Class clsDatabaseLoggerWriter

    Private cFileName As String = "c:\DatabaseLogger.txt"

    Public Queue As Queue = Collections.Queue.Synchronized(New Queue)

    Private WithEvents TimerWriter As New  _
    System.Timers.Timer(1000)

    Private Sub TimerHandler(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerWriter.Elapsed

        TimerWriter.Stop()
        While Queue.Count > 0
            Try
                System.IO.File.AppendAllText(cFileName, Queue.Dequeue.ToString + vbNewLine)
            Catch ex As Exception

            End Try
        End While
        TimerWriter.Start()
    End Sub

    Public Sub New()
        TimerWriter.Start()
    End Sub

End Class
