Imports System.Data.OleDb

Public Class CFieldParameterMDB
    Implements IFieldParameter

    ''' <summary>
    ''' Holds the value in an OleDbParameter, as the Oracle driver does in an OracleParameter.
    ''' </summary>
    Private oParameter As OleDbParameter = New OleDbParameter

    Public Overridable Property Value() As Object Implements IFieldParameter.Value
        Get
            Return oParameter.Value
        End Get
        Set(ByVal Value As Object)
            oParameter.Value = Value
        End Set
    End Property

    Public Property IsNull() As Boolean Implements IFieldParameter.IsNull
        Get
            Return oParameter.Value Is System.DBNull.Value
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

End Class
