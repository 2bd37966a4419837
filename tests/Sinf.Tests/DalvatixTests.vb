Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Data

Public Class DalvatixTests

    <Fact>
    Public Sub AddGenericRowG_CopiesTheRowAndNumbersItFromOne()
        Dim dt As New DataTable()
        dt.Columns.Add("NUM_DOC", GetType(Integer))
        dt.Columns.Add("NOMBRE", GetType(String))
        dt.Rows.Add(7, "uno")
        dt.Rows.Add(9, "dos")

        Dim copy = New CLS_gMaestraDAL().AddGenericRowG(dt, 1)

        Assert.Equal("dos", copy("NOMBRE"))
        Assert.Equal(2, copy("NUM_DOC"))
        Assert.Equal(2, dt.Rows.Count)
    End Sub

End Class
