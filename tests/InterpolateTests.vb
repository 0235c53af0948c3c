''' <summary>
''' Checks the gap filling and pause padding done on the module's shared track arrays, which use
''' indices 1 to TPX_BoschTrackPointCnt and mark a missing reading with -1. Each test sets the count
''' and the arrays directly instead of reading a file, then calls TPXBoschInterpolate or
''' TPXBoschInsertBreak and compares the slices it expects.
''' </summary>
Public Class InterpolateTests

    <Fact>
    Public Sub InterpolateFillsLeadingInnerAndTrailingGaps()
        TPX_BoschTrackPointCnt = 9
        For i = 1 To 9
            ' Points are 10 s apart, from 36010 to 36090 seconds, so interpolating over time is
            ' also even over index.
            TPX_BoschTimeSecond(i) = 36000 + 10 * i
            TPX_BoschCadence(i) = -1
        Next
        TPX_BoschCadence(3) = 100
        TPX_BoschCadence(7) = 120
        Dim Fields = {TPX_BoschHeartRateBpm, TPX_BoschAltitude, TPX_BoschLatitude, TPX_BoschLongitude, TPX_BoschSpeed, TPX_BoschWatts, TPX_BoschDistanceMeters}
        For Each Field In Fields
            For i = 1 To 9
                Field(i) = -1
            Next
            Field(3) = 100
            Field(7) = 120
        Next

        TPXBoschInterpolate()

        ' Between the known points 3 and 7, which are 40 s apart, heart rate climbs 20, so each 10
        ' s step adds 5. Points before the first known value and after the last one take the
        ' nearest known value.
        Assert.Equal({100.0, 100, 100, 105, 110, 115, 120, 120, 120}, TPX_BoschHeartRateBpm.Skip(1).Take(9))
        Assert.Equal(110, TPX_BoschCadence(5))
        ' Point 5 lies halfway between 3 and 7, so every field, cadence included, gets the
        ' midpoint 110.
        Assert.All(Fields, Sub(Field) Assert.Equal(110.0, Field(5)))

        ' A field with no value at any point is left at -1.
        For i = 1 To 9
            TPX_BoschWatts(i) = -1
        Next
        TPXBoschInterpolate()
        Assert.All(TPX_BoschWatts.Skip(1).Take(9), Sub(Watts) Assert.Equal(-1.0, Watts))

        ' Position and altitude can be negative: only -1 itself is a gap.
        Dim Signed = {TPX_BoschLatitude, TPX_BoschLongitude, TPX_BoschAltitude}
        For Each Field In Signed
            For i = 1 To 9
                ' The expression -0.5 - i runs from -1.5 to -9.5 and never equals -1, so only
                ' point 5 is a gap. It is filled with -5.5, halfway between -4.5 and -6.5.
                Field(i) = -0.5 - i
            Next
            Field(5) = -1
        Next
        TPXBoschInterpolate()
        Assert.All(Signed, Sub(Field) Assert.Equal({-1.5, -2.5, -3.5, -4.5, -5.5, -6.5, -7.5, -8.5, -9.5}, Field.Skip(1).Take(9)))
    End Sub

    <Fact>
    Public Sub InsertBreakFillsAPauseOver60sWithIdlePoints()
        ' The points come 90 s, 60 s, 70 s and 80 s apart.
        TPX_BoschTrackPointCnt = 5
        Dim Times = {"2026-05-01T10:59:50Z", "2026-05-01T11:01:20Z", "2026-05-01T11:02:20Z", "2026-05-01T11:03:30Z", "2026-05-01T11:04:50Z"}
        ' These are seconds since midnight for the times above: 10:59:50 is 36000 + 3540 + 50 =
        ' 39590.
        Dim Seconds = {39590, 39680, 39740, 39810, 39890}
        For i = 1 To 5
            TPX_BoschTime(i) = Times(i - 1)
            TPX_BoschTimeSecond(i) = Seconds(i - 1)
            TPX_BoschCadence(i) = 70
            TPX_BoschSpeed(i) = 5
            TPX_BoschWatts(i) = 150
            TPX_BoschLatitude(i) = 48 + i
            TPX_BoschLongitude(i) = 11 + i
            TPX_BoschHeartRateBpm(i) = 100 + i
            TPX_BoschAltitude(i) = 500 + i
            TPX_BoschDistanceMeters(i) = 1000 * i
        Next

        TPXBoschInsertBreak()

        ' Gaps over 60 s get a point every 20 s. The 90 s gap gives 4 points, the 60 s gap none,
        ' and the 70 s and 80 s gaps 3 each, so 5 + 4 + 3 + 3 = 15.
        Assert.Equal(15, TPX_BoschTrackPointCnt)
        Assert.Equal({"2026-05-01T10:59:50Z", "2026-05-01T11:00:10Z", "2026-05-01T11:00:30Z", "2026-05-01T11:00:50Z",
                      "2026-05-01T11:01:10Z", "2026-05-01T11:01:20Z", "2026-05-01T11:02:20Z"}, TPX_BoschTime.Skip(1).Take(7))
        ' Idle points come only before the next point, so times keep rising.
        Assert.Equal({39590, 39610, 39630, 39650, 39670, 39680, 39740, 39760, 39780, 39800, 39810, 39830, 39850, 39870, 39890},
                     TPX_BoschTimeSecond.Skip(1).Take(15))
        ' Idle points: no motion, everything else held from the point before the pause.
        For i = 2 To 5
            Assert.Equal({0.0, 0, 0, 49, 12, 101, 501, 1000},
                         {TPX_BoschCadence(i), TPX_BoschSpeed(i), TPX_BoschWatts(i), TPX_BoschLatitude(i), TPX_BoschLongitude(i),
                          TPX_BoschHeartRateBpm(i), TPX_BoschAltitude(i), TPX_BoschDistanceMeters(i)})
        Next
        ' The original second and third points move to indices 6 and 7 and keep their distances.
        Assert.Equal({2000.0, 3000}, TPX_BoschDistanceMeters.Skip(6).Take(2))
    End Sub

End Class
