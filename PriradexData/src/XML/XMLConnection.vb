' Implements IConnection for a backend whose connection string is a folder path, and reports
' itself as the Xml kind. Open and the State property both check that the folder exists and that a
' DirectoryInfo can be built for it. Nothing is cached, so State reflects the folder at each read
' and Close leaves it unchanged. Transaction calls and SaveStream report success without touching
' disk, while query and non-query calls return Nothing or zero. SqlInterpreter and SplitQuery are
' extra public helpers outside the interface, and each returns a SortedList.
Imports System.String
Imports System
Imports System.Data
Imports System.IO

Namespace XML
Public Class XMLConnection
    Implements Priradex.Data.IConnection

#Region "Tutte le chiamate verso il database punteranno a questa classe"
    'Gestisce la connessione verso il database
    'Decidere in sede di apertura connessione database 
    'Tutte i comandi verso il database vanno gestiti con interfaccia

#End Region

#Region "Class Variable"
    ''' <summary>
    ''' Folder used as the data root; it is exposed as ConnectionString and checked by Open and
    ''' State.
    ''' </summary>
    Dim cXmlRootPath As String = ""
    Dim lLogAllRequests As Boolean = False
#End Region


    ''' <summary>
    ''' Returns True unconditionally while TransactionInProgress keeps returning False, so callers
    ''' that wrap work in a transaction carry on normally.
    ''' </summary>
    Public Function BeginTransaction() As Boolean Implements Priradex.Data.IConnection.BeginTransaction
        'Starts a new transaction
        Return True

    End Function

    Public Function Close() As Boolean Implements Priradex.Data.IConnection.Close
        'Close the connection
        Return True

    End Function

    Public Function Commit() As Boolean Implements Priradex.Data.IConnection.Commit
        'Do a commit transaction
        Return True

    End Function

    ''' <summary>
    ''' Callers that cast this to a backend connection type get Nothing here, since no connection
    ''' object exists.
    ''' </summary>
    Public Function Conn() As Object Implements Priradex.Data.IConnection.Conn
        'Return the connection
        Return Nothing

    End Function

    Public Property ConnectionString() As String Implements Priradex.Data.IConnection.ConnectionString
        Get
            Return cXmlRootPath
        End Get
        Set(value As String)
            cXmlRootPath = value
        End Set
    End Property

    Public ReadOnly Property TipoDatabase() As Priradex.Data.DefTipoDatabase Implements Priradex.Data.IConnection.TipoDatabase
        Get
            Return Priradex.Data.DefTipoDatabase.Xml
        End Get
    End Property

    Public Property LogAllRequests() As Boolean Implements Priradex.Data.IConnection.LogAllRequests
        Get
            Return lLogAllRequests
        End Get
        Set(value As Boolean)
            lLogAllRequests = value
        End Set
    End Property

    Public Function EndTransaction() As Boolean Implements Priradex.Data.IConnection.EndTransaction
        'Ends a transaction...(commit or rollBack)
        Return True

    End Function

    ''' <summary>
    ''' Reports zero affected rows whatever the statement.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SqlQuery As String, Optional ByVal Commit As Boolean = False) As Integer Implements Priradex.Data.IConnection.ExecuteNonQuery
        'Do an ExecuteNonQuery without parameters 
        Return 0

    End Function

    Public Function ExecuteNonQuery(ByVal SqlQuery As String, _
                                    ByVal cFieldReturn As String, _
                                    Optional ByVal Commit As Boolean = False) As Decimal Implements Priradex.Data.IConnection.ExecuteNonQuery
        Return 0

    End Function

    Public Function ExecuteQuery(ByVal SqlQuery As String) As DataTable Implements Priradex.Data.IConnection.ExecuteQuery
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a new, empty SortedList for any query text.
    ''' </summary>
    Public Function SqlInterpreter(ByVal SqlQuery As String) As System.Collections.SortedList

        Dim sLstAnswer As New SortedList

        Return sLstAnswer

    End Function
    Public Function SplitQuery(ByVal SqlQuery As String, ByVal SqlWord As String) As SortedList
        'Taks the SqlWord in a query and split the FROM part (in all of its part FROM, JOIN, WHERE,HAVING,
        Dim sLst As New SortedList
        Dim aSqlParts() As String

        ' Both sides are upper-cased, so the keyword matches regardless of case; for example,
        ' "from" is found in "select * from t".
        If SqlQuery.ToUpper.Contains(SqlWord.ToUpper) Then
            aSqlParts = SqlQuery.ToUpper.Split(SqlWord.ToUpper)

        End If

        ' The returned list is the one created above, with no entries added.
        Return sLst

    End Function



    Public Function Open() As Boolean Implements Priradex.Data.IConnection.Open
        'Open connection with the database...no params
        Dim lOk As Boolean = False

        ' Directory.Exists answers False rather than throwing, so a missing folder makes Open fail
        ' quietly.
        lOk = Directory.Exists(cXmlRootPath)

        If lOk = True Then
            Try
                lOk = False
                ' Building a DirectoryInfo can throw for a path it rejects; the catch turns that
                ' into False instead of passing an exception to the caller.
                Dim DriveInfo As New DirectoryInfo(cXmlRootPath)
                lOk = True
            Catch oEx As Exception
                lOk = False

            End Try
        End If


        Return lOk

    End Function

    Public Function Open(ByVal cConnectionString As String) As Boolean Implements Priradex.Data.IConnection.Open
        'Do an Open connection with connection's string received
        Dim lOk As Boolean = False

        ' Set through the property so the path stays stored even when the open check then fails,
        ' and State keeps checking that same path.
        ConnectionString = cConnectionString

        lOk = Open()

        Return lOk

    End Function

    Public Function RollBack() As Boolean Implements Priradex.Data.IConnection.RollBack
        'Do a rollBack of last  transaction
        Return True

    End Function

    ''' <summary>
    ''' Reports success for any arguments without writing the stream anywhere.
    ''' </summary>
    Public Function SaveStream(cTable As String, cFieldBlob As String, cWhere As String, oStream As MemoryStream) As Boolean Implements Priradex.Data.IConnection.SaveStream
        Return True
    End Function

    ''' <summary>
    ''' Repeats Open's check rather than remembering its result, so the reported state changes if
    ''' the folder is created or removed.
    ''' </summary>
    Public ReadOnly Property State() As System.Data.ConnectionState Implements Priradex.Data.IConnection.State
        Get
            Dim cState As ConnectionState = ConnectionState.Closed
            Dim lOk As Boolean = False

            lOk = Directory.Exists(cXmlRootPath)

            If lOk = True Then
                Try
                    lOk = False
                    Dim DriveInfo As New DirectoryInfo(cXmlRootPath)
                    lOk = True
                Catch oEx As Exception
                    lOk = False

                End Try
            End If

            If lOk Then
                cState = ConnectionState.Open
            Else
                cState = ConnectionState.Closed
            End If

            Return cState
        End Get
    End Property

    Public Function TransactionInProgress() As Boolean Implements Priradex.Data.IConnection.TransactionInProgress
        'Indica se una transazione è in corso
        Return False
    End Function

    ''' <summary>
    ''' With an empty body, VB returns the default for the return type, here Nothing.
    ''' </summary>
    Public Function ExecuteQuery(SqlQuery As String, Parameters As clsParameters) As DataTable Implements IConnection.ExecuteQuery

    End Function

    ''' <summary>
    ''' Empty body, so VB returns the Decimal default of zero.
    ''' </summary>
    Public Function ExecuteNonQuery(SqlQuery As String, cFieldReturn As String, Parameters As clsParameters, Optional Commit As Boolean = False) As Decimal Implements IConnection.ExecuteNonQuery

    End Function

    ''' <summary>
    ''' Returns zero, the Integer default, since the body sets no result.
    ''' </summary>
    Public Function ExecuteNonQuery(SqlQuery As String, Parameters As clsParameters, Optional Commit As Boolean = False) As Integer Implements IConnection.ExecuteNonQuery
        'Do an ExecuteNonQuery with parameters
    End Function

    ''' <summary>
    ''' Always reads Nothing, and values assigned to it are discarded.
    ''' </summary>
    Public Property Transaction As Object Implements IConnection.Transaction
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    ''' <summary>
    ''' The class holds only a path string and a flag, so there is nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements IConnection.Dispose

    End Sub
End Class
End Namespace
