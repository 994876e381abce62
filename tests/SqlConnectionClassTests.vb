''' <summary>
''' Checks how the connection class reports failure: Init gives False when nothing answers, a failed
''' query gives Nothing, and a failed execute gives 0.
''' </summary>
Public Class SqlConnectionClassTests
    <Fact>
    Public Sub InitFailsWhenNoServerAnswers()
        Assert.False(New SqlConnectionClass("test", "test", "localhost," & FreePort(), "Nowhere").Init)
    End Sub

    <Fact>
    Public Sub FailingQueryGivesNothingAndExecuteGivesRowsAffected()
        Dim Connection = UseNewDatabase()
        ' A failed query gives Nothing rather than throwing.
        Assert.Null(Connection.SQLQueryToDataset("SELECT * FROM NoSuchTable"))
        ' Two rows are inserted, so Execute returns 2.
        Assert.Equal(2, Connection.SQLExecute("INSERT INTO History (JobID, Message) VALUES (1, 'a'), (2, 'b')"))
        Assert.Equal(0, Connection.SQLExecute("DELETE FROM NoSuchTable"))
    End Sub
End Class
