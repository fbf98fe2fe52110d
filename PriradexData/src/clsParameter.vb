''' <summary>
''' Holds one named value for a parameterized command. Size is -1 unless the three-argument
''' constructor supplies it.
''' </summary>
Public Class clsParameter
    Public Name As String = ""
    Public Value As Object = Nothing
    Public Size As Integer = -1

    Sub New()

    End Sub

    Sub New(ByVal Name As String, ByVal Value As Object)
        Me.New(Name, Value, -1)
    End Sub

    Sub New(ByVal Name As String, ByVal Value As Object, ByVal Size As Integer)
        Me.Name = Name
        Me.Value = Value
        Me.Size = Size
    End Sub

End Class
