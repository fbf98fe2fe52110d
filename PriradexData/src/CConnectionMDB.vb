' Wraps a single OleDbConnection for Access databases behind the IConnection contract, with at
' most one local transaction held alongside it. Callers set the connection string and Open,
' optionally call BeginTransaction, run statements through ExecuteNonQuery or ExecuteQuery, and
' finish with EndTransaction or RollBack. Every command is created on the shared connection and
' bound to the current transaction, which is Nothing when none is open. Query results come back as
' a CRecordSetMDB positioned on its first row. Provider errors are rethrown as a plain Exception
' that keeps the original message as its message and the original exception as its inner
' exception.
Imports System.Data.OleDb
Imports System.IO

Public Class CConnectionMDB
    Implements IConnection
    Private oConnection As New OleDbConnection
    ''' <summary>
    ''' Holds the current local transaction, or Nothing. Only BeginTransaction sets it, and
    ''' EndTransaction and RollBack clear it, so TransactionInProgress can read it directly.
    ''' </summary>
    Private oTransaction As OleDbTransaction
    ''' <summary>
    ''' This value is only stored and returned by LogAllRequests; no other code here reads it.
    ''' </summary>
    Private lLogAllRequests As Boolean = False

    Public Overridable Overloads Function Conn() As Object Implements IConnection.Conn

        Return oConnection

    End Function

    Public Overridable ReadOnly Property State() As ConnectionState Implements IConnection.State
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

    Public ReadOnly Property TipoDatabase() As DefTipoDatabase Implements IConnection.TipoDatabase
        Get
            Return Priradex.Data.DefTipoDatabase.MdbAccess
        End Get
    End Property

    Public Property LogAllRequests() As Boolean Implements IConnection.LogAllRequests
        Get
            Return lLogAllRequests
        End Get
        Set(ByVal Value As Boolean)
            lLogAllRequests = Value
        End Set
    End Property

    Public Overridable Overloads Function Open() As Boolean Implements IConnection.Open

        ' A blank or whitespace-only connection string throws before any attempt to open.
        ' Otherwise the result is whether the connection reports Open after the call.
        If ConnectionString.Trim <> "" Then
            Try
                oConnection.Open()
                Open = State = ConnectionState.Open
            Catch e As Exception
                Throw New Exception(e.Message, e)
            End Try
        Else
            Throw New Exception("Connection string is null.")
        End If

    End Function

    Public Overridable Overloads Function Open(ByVal cConnectionString As String) As Boolean Implements IConnection.Open

        ' The stored connection string is replaced first, so the new value stays in place for
        ' later calls to the parameterless Open even if opening fails.
        ConnectionString = cConnectionString

        If ConnectionString.Trim <> "" Then
            Try
                oConnection.Open()
                Open = State = ConnectionState.Open
            Catch e As Exception
                Throw New Exception(e.Message, e)
            End Try
        Else
            Throw New Exception("Connection string is null.")
        End If

    End Function

    Public Overridable Function Close() As Boolean Implements IConnection.Close

        Try
            oConnection.Close()
            Return oConnection.State = ConnectionState.Closed
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try


    End Function

    ''' <summary>
    ''' Returns the provider's affected-row count. When Commit is True and a transaction is open,
    ''' that transaction is committed and dropped right after this statement, as EndTransaction does.
    ''' </summary>
    Public Overridable Overloads Function ExecuteNonQuery(ByVal SqlQuery As String, Optional ByVal Commit As Boolean = False) As Integer Implements IConnection.ExecuteNonQuery
        Dim oCmd As OleDbCommand
        Dim nRowAff As Integer = 0

        Try
            If Commit = False Then
                ' The command carries oTransaction because OLE DB rejects commands on a connection
                ' with a pending local transaction unless they are enlisted in it. When no
                ' transaction is open, Nothing is passed.
                oCmd = New OleDbCommand(SqlQuery, oConnection, oTransaction)
                nRowAff = oCmd.ExecuteNonQuery()
            Else
                oCmd = New OleDbCommand(SqlQuery, oConnection, oTransaction)
                nRowAff = oCmd.ExecuteNonQuery()
                ' When Commit is True and no transaction is open, no extra step is taken. When one
                ' is open, EndTransaction commits and clears it, so the caller must not call
                ' EndTransaction again afterwards.
                If oTransaction Is Nothing Then

                Else
                    EndTransaction()
                End If
                oCmd.Dispose()
            End If

            Return nRowAff
        Catch e As Exception
            nRowAff = -1
            Throw New Exception(e.Message, e)
        End Try
    End Function

    ''' <summary>
    ''' The Decimal result is the Boolean flag nRecAff widened by VB, so True comes back as -1 and
    ''' False as 0.
    ''' </summary>
    Public Overridable Overloads Function ExecuteNonQuery(ByVal SqlQuery As String, ByVal cFieldReturn As String, Optional ByVal Commit As Boolean = False) As Decimal Implements IConnection.ExecuteNonQuery
        Dim oCmd As Object
        Dim nRecAff As Boolean = True
        Try
            If Commit = False Then
                oCmd = New OleDbCommand(SqlQuery, oConnection, oTransaction)
                oCmd.ExecuteNonQuery()
            Else
                oCmd = New OleDbCommand(SqlQuery, oConnection, oTransaction)
                oCmd.ExecuteNonQuery()
                ' Without an open transaction, the literal commit statement is sent through
                ' Commit. With one open, EndTransaction commits and discards it.
                If oTransaction Is Nothing Then
                    nRecAff = Me.Commit()
                Else
                    EndTransaction()
                    nRecAff = True
                End If
                oCmd.Dispose()
            End If
            Return nRecAff
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try

    End Function

    Public Overridable Overloads Function ExecuteQuery(ByVal SqlQuery As String) As DataTable Implements IConnection.ExecuteQuery
        Dim oDa As OleDbDataAdapter
        Dim oDt As CRecordSetMDB = New CRecordSetMDB

        Try
            ' The adapter fills the recordset through the same connection and transaction. The
            ' pointer is set to row 0 only when rows exist, so an empty result keeps its default
            ' pointer of 0.
            oDa = New OleDbDataAdapter(New OleDbCommand(SqlQuery, oConnection, oTransaction))
            oDa.Fill(oDt)

            If oDt.HasRows Then
                oDt.MoveFirst()
            End If

            Return oDt
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try

    End Function

    Public Function SaveStream(ByVal cTable As String, ByVal cFieldBlob As String, ByVal cWhere As String, ByVal oStream As MemoryStream) As Boolean Implements IConnection.SaveStream

        Return True
    End Function

    Public Overridable Function BeginTransaction() As Boolean Implements IConnection.BeginTransaction

        ' Only one transaction may be open at a time: a second call before EndTransaction or
        ' RollBack throws instead of nesting.
        If oTransaction Is Nothing Then
            Try
                oTransaction = oConnection.BeginTransaction()
                Return True
            Catch e As Exception
                Throw New Exception(e.Message, e)
            End Try
        Else
            Throw New Exception("Transaction already in progress.")
        End If
    End Function

    Public Overridable Function EndTransaction() As Boolean Implements IConnection.EndTransaction

        ' Commits, disposes and clears the transaction so a new one can begin. Calling this with
        ' no transaction open throws, which is why ExecuteNonQuery checks oTransaction before
        ' calling it.
        If Not oTransaction Is Nothing Then
            Try
                oTransaction.Commit()
                oTransaction.Dispose()
                oTransaction = Nothing
                Return True
            Catch e As Exception
                Throw New Exception(e.Message, e)
            End Try
        Else
            Throw New Exception("No active transaction.")
        End If
    End Function

    Public Overridable Function RollBack() As Boolean Implements IConnection.RollBack
        ' Works like EndTransaction but rolls back instead of committing. It also throws when no
        ' transaction is open, so check TransactionInProgress first when unsure.
        If Not oTransaction Is Nothing Then
            Try
                oTransaction.Rollback()
                oTransaction.Dispose()
                oTransaction = Nothing
                Return True
            Catch e As Exception
                Throw New Exception(e.Message, e)
            End Try
        Else
            Throw New Exception("No active transaction.")
        End If
    End Function

    Public Overridable Function Commit() As Boolean Implements IConnection.Commit

        Try
            ' Sends the text commit as an ordinary statement on the connection, outside any
            ' OleDbTransaction object. The second ExecuteNonQuery overload relies on this when no
            ' transaction is open.
            Dim oCmd As OleDbCommand = New OleDbCommand("commit", oConnection)
            oCmd.ExecuteNonQuery()
            Return True
        Catch e As Exception
            Throw New Exception(e.Message, e)
        End Try
    End Function

    Public Function TransactionInProgress() As Boolean Implements IConnection.TransactionInProgress
        Return Not oTransaction Is Nothing
    End Function


    Public Overloads Function ExecuteQuery(ByVal SqlQuery As String, ByVal Parameters As clsParameters) As System.Data.DataTable Implements IConnection.ExecuteQuery

    End Function

    Public Overloads Function ExecuteNonQuery(ByVal SqlQuery As String, ByVal cFieldReturn As String, ByVal Parameters As clsParameters, Optional ByVal Commit As Boolean = False) As Decimal Implements IConnection.ExecuteNonQuery

    End Function

    Public Overloads Function ExecuteNonQuery(ByVal SqlQuery As String, ByVal Parameters As clsParameters, Optional ByVal Commit As Boolean = False) As Integer Implements IConnection.ExecuteNonQuery

    End Function

    Public Property Transaction() As Object Implements IConnection.Transaction

        Set(ByVal value As Object)

        End Set
        Get

        End Get
    End Property

    Public Sub Dispose() Implements IConnection.Dispose
        ' Disposes the pending transaction before the connection it belongs to.
        If Not oTransaction Is Nothing Then
            oTransaction.Dispose()
        End If
        oConnection.Dispose()
    End Sub
End Class
