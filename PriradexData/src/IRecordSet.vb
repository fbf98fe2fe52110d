' Cursor-style view over query results held in a DataSet, moved with the Move functions and read
' field by field through IFieldParameter.
Imports System.Data

Public Interface IRecordSet
    ReadOnly Property HasRows() As Boolean
    ReadOnly Property EOF() As Boolean
    ReadOnly Property BOF() As Boolean
    ReadOnly Property RecordCount() As Decimal
    ''' <summary>
    ''' Decimal like RecordCount, and settable so a caller can jump the cursor to a position
    ''' directly.
    ''' </summary>
    Property RecordPointer() As Decimal
    ReadOnly Property CurrentDataSet() As DataSet
    ReadOnly Property CurrentDataRows() As DataRowCollection

    Function MoveFirst() As Boolean
    Function MoveLast() As Boolean
    Function MoveNext() As Boolean
    Function MovePrevius() As Boolean
    Function Fields(FieldName As String) As IFieldParameter
    Function Fields(FieldNumber As Integer) As IFieldParameter
    Function Close() As Boolean

End Interface
