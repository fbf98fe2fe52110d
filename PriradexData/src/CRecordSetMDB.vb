' Adds a recordset-style cursor on top of a DataTable. The zero-based row index in nRecordPointer
' drives BOF, EOF, the Move methods and Fields, which reads values from the row under the cursor.
' ExecuteQuery fills the table and calls MoveFirst, so navigation starts at row 0.
Imports System.Data.OleDb

Public Class CRecordSetMDB
    Inherits DataTable
    Implements IRecordSet

    Private nRecordPointer As Decimal = 0
    Private nRecordCounter As Decimal = 0

    Public Overridable ReadOnly Property BOF() As Boolean Implements IRecordSet.BOF
        Get
            ' True only while the cursor is on row 0 of a non-empty table.
            Return RecordPointer = 0 And RecordCount > 0
        End Get
    End Property

    Public Overridable ReadOnly Property EOF() As Boolean Implements IRecordSet.EOF
        Get
            ' EOF means the cursor is on the last row, not past it. With 3 rows, EOF turns True at
            ' pointer 2 and MoveNext stops there, so a loop must handle the current row before
            ' testing EOF or it skips the last row.
            Return RecordPointer = RecordCount - 1 Or RecordCount = 0
        End Get
    End Property


    Public Overridable ReadOnly Property HasRows() As Boolean Implements IRecordSet.HasRows
        Get
            Return RecordCount > 0
        End Get
    End Property

    Public Overridable ReadOnly Property RecordCount() As Decimal Implements IRecordSet.RecordCount
        Get
            Return Math.Round(Convert.ToDecimal(Me.Rows.Count), 0)
        End Get
    End Property


    Public Overridable Property RecordPointer() As Decimal Implements IRecordSet.RecordPointer
        Get
            Return Math.Round(nRecordPointer, 0)
        End Get
        Set(ByVal Value As Decimal)
            ' Values are rounded to a whole index with Math.Round, which rounds halves to even, so
            ' 2.5 is stored as 2 and 3.5 as 4.
            nRecordPointer = Math.Round(Value, 0)
        End Set
    End Property

    Public Overridable Function Fields(ByVal FieldNumber As Integer) As IFieldParameter Implements IRecordSet.Fields
        ' Reads the row under the cursor. On an empty table Rows(0) throws, so check HasRows
        ' first.
        Dim oRow As DataRow = Me.Rows(Convert.ToInt32(RecordPointer))
        Dim oParm As IFieldParameter = New CFieldParameter()
        oParm.Value = oRow(FieldNumber)
        Return oParm
    End Function

    Public Overridable Function Fields(ByVal FieldName As String) As IFieldParameter Implements IRecordSet.Fields
        Dim oRow As DataRow = Me.Rows(Convert.ToInt32(RecordPointer))
        Dim oParm As IFieldParameter = New CFieldParameter()
        oParm.Value = oRow(FieldName)
        Return oParm
    End Function

    Public Overridable Function MoveFirst() As Boolean Implements IRecordSet.MoveFirst
        If RecordCount > 0 Then
            RecordPointer = 0
            Return True
        Else
            Return False
        End If
    End Function


    Public Overridable Function MoveLast() As Boolean Implements IRecordSet.MoveLast
        If RecordCount > 0 Then
            RecordPointer = RecordCount - 1
            Return True
        Else
            Return False
        End If
    End Function

    Public Overridable Function MoveNext() As Boolean Implements IRecordSet.MoveNext
        If Not EOF Then
            RecordPointer += 1
            Return True
        End If
        Return False
    End Function

    Public Overridable Function MovePrevius() As Boolean Implements IRecordSet.MovePrevius
        ' BOF is False on an empty table, so the HasRows test keeps the pointer from dropping
        ' below 0.
        If Not BOF And HasRows Then
            RecordPointer -= 1
            Return True
        End If
        Return False
    End Function

    Public Overridable Function Close() As Boolean Implements IRecordSet.Close
        ' Clears the rows and disposes the table; the method always returns True.
        Me.Clear()
        Me.Dispose()
        Return True
    End Function

    Public Overridable ReadOnly Property CurrentDataRows() As DataRowCollection Implements IRecordSet.CurrentDataRows
        Get
            Return Me.Rows
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentDataSet() As DataSet Implements IRecordSet.CurrentDataSet
        Get
            Return Me.DataSet
        End Get
    End Property
End Class
