Imports System.Data.OleDb

Public Class CFieldParameterMDB
    Implements IFieldParameter

    ''' <summary>
    ''' Value is reached through late binding on this object, so member lookup happens at run time.
    ''' </summary>
    Private oParameter As Object = New Object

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

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

End Class
