''' <summary>
''' The DataSet record set, built by hand.
''' </summary>
Public Class CRecordSetTests

    <Fact>
    Public Sub DataSetRecordSetMovesAndReadsFieldsByNameAndNumber()
        Dim oRS As New CRecordSet
        ' The rows live in Tables(0) of this DataSet record set.
        oRS.Tables.Add().Columns.Add("IDTEX", GetType(Object))
        oRS.Tables(0).Rows.Add(7)
        oRS.Tables(0).Rows.Add(DBNull.Value)
        Assert.True(oRS.MoveFirst())
        Assert.Equal(7, oRS.Fields("IDTEX").Value)
        Assert.Equal(7, oRS.Fields(0).Value)
        Assert.True(oRS.MoveNext())
        Assert.True(oRS.Fields(0).IsNull)
        ' MoveNext past the last row still returns True and sets EOF.
        Assert.True(oRS.MoveNext())
        Assert.True(oRS.EOF)
    End Sub

End Class
