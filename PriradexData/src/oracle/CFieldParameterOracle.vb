' Carries one field value read from a CRecordSetOracle row, stored in the Value of an
' OracleParameter that each instance creates for itself. IsNull compares that value with DBNull,
' and assigning IsNull changes nothing.
Namespace oracle
<System.Diagnostics.DebuggerStepThrough()> Public Class CFieldParameterOracle
    Implements IFieldParameter
    Private oParameter As New OracleClient.OracleParameter


    Overridable Property Value() As Object Implements IFieldParameter.Value
        Get
            Return oParameter.Value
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
End Namespace
