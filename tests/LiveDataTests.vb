''' <summary>
''' Publishes stored job values into the program's live data for a site, with unit and threshold
''' colour, and checks the threshold bands at their edges.
''' </summary>
Public Class LiveDataTests
    <Fact>
    Public Sub StoredValueIsPublishedWithUnitAndThresholdAndPlaceholdersOtherwise()
        Dim Connection = UseNewDatabase()
        AddJob(Connection, 5, 5, 1, "")
        Connection.SQLExecute("INSERT INTO Samples_1 (SourceID, Value) VALUES (5, 734.56)")
        UseSiteRD(5)
        Program.LornetraApiLiveConfiguration.Jobs(0).El = CreateNullLiveApiJob()
        Program.LornetraApiLiveConfiguration.Jobs(0).Varme = New teltevel_job With {.JobId = 99, .enhed = "kW"}
        TelteVelDataGetter()
        Dim RD = Program.LiveData.Single()
        ' 734.56 is shown rounded to 735, and it lies between 500 and 1000, so it is orange.
        Assert.Equal({"735", "m3/h", "ORANGE"}, {RD.Biogas.Flowdata, RD.Biogas.Enhed, RD.Biogas.Threshold})
        ' El has the null job, and job 99 has no stored value, so both show a dash.
        Assert.Equal({"-", "-"}, {RD.El.Flowdata, RD.Varme.Flowdata})

        Connection.SQLExecute("UPDATE Samples_1 SET Value = 120 WHERE SourceID = 5")
        TelteVelDataGetter()
        ' The second read updates the same object in place instead of building a new one.
        Assert.Same(RD, Program.LiveData.Single())
        ' 120 lies below 500, so it turns green.
        Assert.Equal({"120", "GREEN"}, {RD.Biogas.Flowdata, RD.Biogas.Threshold})
    End Sub

    <Fact>
    Public Sub ThresholdBandsAndTheirEdges()
        ' With every bound zero, a value is green.
        Assert.Equal("GREEN", getThreshold(5000, 0, 0, 0, 0, 0))
        Assert.Equal("GREEN", getThreshold(0, 0, 500, 500, 1000, 1000))
        ' A value on an edge falls in the higher band: 500 is orange and 1000 is red. A value
        ' below zero is red.
        Assert.Equal("ORANGE", getThreshold(500, 0, 500, 500, 1000, 1000))
        Assert.Equal("RED", getThreshold(1000, 0, 500, 500, 1000, 1000))
        Assert.Equal("RED", getThreshold(-1, 0, 500, 500, 1000, 1000))
    End Sub
End Class
