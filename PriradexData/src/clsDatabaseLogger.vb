''' <summary>
''' Gives the whole process one logging entry point. Writer lazily creates a single
''' clsDatabaseLoggerWriter under ObjectLock, and WriteRequest puts each text on its queue. Any
''' exception is swallowed so that logging cannot break a database call.
''' </summary>
Public Class clsDatabaseLogger
    Private Shared oWriter As clsDatabaseLoggerWriter = Nothing


    Public Shared ObjectLock As New Object
    Private Sub New()

    End Sub


    Shared Property Writer() As clsDatabaseLoggerWriter
        Get
            SyncLock (ObjectLock)
                If (oWriter Is Nothing) Then
                    oWriter = New clsDatabaseLoggerWriter()
                End If
            End SyncLock
            Return oWriter
        End Get
        Set(ByVal Value As clsDatabaseLoggerWriter)
            oWriter = Value
        End Set
    End Property

    Public Shared Sub WriteRequest(ByVal Connection As IConnection, ByVal Request As String)

        Try
            Writer.Queue.Enqueue(Request)
        Catch ex As Exception

        End Try
    End Sub
End Class
