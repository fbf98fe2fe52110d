''' <summary>
''' Keeps an ordered list of clsParameter items for one command. Every Add overload ends in
''' Add(clsParameter), which appends the item and returns that same instance. The constructors add a
''' first item the same way. Duplicate names are not checked, and items keep the order in which they
''' were added.
''' </summary>
Public Class clsParameters
    Public Parameters As New List(Of clsParameter)

    Sub New()

    End Sub

    Sub New(ByVal oParameter As clsParameter)
        Add(oParameter)
    End Sub

    Sub New(ByVal Name As String, ByVal Value As Object)
        Add(Name, Value)
    End Sub

    Sub New(ByVal Name As String, ByVal Value As Object, ByVal Size As Integer)
        Add(Name, Value, Size)
    End Sub


    Function Add(ByVal oParameter As clsParameter) As clsParameter
        Parameters.Add(oParameter)
        Return oParameter
    End Function

    Function Add(ByVal Name As String, ByVal Value As Object) As clsParameter
        Dim oParameter As New clsParameter(Name, Value)
        Return Add(oParameter)
    End Function

    Function Add(ByVal Name As String, ByVal Value As Object, ByVal Size As Integer) As clsParameter
        Dim oParameter As New clsParameter(Name, Value, Size)
        Return Add(oParameter)
    End Function
End Class
