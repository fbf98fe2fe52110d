' Presents the first table of a DataSet as a cursor that can move both ways: a zero-based pointer
' into Tables(0).Rows decides BOF, EOF and which row Fields reads. The Move methods change only
' the pointer, and their Boolean says whether they moved. Fields then wraps the current row's item
' in a new CFieldParameter. Tables(0) must exist before any count or field is read.
Imports System

Public Class CRecordSet
    Inherits DataSet
    Implements IRecordSet

    ''' <summary>
    ''' Zero-based index of the current row in Tables(0).Rows. It is not reset when rows change, so
    ''' call MoveFirst after refilling.
    ''' </summary>
    Private nRecordPointer As Decimal = 0
    Private nRecordCounter As Decimal = 0

    'PROPERTIES

    ReadOnly Property RecordCount() As Decimal Implements IRecordSet.RecordCount
        Get
            Return Math.Round(CDec(Tables(0).Rows.Count), 0)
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
            ' True only on row 0 of a non-empty table, so on an empty table BOF is False while EOF
            ' is True.
            Return RecordPointer = 0 And RecordCount > 0
        End Get
    End Property
    ReadOnly Property EOF() As Boolean Implements IRecordSet.EOF
        Get
            ' EOF is the position one past the last row. Example with 3 rows: MoveFirst sets 0,
            ' and three MoveNext calls reach 1, 2 and 3. At 3, EOF is True, a fourth MoveNext
            ' returns False, and Fields would index a row that does not exist. An empty table is
            ' EOF at once.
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
            Return Me
        End Get
    End Property
    ReadOnly Property CurrentDataRows() As DataRowCollection Implements IRecordSet.CurrentDataRows
        Get
            Return Me.Tables(0).Rows
        End Get
    End Property

    'METHODS

    Function Fields(ByVal FieldNumber As Integer) As IFieldParameter Implements IRecordSet.Fields
        Dim oDataRow As DataRow
        oDataRow = Tables(0).Rows(CInt(RecordPointer))
        Return New CFieldParameter With {.Value = oDataRow.Item(FieldNumber)}
    End Function
    Function Fields(ByVal FieldName As String) As IFieldParameter Implements IRecordSet.Fields
        Dim oDataRow As DataRow
        Dim oFieldParameter As IFieldParameter
        oDataRow = Tables(0).Rows(CInt(RecordPointer))
        oFieldParameter = New CFieldParameter
        oFieldParameter.Value = oDataRow.Item(FieldName)
        Return oFieldParameter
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
        Else
            Return False
        End If
    End Function
    Public Overridable Function MovePrevius() As Boolean Implements IRecordSet.MovePrevius
        If Not BOF And HasRows Then
            RecordPointer -= 1
            Return True
        Else
            Return False
        End If
    End Function
    Public Overridable Function Close() As Boolean Implements IRecordSet.Close
        Clear()
        Dispose()
        Return True
    End Function

End Class
