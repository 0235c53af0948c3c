''' <summary>
''' Writes small Bosch-style TCX files for the tests: one tag a line and the summary within the
''' first 16 lines, as TPXBoschExtract expects. Each test gets its own temporary folder.
''' </summary>
Public MustInherit Class BoschTcxFiles
    Implements IDisposable

    Protected ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' Writes Name into Folder, with Id and Lap StartTime at StartTime (hh:mm:ss), and returns its path.
    ''' </summary>
    Protected Function WriteBoschFile(Name As String, StartTime As String, ParamArray TrackPoints As String()()) As String
        Dim Lines As New List(Of String) From {
            "<?xml version=""1.0"" encoding=""UTF-8""?>",
            "<TrainingCenterDatabase xmlns=""http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2"">",
            "<Activities>", "<Activity Sport=""Biking"">",
            "<Id>2026-05-01T" & StartTime & "Z</Id>",
            "<Lap StartTime=""2026-05-01T" & StartTime & "Z"">",
            "<TotalTimeSeconds>110.5</TotalTimeSeconds>", "<DistanceMeters>500.5</DistanceMeters>",
            "<MaximumSpeed>8.5</MaximumSpeed>", "<Calories>512</Calories>",
            "<AverageHeartRateBpm>", "<Value>120</Value>", "</AverageHeartRateBpm>",
            "<MaximumHeartRateBpm>", "<Value>150</Value>", "</MaximumHeartRateBpm>",
            "<Track>"}
        For Each TrackPoint In TrackPoints
            Lines.AddRange(TrackPoint)
        Next
        Lines.AddRange({"</Track>", "</Lap>", "</Activity>", "</Activities>", "</TrainingCenterDatabase>"})
        Dim FName = IO.Path.Combine(Folder, Name)
        IO.File.WriteAllLines(FName, Lines)
        Return FName
    End Function

    ''' <summary>
    ''' One track point at Time (hh:mm:ss), with cadence 70 and speed 5. An empty Distance leaves out
    ''' the distance, and an empty HeartRate heart rate and position.
    ''' </summary>
    Protected Shared Function BoschPoint(Time As String, Distance As String, Optional HeartRate As String = "110") As String()
        Dim Lines As New List(Of String) From {"<Trackpoint>", "<Time>2026-05-01T" & Time & "Z</Time>"}
        If HeartRate <> "" Then Lines.AddRange({"<Position>", "<LatitudeDegrees>48.1</LatitudeDegrees>", "<LongitudeDegrees>11.5</LongitudeDegrees>", "</Position>"})
        Lines.Add("<AltitudeMeters>520.5</AltitudeMeters>")
        If Distance <> "" Then Lines.Add("<DistanceMeters>" & Distance & "</DistanceMeters>")
        If HeartRate <> "" Then Lines.AddRange({"<HeartRateBpm>", "<Value>" & HeartRate & "</Value>", "</HeartRateBpm>"})
        Lines.AddRange({"<Cadence>70</Cadence>", "<Extensions>", "<TPX xmlns=""http://www.garmin.com/xmlschemas/ActivityExtension/v2"">",
                        "<Speed>5.0</Speed>", "<Watts>150</Watts>", "</TPX>", "</Extensions>", "</Trackpoint>"})
        Return Lines.ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

End Class
