' A DataTable that is its own cursor. It uses the same zero-based pointer logic as CRecordSet, but
' over this table's Rows, and Fields wraps values in CFieldParameterOracle. The ExecuteQuery
' methods of CConnectionOracle fill one and move it to the first row.
Imports System

Namespace oracle
<System.Diagnostics.DebuggerStepThrough()> Public Class CRecordSetOracle
    Inherits System.Data.DataTable
    Implements IRecordSet

    ''' <summary>
    ''' Index into Rows. Valid row positions run from 0 to RecordCount - 1, and RecordCount itself
    ''' marks EOF.
    ''' </summary>
    Private nRecordPointer As Decimal = 0


    ReadOnly Property RecordCount() As Decimal Implements IRecordSet.RecordCount
        Get
            Return Math.Round(CDec(Rows.Count), 0)
        End Get
    End Property
    Property RecordPointer() As Decimal Implements IRecordSet.RecordPointer
        Get
            Return nRecordPointer
        End Get
        Set(ByVal Value As Decimal)
            nRecordPointer = Value
        End Set
    End Property
    ReadOnly Property BOF() As Boolean Implements IRecordSet.BOF
        Get
            Return RecordPointer = 0 And RecordCount > 0
        End Get
    End Property
    ReadOnly Property EOF() As Boolean Implements IRecordSet.EOF
        Get
            Return RecordPointer = RecordCount Or RecordCount = 0
        End Get
    End Property
    ReadOnly Property HasRows() As Boolean Implements IRecordSet.HasRows
        Get
            Return RecordCount > 0
        End Get
    End Property
    ReadOnly Property CurrentDataSet() As DataSet Implements IRecordSet.CurrentDataSet
        Get
            ' Returns the DataSet this table belongs to, which is Nothing while the table has not
            ' been added to one.
            Return MyBase.DataSet
        End Get
    End Property
    ReadOnly Property CurrentDataRows() As DataRowCollection Implements IRecordSet.CurrentDataRows
        Get
            Return Rows
        End Get
    End Property
    <System.Diagnostics.DebuggerStepThrough()> Public Function Fields(ByVal FieldNumber As Integer) As IFieldParameter Implements IRecordSet.Fields
        Dim oDataRow As DataRow
        ' Reads the row at the pointer. At EOF the pointer equals Rows.Count and there is no row
        ' at that index, so call Fields only while EOF is False.
        oDataRow = Rows(CInt(RecordPointer))
        Return New CFieldParameterOracle With {.Value = oDataRow.Item(FieldNumber)}
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Function Fields(ByVal FieldName As String) As IFieldParameter Implements IRecordSet.Fields
        Dim oDataRow As DataRow
        Dim oFieldParameter As IFieldParameter
        oDataRow = Rows(CInt(RecordPointer))
        oFieldParameter = New CFieldParameterOracle
        oFieldParameter.Value = oDataRow.Item(FieldName)
        Return oFieldParameter
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function MoveFirst() As Boolean Implements IRecordSet.MoveFirst
        If RecordCount > 0 Then
            RecordPointer = 0
            Return True
        Else
            Return False
        End If
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function MoveLast() As Boolean Implements IRecordSet.MoveLast
        If RecordCount > 0 Then
            ' Example: with 5 rows the pointer goes to 4, the last row. EOF stays False until
            ' MoveNext takes the pointer to 5.
            RecordPointer = RecordCount - 1
            Return True
        Else
            Return False
        End If
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function MoveNext() As Boolean Implements IRecordSet.MoveNext
        If Not EOF Then
            RecordPointer += 1
            Return True
        Else
            Return False
        End If
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function MovePrevius() As Boolean Implements IRecordSet.MovePrevius
        ' From pointer 0, BOF is True and nothing moves. From EOF, where the pointer equals the
        ' count, one step lands on the last row.
        If Not BOF And HasRows Then
            RecordPointer -= 1
            Return True
        Else
            Return False
        End If
    End Function
    <System.Diagnostics.DebuggerStepThrough()> Public Overridable Function Close() As Boolean Implements IRecordSet.Close
        ' Clear drops the rows before Dispose, so the object holds no data afterwards.
        Clear()
        Dispose()
        Return True
    End Function
End Class
End Namespace
