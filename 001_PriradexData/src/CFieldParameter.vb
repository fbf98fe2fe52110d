Public Class CFieldParameter
    Implements IFieldParameter
    Private oParameter As New Object

    ''' <summary>
    ''' Value and IsNull reach oParameter through late binding, because it is declared as Object.
    ''' </summary>
    Overridable Property Value() As Object Implements IFieldParameter.Value
        Get
            Return CType(oParameter.Value, Object)
        End Get
        Set(ByVal Value As Object)
            oParameter.Value = Value
        End Set
    End Property
    Overridable Property IsNull() As Boolean Implements IFieldParameter.IsNull
        Get
            Return oParameter.Value Is System.DBNull.Value
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property
End Class
