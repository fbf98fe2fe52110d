''' <summary>
''' One field value of a row, with a separate flag for database null.
''' </summary>
Public Interface IFieldParameter
    Property Value() As Object
    Property IsNull() As Boolean

End Interface
