' Defines the backend-neutral contract through which the program talks to a database, whichever of
' the three kinds in DefTipoDatabase sits behind it. An implementation is opened with a connection
' string, runs queries that return a DataTable and non-queries that return a count or a Decimal
' value, each optionally with a clsParameters set, and brackets work with the transaction calls.
Imports System.IO

Public Enum DefTipoDatabase
    Oracle = 1
    MdbAccess = 2
    Xml = 3

End Enum

Public Interface IConnection
    ReadOnly Property State() As System.Data.ConnectionState
    Property ConnectionString() As String
    ReadOnly Property TipoDatabase() As DefTipoDatabase
    Property LogAllRequests() As Boolean
    Property Transaction As Object
    ''' <summary>
    ''' Returned as Object, so callers must cast it to the connection type of the backend reported
    ''' by TipoDatabase.
    ''' </summary>
    Function Conn() As Object
    Function Open() As Boolean
    Function Open(cConnectionString As String) As Boolean
    Function Close() As Boolean
    Function ExecuteQuery(SqlQuery As String) As DataTable
    Function ExecuteQuery(SqlQuery As String, Parameters As Priradex.Data.clsParameters) As DataTable
    Function ExecuteNonQuery(SqlQuery As String, Optional Commit As Boolean = False) As Integer
    Function ExecuteNonQuery(SqlQuery As String, Parameters As Priradex.Data.clsParameters, Optional Commit As Boolean = False) As Integer
    Function ExecuteNonQuery(SqlQuery As String, cFieldReturn As String, Optional Commit As Boolean = False) As Decimal
    Function ExecuteNonQuery(SqlQuery As String, cFieldReturn As String, Parameters As Priradex.Data.clsParameters, Optional Commit As Boolean = False) As Decimal
    Function BeginTransaction() As Boolean
    Function EndTransaction() As Boolean
    Function RollBack() As Boolean
    Function Commit() As Boolean
    Sub Dispose()

    Function TransactionInProgress() As Boolean
    Function SaveStream(cTable As String, cFieldBlob As String, cWhere As String, oStream As MemoryStream) As Boolean

End Interface
