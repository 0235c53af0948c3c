''' <summary>
''' Checks that GarminWriteFile writes ride2Garmin.tcx beside the input file and formats numbers
''' with a decimal point even when the current culture uses a comma.
''' </summary>
Public Class WriteTests
    Inherits BoschTcxFiles

    <Fact>
    Public Sub GarminWriteFileWritesBesideTheInputWithDecimalPoints()
        Dim Culture = Globalization.CultureInfo.CurrentCulture
        ' The de-DE culture writes 110.5 as 110,5, so this setting exposes any number formatting
        ' that depends on the culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        BoschFileName = IO.Path.Combine(Folder, "ride.tcx")
        TPX_BoschTotalTimeSeconds = 110.5
        TPX_BoschTrackPointCnt = 2
        For i = 1 To 2
            TPX_BoschTime(i) = "2026-05-01T10:00:0" & i & "Z"
            TPX_BoschLatitude(i) = 48.1234567
            TPX_BoschSpeed(i) = 5.25
        Next
        ' Heart rate is written only above 10.
        TPX_BoschHeartRateBpm(1) = 11
        TPX_BoschHeartRateBpm(2) = 10
        Try
            GarminWriteFile()
        Finally
            ' The culture is restored even if writing throws, so later tests see the original one.
            Globalization.CultureInfo.CurrentCulture = Culture
        End Try

        Dim ns As XNamespace = "http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2"
        Dim Garmin = XDocument.Load(IO.Path.Combine(Folder, "ride2Garmin.tcx"))
        Dim Points = Garmin.Descendants(ns + "Trackpoint").ToList()
        Assert.Equal("11", Points(0).Element(ns + "HeartRateBpm").Value)
        Assert.Null(Points(1).Element(ns + "HeartRateBpm"))
        Assert.Equal("110.5", Garmin.Descendants(ns + "TotalTimeSeconds").Single().Value)
        Assert.Equal("48.1234567", Points(0).Descendants(ns + "LatitudeDegrees").Single().Value)
        ' Speed is written with three decimals, so 5.25 comes out as 5.250.
        Assert.Equal("5.250", Points(0).Descendants().Single(Function(e) e.Name.LocalName = "Speed").Value)
    End Sub

End Class
