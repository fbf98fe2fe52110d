Public Class CFieldParameter
    Implements IFieldParameter
    Private oParameter As Object = System.DBNull.Value

    ''' <summary>
    ''' oParameter holds the value itself; IsNull tells whether it is DBNull.
    ''' </summary>
    Overridable Property Value() As Object Implements IFieldParameter.Value
        Get
            Return oParameter
        End Get
        Set(ByVal Value As Object)
            oParameter = Value
        End Set
    End Property
    Overridable Property IsNull() As Boolean Implements IFieldParameter.IsNull
        Get
            Return oParameter Is System.DBNull.Value
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property
End Class
