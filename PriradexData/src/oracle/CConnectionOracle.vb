' Wraps one OracleConnection and at most one open OracleTransaction, held in oTransaction. The
' ExecuteNonQuery and ExecuteQuery commands are built with that transaction, so statements run
' between BeginTransaction and EndTransaction or RollBack are committed or rolled back together.
' Callers set the connection string and call Open before running statements. Queries come back as
' a CRecordSetOracle already on its first row. The ExecuteNonQuery overloads return either an
' affected-row count or a value taken through a RETURNING clause. With LogAllRequests on, calls
' queue a text trace to clsDatabaseLogger before acting. Most failures are rethrown as a plain
' Exception that keeps the driver's message and carries the original as InnerException.
Imports System

Namespace oracle
Public Class CConnectionOracle
    Implements IConnection
    Private oConnection As System.Data.OracleClient.OracleConnection
    ''' <summary>
    ''' Nothing means no transaction is open. BeginTransaction refuses to start a second one, and
    ''' EndTransaction, RollBack and a committing ExecuteNonQuery set it back to Nothing.
    ''' </summary>
    Private oTransaction As System.Data.OracleClient.OracleTransaction
    ''' <summary>
    ''' Off by default. When True, the methods below queue their name and arguments to
    ''' clsDatabaseLogger, including the full SQL text.
    ''' </summary>
    Private lLogAllRequests As Boolean = False

    ''' <summary>
    ''' The connection starts with no connection string, so Open() throws until one is set or
    ''' Open(cConnectionString) is used.
    ''' </summary>
    Public Sub New()
        'INSTANCIO LA CONEXION
        oConnection = New System.Data.OracleClient.OracleConnection()
    End Sub

    ''' <summary>
    ''' Disposes any open transaction without committing it, then disposes the connection.
    ''' </summary>
    Public Sub Dispose() Implements IConnection.Dispose
        'SE ASEGURA DE QUE NO HAYA TRANSACCIONES ABIERTAS
        If Not oTransaction Is Nothing Then
            oTransaction.Dispose()
        End If

        'SE ASEGURA DE QUE LA CONEXION NO HAYA QUEDADO ABIERTA
        If Not oConnection Is Nothing Then
            oConnection.Dispose()
        End If

    End Sub
    Public Overridable ReadOnly Property State() As System.Data.ConnectionState Implements IConnection.State
        Get
            Return oConnection.State
        End Get
    End Property
    Public Overridable Property ConnectionString() As String Implements IConnection.ConnectionString
        Get
            Return oConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            oConnection.ConnectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter casts to OracleTransaction, so a value of any other type throws
    ''' InvalidCastException. Assigning Nothing drops the reference without ending the transaction:
    ''' later commands run outside it, and BeginTransaction may start another.
    ''' </summary>
    Public Overridable Property Transaction() As Object Implements IConnection.Transaction
        Get
            Return (oTransaction)
        End Get
        Set(ByVal Value As Object)
            oTransaction = CType(Value, OracleClient.OracleTransaction)
        End Set
    End Property
    ReadOnly Property TipoDatabase() As DefTipoDatabase Implements IConnection.TipoDatabase
        Get
            Return DefTipoDatabase.Oracle
        End Get
    End Property
    Property LogAllRequests() As Boolean Implements IConnection.LogAllRequests
        Get
            Return lLogAllRequests
        End Get
        Set(ByVal Value As Boolean)
            lLogAllRequests = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the underlying OracleConnection typed as Object.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function Conn() As Object Implements IConnection.Conn
        Return (oConnection)
    End Function
    ''' <summary>
    ''' An empty or blank connection string throws before any attempt to connect. The Boolean is
    ''' True only when the connection reports Open afterwards. Driver failures arrive as a wrapped
    ''' Exception.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function Open() As Boolean Implements IConnection.Open
        If Not ConnectionString.Trim = "" Then
            Try
                If LogAllRequests Then
                    clsDatabaseLogger.WriteRequest(Me, "Open()")
                End If
                oConnection.Open()
                Return State = ConnectionState.Open
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        Else
            Throw New Exception("Connection string is null.")
        End If
    End Function
    ''' <summary>
    ''' The string is stored on the connection before it is checked, so it stays set even when this
    ''' call throws. The trace text is the same as for Open().
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function Open(ByVal cConnectionString As String) As Boolean Implements IConnection.Open
        ConnectionString = cConnectionString
        If Not ConnectionString.Trim = "" Then
            Try
                If LogAllRequests Then
                    clsDatabaseLogger.WriteRequest(Me, "Open()")
                End If
                oConnection.Open()
                Return State = ConnectionState.Open
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        Else
            Throw New Exception("Connection string is null.")
        End If
    End Function
    ''' <summary>
    ''' Each clsParameter becomes an input OracleParameter, in list order, built from Name and Value
    ''' only. The names must match the statement's placeholders.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub AssignParameters(ByVal oCommand As System.Data.OracleClient.OracleCommand, ByVal oParameters As clsParameters)
        Dim oParameter As OracleClient.OracleParameter
        For Each oP As clsParameter In oParameters.Parameters
            oParameter = New OracleClient.OracleParameter(oP.Name, oP.Value)
            oParameter.Direction = ParameterDirection.Input
            oCommand.Parameters.Add(oParameter)
        Next
    End Sub
    ''' <summary>
    ''' Runs one statement and returns the row count reported by the driver. With Commit True the
    ''' open transaction is committed and dropped, as EndTransaction does. When no transaction is
    ''' open, this overload sends no commit of its own.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function ExecuteNonQuery(ByVal SqlQuery As String, Optional ByVal Commit As Boolean = False) As Integer Implements IConnection.ExecuteNonQuery
        Dim oCommand As OracleClient.OracleCommand
        Dim nRows As Integer = 0
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "ExecuteNonQuery(SqlQuery, Commit) ")
                clsDatabaseLogger.WriteRequest(Me, " SqlQuery " & SqlQuery)
                clsDatabaseLogger.WriteRequest(Me, " Commit " & Commit.ToString)
            End If

            ' Both branches build the same command with the current transaction. Only the commit
            ' branch ends that transaction and disposes the command.
            If Not Commit Then
                oCommand = New OracleClient.OracleCommand(SqlQuery, oConnection, oTransaction)
                nRows = oCommand.ExecuteNonQuery()
            Else
                oCommand = New OracleClient.OracleCommand(SqlQuery, oConnection, oTransaction)
                nRows = oCommand.ExecuteNonQuery()

                If oTransaction Is Nothing Then
                Else
                    EndTransaction()
                End If
                oCommand.Dispose()
            End If

            Return nRows
        Catch ex As Exception
            ' Nothing is rolled back when the statement fails. An open transaction stays open, and
            ' the caller decides between RollBack and EndTransaction.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Appends a RETURNING clause that sends cFieldReturn into an output parameter and returns that
    ''' value. Example: SqlQuery "insert into t (a) values (1)" with cFieldReturn "id" runs "insert
    ''' into t (a) values (1) returning id into :X_Param_To_Return", so SqlQuery must be a single
    ''' statement that accepts such a clause. Unlike the row-count overload, Commit True with no
    ''' transaction open sends a standalone commit statement through Commit().
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function ExecuteNonQuery(ByVal SqlQuery As String, ByVal cFieldReturn As String, Optional ByVal Commit As Boolean = False) As Decimal Implements IConnection.ExecuteNonQuery
        Dim oCommand As OracleClient.OracleCommand
        Dim nReturned As Double = Nothing
        Dim lCommit As Boolean = True
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "ExecuteNonQuery(SqlQuery, cFieldReturn, Commit)")
                clsDatabaseLogger.WriteRequest(Me, " SqlQuery " & SqlQuery)
                clsDatabaseLogger.WriteRequest(Me, " cFieldReturn " & cFieldReturn)
                clsDatabaseLogger.WriteRequest(Me, " Commit " & Commit.ToString)
            End If

            If Not Commit Then
                oCommand = New OracleClient.OracleCommand(SqlQuery & " returning " & cFieldReturn & " into :X_Param_To_Return", oConnection, oTransaction)
                ' The output is bound as Int32. Its value is converted to Double when read and to
                ' Decimal on return.
                oCommand.Parameters.Add("X_Param_To_Return", OracleClient.OracleType.Int32).Direction = ParameterDirection.Output
                oCommand.ExecuteNonQuery()
            Else
                oCommand = New OracleClient.OracleCommand(SqlQuery & " returning " & cFieldReturn & " into :X_Param_To_Return", oConnection, oTransaction)
                oCommand.Parameters.Add("X_Param_To_Return", OracleClient.OracleType.Int32).Direction = ParameterDirection.Output
                oCommand.ExecuteNonQuery()

                If oTransaction Is Nothing Then
                    ' No transaction is open, so the statement is committed by a separate commit
                    ' statement on the same connection.
                    lCommit = Me.Commit()
                Else
                    EndTransaction()
                    lCommit = True
                End If
                oCommand.Dispose()
            End If

            ' Commit() either returns True or throws, so every path that reaches this line reads
            ' the output value.
            If lCommit Then
                nReturned = CType(oCommand.Parameters("X_Param_To_Return").Value, System.Double)
            End If

            Return nReturned
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as the overload without parameters, with the caller's values bound as
    ''' inputs. The trace lists SqlQuery, cFieldReturn and Commit but not the parameter values.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function ExecuteNonQuery(ByVal SqlQuery As String, ByVal cFieldReturn As String, ByVal Parameters As clsParameters, Optional ByVal Commit As Boolean = False) As Decimal Implements IConnection.ExecuteNonQuery
        Dim oCommand As OracleClient.OracleCommand
        Dim nReturned As Double = Nothing
        Dim lCommit As Boolean = True
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "ExecuteNonQuery(SqlQuery, cFieldReturn, Commit)")
                clsDatabaseLogger.WriteRequest(Me, " SqlQuery " & SqlQuery)
                clsDatabaseLogger.WriteRequest(Me, " cFieldReturn " & cFieldReturn)
                clsDatabaseLogger.WriteRequest(Me, " Commit " & Commit.ToString)
            End If

            If Not Commit Then
                oCommand = New OracleClient.OracleCommand(SqlQuery & " returning " & cFieldReturn & " into :X_Param_To_Return", oConnection, oTransaction)
                ' Inputs are bound before the output parameter is added, so the collection holds
                ' them first and the output last.
                AssignParameters(oCommand, Parameters)
                oCommand.Parameters.Add("X_Param_To_Return", OracleClient.OracleType.Int32).Direction = ParameterDirection.Output
                oCommand.ExecuteNonQuery()
            Else
                oCommand = New OracleClient.OracleCommand(SqlQuery & " returning " & cFieldReturn & " into :X_Param_To_Return", oConnection, oTransaction)
                AssignParameters(oCommand, Parameters)
                oCommand.Parameters.Add("X_Param_To_Return", OracleClient.OracleType.Int32).Direction = ParameterDirection.Output
                oCommand.ExecuteNonQuery()

                If oTransaction Is Nothing Then
                    lCommit = Me.Commit()
                Else
                    EndTransaction()
                    lCommit = True
                End If
                oCommand.Dispose()
            End If

            If lCommit Then
                nReturned = CType(oCommand.Parameters("X_Param_To_Return").Value, System.Double)
            End If

            Return nReturned
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Row-count variant with bound inputs. As in the parameterless row-count overload, Commit True
    ''' without an open transaction sends no commit.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function ExecuteNonQuery(ByVal SqlQuery As String, ByVal Parameters As clsParameters, Optional ByVal Commit As Boolean = False) As Integer Implements IConnection.ExecuteNonQuery
        Dim oCommand As OracleClient.OracleCommand
        Dim nRows As Integer = 0
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "ExecuteNonQuery(SqlQuery, Commit) ")
                clsDatabaseLogger.WriteRequest(Me, " SqlQuery " & SqlQuery)
                clsDatabaseLogger.WriteRequest(Me, " Commit " & Commit.ToString)
            End If

            If Not Commit Then
                oCommand = New OracleClient.OracleCommand(SqlQuery, oConnection, oTransaction)
                AssignParameters(oCommand, Parameters)
                nRows = oCommand.ExecuteNonQuery()
            Else
                oCommand = New OracleClient.OracleCommand(SqlQuery, oConnection, oTransaction)
                AssignParameters(oCommand, Parameters)
                nRows = oCommand.ExecuteNonQuery()

                If oTransaction Is Nothing Then
                Else
                    EndTransaction()
                End If
                oCommand.Dispose()
            End If

            Return nRows
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Fills a new CRecordSetOracle, which is a DataTable, and returns it typed as DataTable;
    ''' callers can cast it to IRecordSet to navigate. The command joins any open transaction, so
    ''' the query sees that transaction's uncommitted changes. An empty result comes back as an
    ''' empty table whose EOF is True.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function ExecuteQuery(ByVal SqlQuery As String) As DataTable Implements IConnection.ExecuteQuery
        Dim oCommand As OracleClient.OracleCommand
        Dim oRecordSet As New CRecordSetOracle
        Dim oAdap As OracleClient.OracleDataAdapter
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "ExecuteQuery(SqlQuery)")
                clsDatabaseLogger.WriteRequest(Me, " SqlQuery " & SqlQuery)
            End If

            'INSTANCIO EL COMMAND DE LA QUERY
            oCommand = New OracleClient.OracleCommand(SqlQuery, oConnection, oTransaction)

            'INSTANCIO EL ADAPTADOR DE DATOS
            oAdap = New OracleClient.OracleDataAdapter(oCommand)

            'LLENO LA TABLA
            oAdap.Fill(oRecordSet)

            If oRecordSet.HasRows Then
                oRecordSet.MoveFirst()
            End If
            Return oRecordSet

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Same as ExecuteQuery(SqlQuery), with the parameters bound as inputs; the trace omits their
    ''' values.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function ExecuteQuery(ByVal SqlQuery As String, ByVal Parameters As clsParameters) As System.Data.DataTable Implements IConnection.ExecuteQuery
        Dim oRecordSet As New CRecordSetOracle
        Dim oAdap As OracleClient.OracleDataAdapter
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "ExecuteQuery(SqlQuery)")
                clsDatabaseLogger.WriteRequest(Me, " SqlQuery " & SqlQuery)
            End If

            'INSTANCIO EL COMMAND DE LA QUERY
            Dim oCommand As New OracleClient.OracleCommand(SqlQuery, oConnection, oTransaction)
            AssignParameters(oCommand, Parameters)

            'INSTANCIO EL ADAPTADOR DE DATOS
            oAdap = New OracleClient.OracleDataAdapter(oCommand)

            'LLENO LA TABLA
            oAdap.Fill(oRecordSet)

            If oRecordSet.HasRows Then
                oRecordSet.MoveFirst()
            End If

            Return oRecordSet

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Only one transaction can be open at a time, and a second call throws without touching the
    ''' first. The connection must already be open for the driver to start a transaction, and a
    ''' driver failure comes back wrapped.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function BeginTransaction() As Boolean Implements IConnection.BeginTransaction
        If oTransaction Is Nothing Then
            Try
                If LogAllRequests Then
                    clsDatabaseLogger.WriteRequest(Me, "BeginTransaction()")
                End If
                oTransaction = oConnection.BeginTransaction()
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        Else
            Throw New Exception("Transaction already in progress.")
        End If
    End Function
    ''' <summary>
    ''' Commits and releases the open transaction, and throws when none is open. If the commit
    ''' fails, the exception is wrapped and oTransaction stays set.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function EndTransaction() As Boolean Implements IConnection.EndTransaction
        If Not oTransaction Is Nothing Then
            Try
                If LogAllRequests Then
                    clsDatabaseLogger.WriteRequest(Me, "EndTransaction()")
                End If
                oTransaction.Commit()
                oTransaction.Dispose()
                oTransaction = Nothing
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        Else
            Throw New Exception("No active transaction.")
        End If
    End Function
    ''' <summary>
    ''' Sends a literal commit statement on the connection with no transaction object attached, so
    ''' oTransaction is not touched. It returns True or throws. The ExecuteNonQuery overloads that
    ''' take a return field use it when no transaction is open.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function Commit() As Boolean Implements IConnection.Commit
        Dim oCommit As OracleClient.OracleCommand
        Dim bTransactionOK As Boolean = False
        Try

            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "Commit()")
            End If
            'PRIMERA Y UNICA INSTRUCCION DE LA TRANSACCION
            oCommit = New OracleClient.OracleCommand("commit", oConnection)
            oCommit.ExecuteNonQuery()
            bTransactionOK = True
        Catch ex As Exception
            bTransactionOK = False
            Throw New Exception(ex.Message, ex)
        End Try

        Return bTransactionOK

    End Function
    ''' <summary>
    ''' Rolls back and releases the open transaction. It throws when none is open, and on a driver
    ''' failure oTransaction stays set.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function RollBack() As Boolean Implements IConnection.RollBack
        If Not oTransaction Is Nothing Then
            Try
                If LogAllRequests Then
                    clsDatabaseLogger.WriteRequest(Me, "RollBack()")
                End If
                oTransaction.Rollback()
                oTransaction.Dispose()
                oTransaction = Nothing
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        Else
            Throw New Exception("No active transaction.")
        End If
    End Function
    ''' <summary>
    ''' Closes the connection, then empties the driver's pool for its connection string, so the next
    ''' Open creates a new physical connection instead of reusing a pooled one. oTransaction is not
    ''' touched here.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function Close() As Boolean Implements IConnection.Close
        Try
            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "Close()")
            End If

            oConnection.Close()
            OracleClient.OracleConnection.ClearPool(oConnection)
            Return oConnection.State = ConnectionState.Closed
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Reports only whether oTransaction is set, so a transaction assigned through the Transaction
    ''' property counts too.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function TransactionInProgress() As Boolean Implements IConnection.TransactionInProgress
        Return Not oTransaction Is Nothing
    End Function
    ''' <summary>
    ''' Writes the stream into a blob column in two steps. First the column is reset to
    ''' empty_blob(). Then the row is selected FOR UPDATE and the bytes are written through its
    ''' locator inside a separate transaction, or inside the caller's open transaction, which is then
    ''' left for the caller to end. Only the first row read is written, so cWhere should match
    ''' exactly one row; a failure is thrown to the caller.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Function SaveStream(ByVal cTable As String, ByVal cFieldBlob As String, ByVal cWhere As String, ByVal oStream As System.IO.MemoryStream) As Boolean Implements IConnection.SaveStream
        Dim cQuery As String
        Dim oCommand As OracleClient.OracleCommand
        Dim oDataReader As OracleClient.OracleDataReader
        Dim oBlob As OracleClient.OracleLob
        Try
            ' The stream is rewound here and again before the write, so the caller's position does
            ' not matter.
            oStream.Position = 0
            cQuery = ""


            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, "SaveStream(cTable, cFieldBlob, cWhere, oStream)")
                clsDatabaseLogger.WriteRequest(Me, " cTable " & cTable)
                clsDatabaseLogger.WriteRequest(Me, " cFieldBlob " & cFieldBlob)
                clsDatabaseLogger.WriteRequest(Me, " cWhere " & cWhere)
                clsDatabaseLogger.WriteRequest(Me, " oStream...")
            End If

            ' cTable, cFieldBlob and cWhere go into the SQL text as given. Example: "docs", "data"
            ' and "id = 5" give "update docs set data = empty_blob() where id = 5" here and
            ' "select data from docs where id = 5 for update" below.
            cQuery = "update " & cTable & " set " & cFieldBlob & " = empty_blob() where " + cWhere
            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, " cQuery (1) " & cQuery)
            End If
            ' Runs through ExecuteNonQuery, so the reset joins an open transaction.
            Me.ExecuteNonQuery(cQuery)
            ' COMMIT is sent as a statement, so the reset is committed even when no transaction
            ' object is open; an open one is left to its caller.
            If oTransaction Is Nothing Then Me.ExecuteNonQuery("COMMIT")

            cQuery = "select " & cFieldBlob & " from " & cTable & " where " + cWhere + " for update"
            oCommand = New OracleClient.OracleCommand(cQuery, oConnection)
            If LogAllRequests Then
                clsDatabaseLogger.WriteRequest(Me, " cQuery (2) " & cQuery)
            End If

            Try
                ' Uses the caller's transaction when one is open; BeginTransaction is called only
                ' when oTransaction is Nothing. Both the row lock taken by FOR UPDATE and the
                ' write through the locator happen inside that transaction.
                oCommand.Transaction = If(oTransaction, oCommand.Connection.BeginTransaction)
                oDataReader = oCommand.ExecuteReader(CommandBehavior.SingleResult)
                ' When cWhere matches no row, Read returns False and GetOracleLob then throws, so
                ' the catch below rolls back a local transaction.
                oDataReader.Read()
                oBlob = oDataReader.GetOracleLob(0)
                oBlob.Position = 0
                oStream.Position = 0
                ' ToArray copies the whole buffer, so all of the stream's bytes are written from
                ' the start of the blob.
                oBlob.Write(oStream.ToArray, 0, CInt(oStream.Length))
                ' Committing the local transaction also releases the row lock taken by FOR UPDATE.
                If oTransaction Is Nothing Then oCommand.Transaction.Commit()
            Catch ex As Exception
                ' Rolls back only a transaction started here, and only if BeginTransaction got
                ' that far. Throw keeps the original stack, and the outer catch then wraps the
                ' exception.
                If oTransaction Is Nothing And Not oCommand.Transaction Is Nothing Then oCommand.Transaction.Rollback()
                Throw
            End Try
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
End Class
End Namespace
