''' <summary>
''' The cursor rules of CRecordSetOracle that the transfers' loops rest on.
''' </summary>
Public Class CRecordSetOracleTests

    Private Shared Function RecordSet(ParamArray values() As Object) As CRecordSetOracle
        ' Fills a record set in memory through its Columns and Rows, one row per value in an IDTEX
        ' column, so the cursor tests need no database.
        Dim oRS As New CRecordSetOracle
        oRS.Columns.Add("IDTEX", GetType(Object))
        For Each v As Object In values
            oRS.Rows.Add(v)
        Next
        Return oRS
    End Function

    <Fact>
    Public Sub EmptySetIsEofAndNotBofAndCannotMove()
        Dim oRS As IRecordSet = RecordSet()
        ' An empty set is EOF but not BOF, and every move returns False.
        Assert.True(oRS.EOF)
        Assert.False(oRS.BOF)
        Assert.False(oRS.HasRows)
        Assert.False(oRS.MoveFirst())
        Assert.False(oRS.MoveLast())
        Assert.False(oRS.MoveNext())
    End Sub

    <Fact>
    Public Sub MovesStopAtTheirBounds()
        Dim oRS As IRecordSet = RecordSet(1, 2, 3)
        Assert.True(oRS.MoveFirst())
        Assert.True(oRS.BOF)
        Assert.False(oRS.MovePrevius())
        Assert.Equal(0D, oRS.RecordPointer)

        Assert.True(oRS.MoveNext())
        Assert.True(oRS.MoveNext())
        Assert.False(oRS.EOF)
        ' MoveNext may step one past the last row: the pointer becomes 3 and EOF is set. After
        ' that it returns False.
        Assert.True(oRS.MoveNext())
        Assert.True(oRS.EOF)
        Assert.False(oRS.MoveNext())
        Assert.Equal(3D, oRS.RecordPointer)

        Assert.True(oRS.MoveLast())
        ' MoveLast comes back to index 2. MovePrevius from there lands on row 1, whose value is 2.
        Assert.Equal(2D, oRS.RecordPointer)
        Assert.False(oRS.EOF)
        Assert.True(oRS.MovePrevius())
        Assert.Equal(2, oRS.Fields("IDTEX").Value)
    End Sub

    <Fact>
    Public Sub FieldsByNameAndByNumberReadTheCurrentRowAndIsNullSeesDBNull()
        Dim oRS As IRecordSet = RecordSet(7, DBNull.Value)
        oRS.MoveFirst()
        Assert.Equal(7, oRS.Fields("idtex").Value)
        Assert.False(oRS.Fields("IDTEX").IsNull)
        Assert.Equal(7, oRS.Fields(0).Value)
        Assert.False(oRS.Fields(0).IsNull)
        oRS.MoveNext()
        ' A DBNull cell reports IsNull, whether looked up by name or by number.
        Assert.True(oRS.Fields("idtex").IsNull)
        Assert.True(oRS.Fields(0).IsNull)
    End Sub

End Class
