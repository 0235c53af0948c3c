Public Class ExtractTests
    Inherits BoschTcxFiles

    <Fact>
    Public Sub DistanceKeepsRisingReadingsAndOffsetsOneThatFallsBack()
        TPXBoschRead(WriteBoschFile("ride.tcx", "10:00:00", BoschPoint("10:00:00", "100.6"), BoschPoint("10:00:10", "100.6"),
                                    BoschPoint("10:00:20", "150.4"), BoschPoint("10:00:30", "20"), BoschPoint("10:00:40", "30"),
                                    BoschPoint("10:00:50", "")))
        ' As left by an earlier, longer file.
        TPX_BoschDistanceMeters(6) = 5000

        TPXBoschExtract()

        ' The point without a distance is marked -1 for the interpolation to fill.
        Assert.Equal({100.6, 100.6, 150.4, 170.4, 180.4, -1}, TPX_BoschDistanceMeters.Skip(1).Take(6).Select(Function(d) Math.Round(d, 6)))
        ' Only the point where the reading fell back loses cadence and speed.
        Assert.Equal({70, 70, 70, 0, 70}, TPX_BoschCadence.Skip(1).Take(5))
        Assert.Equal({5.0, 5.0, 5.0, 0, 5.0}, TPX_BoschSpeed.Skip(1).Take(5))
    End Sub

End Class
