' The module holds one activity in shared arrays, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConvertTests
    Inherits BoschTcxFiles

    <Fact>
    Public Sub ConvertBoschFilesWritesAGarminFileForEachChosenFile()
        ' The first ride has a point without heart rate and position, and a 90 s pause that gets
        ' 4 points. The second is shorter and earlier in the day.
        Dim FirstRide = WriteBoschFile("ride1.tcx", "10:00:00", BoschPoint("10:00:00", "0"), BoschPoint("10:00:10", "40", ""),
                                       BoschPoint("10:01:40", "80"), BoschPoint("10:01:50", "120"))
        Dim SecondRide = WriteBoschFile("ride2.tcx", "09:00:00", BoschPoint("09:00:00", "0"), BoschPoint("09:00:10", "40"),
                                        BoschPoint("09:00:20", "80"))
        BoschFileNames = New List(Of String) From {FirstRide, SecondRide}
        Dim Window = TPX_BoschToGarmin_Converter.My.Forms.TCX_Bosch2GarminConverter

        Window.ConvertBoschFiles()

        Dim ns As XNamespace = "http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2"
        For Each Ride In {(Name:="ride1", Start:="2026-05-01T10:00:00Z", Points:=8), (Name:="ride2", Start:="2026-05-01T09:00:00Z", Points:=3)}
            Dim Garmin = XDocument.Load(IO.Path.Combine(Folder, Ride.Name & "2Garmin.tcx"))
            Assert.Equal(Ride.Points, Garmin.Descendants(ns + "Trackpoint").Count())
            Assert.Equal(Ride.Start, Garmin.Descendants(ns + "Id").Single().Value)
            Assert.Equal(Ride.Start, Garmin.Descendants(ns + "Lap").Single().Attribute("StartTime").Value)
            Assert.Equal("512", Garmin.Descendants(ns + "Calories").Single().Value)
        Next
        Assert.Equal("3", Window.TextBoxAnzahlTrackPunkte.Text)
        Assert.Equal(IO.Path.Combine(Folder, "ride22Garmin.tcx"), Window.TextBox_OutputFileName.Text)
    End Sub

End Class
