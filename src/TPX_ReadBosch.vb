''' <summary>
''' Reads a TCX training file line by line, parses its lap summary and every trackpoint into shared
''' module-level arrays, repairs the track and writes it out as a new TCX file with Garmin schema
''' namespaces and Garmin's extension element for speed and power. The steps must run in the order
''' TPXBoschRead, TPXBoschExtract, TPXBoschInterpolate, GarminWriteFile, because each works on what
''' the previous one left in these arrays. The trackpoint arrays run in parallel and are 1-based:
''' TPX_BoschTrackPointCnt is the number of filled slots, and -1 marks a value the file did not
''' supply. Parsing is line based and expects each tag on its own line, with heart-rate numbers on
''' the line after their opening tag. Extraction and writing also put progress text into text boxes
''' on the TCX_Bosch2GarminConverter form.
''' </summary>
Module TPX_ReadBosch
    'Global variable
    Public BoschTPXFileLength As Integer
    ''' <summary>
    ''' Raw lines of the input file, stored from index 1, so index 0 is never filled. The array is
    ''' not cleared between reads, so entries past the current file's length can still hold lines
    ''' from an earlier, longer file.
    ''' </summary>
    Public str_BoschTPXFile(360000) As String

    ''' <summary>
    ''' Per-trackpoint values, all indexed by the same trackpoint number from 1 to
    ''' TPX_BoschTrackPointCnt. TPX_BoschTime keeps the 20-character timestamp text as read, and
    ''' TPX_BoschTimeSecond holds the same time as seconds since the start of its day.
    ''' </summary>
    Public TPX_BoschTime(36000) As String
    Public TPX_BoschTimeSecond(36000) As Integer
    Public TPX_BoschCadence(36000) As Integer
    ''' <summary>
    ''' Numeric fields are set to -1 for every new trackpoint in TPXBoschExtract, so -1 means the
    ''' point had no such tag until the interpolation routines replace it.
    ''' </summary>
    Public TPX_BoschSpeed(36000) As Double
    Public TPX_BoschWatts(36000) As Double
    Public TPX_BoschLatitude(36000) As Double
    Public TPX_BoschLongitude(36000) As Double
    Public TPX_BoschHeartRateBpm(36000) As Double
    Public TPX_BoschAltitude(36000) As Double
    Public TPX_BoschDistanceMeters(36000) As Double
    ''' <summary>
    ''' Set True once any measured tag is found inside the point, so a point with only a Time tag
    ''' stays False; TPXBoschInsertBreak copies it along with the other fields.
    ''' </summary>
    Public TPX_BoschTrackPointValid(36000) As Boolean
    ''' <summary>
    ''' Lap summary values, parsed only from the first 16 lines of the file and written back
    ''' unchanged in the lap header of the output.
    ''' </summary>
    Public TPX_BoschTotalTimeSeconds As Double
    Public TPX_BoschDistanceMetersMax As Double
    Public TPX_BoschMaximumSpeed As Double
    Public TPX_BoschCalories As Double
    Public TPX_BoschAverageHeartRateBpm As Double
    Public TPX_BoschMaximumHeartRateBpm As Double
    Public TPX_BoschLapStartTime As String
    Public TPX_BoschID As String
    ''' <summary>
    ''' Number of trackpoints found by TPXBoschExtract. TPXBoschInsertBreak raises it for each
    ''' inserted pause point, and every later loop runs from 1 to this value.
    ''' </summary>
    Public TPX_BoschTrackPointCnt As Integer

    ''' <summary>
    ''' Input path that GarminWriteFile uses to build the output name; TPXBoschRead takes its path
    ''' as a parameter and does not set this.
    ''' </summary>
    Public BoschFileName As String
    Public BoschFileNames As List(Of String)

    ''' <summary>
    ''' Copies the file into str_BoschTPXFile, one line per entry starting at index 1, and records
    ''' BoschTPXFileLength for TPXBoschExtract.
    ''' </summary>
    Public Sub TPXBoschRead(FName As String)

        'Write Original File to Array
        Dim FNrReadTCX As Short = FreeFile()
        FileOpen(FNrReadTCX, FName, OpenMode.Input, OpenAccess.Read)
        Dim zaehler As Integer = 1
        ' The body runs before EOF is tested, so the first line is read without a check.
        Do
            str_BoschTPXFile(zaehler) = LineInput(FNrReadTCX) 'Write Original File to Array
            zaehler += 1
        Loop Until EOF(FNrReadTCX)
        ' zaehler is one past the last stored line here. Example: a 3-line file fills indices 1 to
        ' 3 and leaves zaehler at 4, so BoschTPXFileLength is 4.
        BoschTPXFileLength = zaehler
        FileClose(FNrReadTCX)

    End Sub

    ''' <summary>
    ''' Makes two passes over the stored lines. A fixed scan of the head picks up the lap totals,
    ''' then a walk turns each Trackpoint element into one entry of the trackpoint arrays and sets
    ''' TPX_BoschTrackPointCnt when it reaches BoschTPXFileLength.
    ''' </summary>
    Public Sub TPXBoschExtract()
        Dim zaehler As Integer
        Dim i As Integer
        Dim zaehlerb As Integer
        Dim position As Integer
        'Find Global Bosch Highlight Data
        For zaehler = 1 To 16
            If str_BoschTPXFile(zaehler).Contains("<TotalTimeSeconds>") Then
                position = InStr(str_BoschTPXFile(zaehler), ">")
                ' Val reads the number right after the first '>', stops at the '<' of the closing
                ' tag and always uses '.' as the decimal point. Example:
                ' '<TotalTimeSeconds>3600.5</TotalTimeSeconds>' gives 3600.5, and text that does
                ' not start with a number gives 0.
                TPX_BoschTotalTimeSeconds = Val(Mid(str_BoschTPXFile(zaehler), position + 1))
            End If
            If str_BoschTPXFile(zaehler).Contains("<DistanceMeters>") Then
                position = InStr(str_BoschTPXFile(zaehler), ">")
                ' A DistanceMeters tag inside a trackpoint also matches if it falls within the
                ' first 16 lines, and the last match in this range overwrites the earlier ones.
                TPX_BoschDistanceMetersMax = Val(Mid(str_BoschTPXFile(zaehler), position + 1))
            End If
            If str_BoschTPXFile(zaehler).Contains("<MaximumSpeed>") Then
                position = InStr(str_BoschTPXFile(zaehler), ">")
                TPX_BoschMaximumSpeed = Val(Mid(str_BoschTPXFile(zaehler), position + 1))
            End If
            If str_BoschTPXFile(zaehler).Contains("<Calories>") Then
                position = InStr(str_BoschTPXFile(zaehler), ">")
                TPX_BoschCalories = Val(Mid(str_BoschTPXFile(zaehler), position + 1))
            End If
            If str_BoschTPXFile(zaehler).Contains("<AverageHeartRateBpm") Then
                ' The heart-rate summary tags wrap a Value element, and the number is read from
                ' the next line, so this expects '<Value>' on its own line right after the opening
                ' tag; the test leaves out '>', so attributes on the tag still match.
                position = InStr(str_BoschTPXFile(zaehler + 1), ">")
                TPX_BoschAverageHeartRateBpm = Val(Mid(str_BoschTPXFile(zaehler + 1), position + 1))
            End If
            If str_BoschTPXFile(zaehler).Contains("<MaximumHeartRateBpm") Then
                position = InStr(str_BoschTPXFile(zaehler + 1), ">")
                TPX_BoschMaximumHeartRateBpm = Val(Mid(str_BoschTPXFile(zaehler + 1), position + 1))
            End If
            If str_BoschTPXFile(zaehler).Contains("<Id>") Then
                position = InStr(str_BoschTPXFile(zaehler), ">")
                ' Exactly 20 characters after '>' are taken, so a longer Id is cut off and a
                ' shorter one keeps whatever follows it on the line, such as the closing tag.
                TPX_BoschID = Mid(str_BoschTPXFile(zaehler), position + 1, 20)
            End If
            If str_BoschTPXFile(zaehler).Contains("<Lap StartTime") Then
                ' The start time is an attribute, so the value begins two characters after '=' to
                ' skip the opening quote, and 20 characters are taken. This uses the first '=' on
                ' the line, so no other attribute may come before StartTime.
                position = InStr(str_BoschTPXFile(zaehler), "=")
                TPX_BoschLapStartTime = Mid(str_BoschTPXFile(zaehler), position + 2, 20)
            End If
        Next
        'Find Single Trackpoint Values
        zaehler = 1
        ' zaehlerb counts trackpoints and is the index written into all trackpoint arrays.
        zaehlerb = 0
        Dim hh As String
        Dim mm As String
        Dim ss As String
        ' anzahlpunkte only counts points for the progress box.
        Dim anzahlpunkte = 0
        Dim distanzkorrektur As Double = 0 'Akkumulation der Distanzkorrekturen
        Dim altdist As Double = 0

        Do
            zaehler += 1

            ' Leaving here on reaching BoschTPXFileLength is the normal end, and the count stored
            ' now is what all later steps use.
            If zaehler >= BoschTPXFileLength Then
                TPX_BoschTrackPointCnt = zaehlerb
                Exit Sub
            End If

            ' '</Trackpoint>' does not contain '<Trackpoint>', so only opening tags start a new
            ' point. zaehler is not moved past the element, so its inner lines are tested again on
            ' later passes but never match.
            If str_BoschTPXFile(zaehler).Contains("<Trackpoint>") Then

                i = zaehler
                zaehlerb += 1
                ' i ends on the line of the matching closing tag, and the fields are then read
                ' only from the lines strictly between the two tags.
                Do
                    i += 1
                Loop Until str_BoschTPXFile(i).Contains("</Trackpoint>")

                'Init Trackpoint
                TPX_BoschSpeed(zaehlerb) = -1
                ' Every field starts at -1, so a tag missing from this point is left as a gap for
                ' the interpolation routines instead of keeping a value from an earlier file.
                TPX_BoschWatts(zaehlerb) = -1
                TPX_BoschCadence(zaehlerb) = -1
                TPX_BoschLatitude(zaehlerb) = -1
                TPX_BoschLongitude(zaehlerb) = -1
                TPX_BoschHeartRateBpm(zaehlerb) = -1
                TPX_BoschAltitude(zaehlerb) = -1
                TPX_BoschDistanceMeters(zaehlerb) = -1
                TPX_BoschTrackPointValid(zaehlerb) = False
                ' Profilwechsel records whether this point's distance fell back and got a new
                ' offset.
                Dim Profilwechsel = False

                anzahlpunkte += 1
                ' Progress is shown on the form while parsing, and DoEvents lets the form repaint
                ' during this long loop.
                TCX_Bosch2GarminConverter.TextBoxAnzahlTrackPunkte.Text = CStr(anzahlpunkte)
                Application.DoEvents()

                ' Tags are matched by substring, so each must be on its own line; a line holding
                ' two tags would fill both, but only from the first '>' on it.
                For zaehlerc = zaehler + 1 To i - 1
                    If str_BoschTPXFile(zaehlerc).Contains("<Time>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        TPX_BoschTime(zaehlerb) = Mid(str_BoschTPXFile(zaehlerc), position + 1, 20)
                        ' The offsets assume the ISO form with 'T' between date and time. The
                        ' value starts at position+1, so hours are its characters 12 to 13,
                        ' minutes 15 to 16 and seconds 18 to 19.
                        hh = Mid(str_BoschTPXFile(zaehlerc), position + 12, 2)
                        mm = Mid(str_BoschTPXFile(zaehlerc), position + 15, 2)
                        ss = Mid(str_BoschTPXFile(zaehlerc), position + 18, 2)
                        ' Seconds since the start of the timestamp's day, with the date part
                        ' unused. Example: a time of 10:05:30 gives 10*3600 + 5*60 + 30 = 36330.
                        TPX_BoschTimeSecond(zaehlerb) = Val(hh) * 3600 + Val(mm) * 60 + Val(ss)
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<Speed>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        TPX_BoschSpeed(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1))
                        ' Any measured tag marks the point valid, but a Time tag alone does not.
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<Watts>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        TPX_BoschWatts(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1))
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<Cadence>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        TPX_BoschCadence(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1))
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<HeartRateBpm") Then
                        ' As with the lap heart-rate tags, the number is on the following line
                        ' inside Value.
                        position = InStr(str_BoschTPXFile(zaehlerc + 1), ">")
                        TPX_BoschHeartRateBpm(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc + 1), position + 1))
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<LatitudeDegrees>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        ' Val gives a signed Double, so southern or western coordinates come out
                        ' negative; the latitude and longitude fills then treat only exactly -1 as
                        ' missing.
                        TPX_BoschLatitude(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1))
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<LongitudeDegrees>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        TPX_BoschLongitude(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1))
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<AltitudeMeters>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        TPX_BoschAltitude(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1))
                        TPX_BoschTrackPointValid(zaehlerb) = True
                    End If
                    If str_BoschTPXFile(zaehlerc).Contains("<DistanceMeters>") Then
                        position = InStr(str_BoschTPXFile(zaehlerc), ">")
                        ' A profile change restarts the file's distance counter. distanzkorrektur
                        ' is the offset added to every later reading, and altdist is the highest
                        ' corrected distance so far. When a reading falls below altdist, the
                        ' offset becomes altdist. Example: altdist 5000 and a raw reading of 40
                        ' give 40 < 5000, so distanzkorrektur becomes 5000 and the point stores
                        ' 5040. Later readings keep that offset, so the distance keeps rising.
                        TPX_BoschDistanceMeters(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1)) + distanzkorrektur
                        'Korrektur der Distanz bei Profilwechsel, d.h. Distanz bleibt konstant
                        If TPX_BoschDistanceMeters(zaehlerb) > altdist Then
                            altdist = TPX_BoschDistanceMeters(zaehlerb)
                        End If
                        If TPX_BoschDistanceMeters(zaehlerb) < altdist Then
                            distanzkorrektur = altdist
                            TPX_BoschDistanceMeters(zaehlerb) = Val(Mid(str_BoschTPXFile(zaehlerc), position + 1)) + distanzkorrektur
                            Profilwechsel = True
                        End If
                        TPX_BoschTrackPointValid(zaehlerb) = True

                    End If
                Next zaehlerc
                ' The point where the counter fell back is given zero cadence and speed. This comes
                ' after all its fields are read, since Cadence and Speed follow DistanceMeters.
                If Profilwechsel Then
                    TPX_BoschCadence(zaehlerb) = 0
                    TPX_BoschSpeed(zaehlerb) = 0
                End If

            End If
        Loop Until i >= BoschTPXFileLength

    End Sub

    ''' <summary>
    ''' Pause points are inserted first. They copy heart rate, position, altitude and distance from
    ''' the point before the pause, a -1 there included, and set cadence, speed and watts to 0, so
    ''' the per-field fills that follow bridge the copied gaps and keep the zeros.
    ''' </summary>
    Public Sub TPXBoschInterpolate()

        'Insert Break as required
        TPXBoschInsertBreak()

        ' Each field is filled on its own, so a point can have real heart rate but an interpolated
        ' altitude. No fill reads another field, so the order of these calls does not change the
        ' result.
        TPXBoschInterpolateHeartRateBpm()
        TPXBoschInterpolateAltitude()
        TPXBoschInterpolateLatitude()
        TPXBoschInterpolateLongitude()
        TPXBoschInterpolateCadence()
        TPXBoschInterpolateSpeed()
        TPXBoschInterpolateWatts()
        TPXBoschInterpolateDistanceMeters()

    End Sub

    ''' <summary>
    ''' Fills the -1 gaps in TPX_BoschHeartRateBpm. Slots before the first known value take that
    ''' value, each run of gaps between two known values is filled linearly, and slots after the
    ''' last known value take that last value. If no point has a value, the outer loop runs off the
    ''' end and the array is left unchanged.
    ''' </summary>
    Public Sub TPXBoschInterpolateHeartRateBpm()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            ' An empty track with a count of 0 exits at once, leaving nothing to fill.
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            ' '> -1' is the gap test here, so any value of -1 or below counts as missing.
            If TPX_BoschHeartRateBpm(zaehler) > -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschHeartRateBpm(zaehlerc) = TPX_BoschHeartRateBpm(zaehler)
                Next
                ' Restarting at 1 walks the whole array again, now with the leading gap already
                ' filled.
                zaehler = 0
                ' This loop has no bound of its own. It ends only through GoTo exitsub, which is
                ' reached when the search from the last known value passes TPX_BoschTrackPointCnt,
                ' and at least one known value exists here, so that search always happens.
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschHeartRateBpm(zaehler) > -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            ' zaehlerb moves forward to the next known value or past the end of
                            ' the track.
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    ' Trailing gap: the last known value is held to the end of the
                                    ' track.
                                    TPX_BoschHeartRateBpm(zaehlerc) = TPX_BoschHeartRateBpm(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschHeartRateBpm(zaehlerb) > -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                ' In VB, '/' is floating-point division even for Integer operands,
                                ' so the fraction is not cut to 0. Example: known values 100 at
                                ' point 1 and 130 at point 4 give point 2 = 1/3*30 + 100 = 110 and
                                ' point 3 = 2/3*30 + 100 = 120.
                                TPX_BoschHeartRateBpm(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschHeartRateBpm(zaehlerb) - TPX_BoschHeartRateBpm(zaehler)) + TPX_BoschHeartRateBpm(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

' Reached from the trailing fill once the last known value has been copied to the end.
exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm, but only -1 itself marks a gap, since
    ''' real values can be negative.
    ''' </summary>
    Public Sub TPXBoschInterpolateAltitude()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschAltitude(zaehler) <> -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschAltitude(zaehlerc) = TPX_BoschAltitude(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschAltitude(zaehler) <> -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    TPX_BoschAltitude(zaehlerc) = TPX_BoschAltitude(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschAltitude(zaehlerb) <> -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                TPX_BoschAltitude(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschAltitude(zaehlerb) - TPX_BoschAltitude(zaehler)) + TPX_BoschAltitude(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm, applied to the offset-corrected
    ''' distances. A linear fill stays between its two known neighbours, so a rising distance track
    ''' stays rising, and points after the last reading keep the final distance.
    ''' </summary>
    Public Sub TPXBoschInterpolateDistanceMeters()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschDistanceMeters(zaehler) > -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschDistanceMeters(zaehlerc) = TPX_BoschDistanceMeters(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschDistanceMeters(zaehler) > -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    TPX_BoschDistanceMeters(zaehlerc) = TPX_BoschDistanceMeters(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschDistanceMeters(zaehlerb) > -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                TPX_BoschDistanceMeters(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschDistanceMeters(zaehlerb) - TPX_BoschDistanceMeters(zaehler)) + TPX_BoschDistanceMeters(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm, but only -1 itself marks a gap, since
    ''' real values can be negative.
    ''' </summary>
    Public Sub TPXBoschInterpolateLatitude()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschLatitude(zaehler) <> -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschLatitude(zaehlerc) = TPX_BoschLatitude(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschLatitude(zaehler) <> -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    TPX_BoschLatitude(zaehlerc) = TPX_BoschLatitude(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschLatitude(zaehlerb) <> -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                ' Position is filled coordinate by coordinate, which gives a
                                ' straight line in degrees between the two known fixes.
                                TPX_BoschLatitude(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschLatitude(zaehlerb) - TPX_BoschLatitude(zaehler)) + TPX_BoschLatitude(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm, but only -1 itself marks a gap, since
    ''' real values can be negative.
    ''' </summary>
    Public Sub TPXBoschInterpolateLongitude()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschLongitude(zaehler) <> -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschLongitude(zaehlerc) = TPX_BoschLongitude(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschLongitude(zaehler) <> -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    ' After the last fix the longitude is held constant, as the
                                    ' latitude is, so the track stands still there.
                                    TPX_BoschLongitude(zaehlerc) = TPX_BoschLongitude(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschLongitude(zaehlerb) <> -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                TPX_BoschLongitude(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschLongitude(zaehlerb) - TPX_BoschLongitude(zaehler)) + TPX_BoschLongitude(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm. TPX_BoschCadence is Integer, so each
    ''' interpolated value is rounded when stored: between 80 and 85 over three steps, 81.67 and
    ''' 83.33 become 82 and 83. Zeros from Profilwechsel points and pause points count as known
    ''' values, so the fill ramps toward and away from them.
    ''' </summary>
    Public Sub TPXBoschInterpolateCadence()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschCadence(zaehler) > -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschCadence(zaehlerc) = TPX_BoschCadence(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschCadence(zaehler) > -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    TPX_BoschCadence(zaehlerc) = TPX_BoschCadence(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschCadence(zaehlerb) > -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                TPX_BoschCadence(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschCadence(zaehlerb) - TPX_BoschCadence(zaehler)) + TPX_BoschCadence(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm on Double speeds. The zero speeds set
    ''' for pause points and Profilwechsel points are anchors, not gaps.
    ''' </summary>
    Public Sub TPXBoschInterpolateSpeed()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschSpeed(zaehler) > -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschSpeed(zaehlerc) = TPX_BoschSpeed(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschSpeed(zaehler) > -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    TPX_BoschSpeed(zaehlerc) = TPX_BoschSpeed(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschSpeed(zaehlerb) > -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                TPX_BoschSpeed(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschSpeed(zaehlerb) - TPX_BoschSpeed(zaehler)) + TPX_BoschSpeed(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same fill scheme as TPXBoschInterpolateHeartRateBpm. If any point in the track has a Watts
    ''' value, every gap gets filled, and if none has one, all slots stay -1.
    ''' </summary>
    Public Sub TPXBoschInterpolateWatts()

        Dim zaehler, zaehlerb, zaehlerc As Integer
        zaehler = 0
        Do
            zaehler = zaehler + 1
            If zaehler > TPX_BoschTrackPointCnt Then Exit Do
            If TPX_BoschWatts(zaehler) > -1 Then 'found a value
                'Step 1 at the beginning
                For zaehlerc = 1 To zaehler - 1
                    TPX_BoschWatts(zaehlerc) = TPX_BoschWatts(zaehler)
                Next
                zaehler = 0
                Do
                    zaehler = zaehler + 1
                    If TPX_BoschWatts(zaehler) > -1 Then 'found a value
                        zaehlerb = zaehler
                        'found a next value
                        Do
                            zaehlerb = zaehlerb + 1
                            If zaehlerb > TPX_BoschTrackPointCnt Then
                                'No more values, step 3 till the end
                                For zaehlerc = zaehler + 1 To TPX_BoschTrackPointCnt
                                    TPX_BoschWatts(zaehlerc) = TPX_BoschWatts(zaehler)
                                Next
                                GoTo exitsub
                            End If
                        Loop Until TPX_BoschWatts(zaehlerb) > -1
                        'step 1, interpolate
                        If zaehlerb - zaehler > 1 Then
                            For zaehlerc = zaehler + 1 To zaehlerb - 1
                                TPX_BoschWatts(zaehlerc) = (zaehlerc - zaehler) / (zaehlerb - zaehler) *
                                                        (TPX_BoschWatts(zaehlerb) - TPX_BoschWatts(zaehler)) + TPX_BoschWatts(zaehler)
                            Next
                        End If
                    End If
                Loop
            End If
        Loop

exitsub:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Pads pauses in the track. Wherever two neighbouring points are more than 60 s apart, it
    ''' shifts the later points up and fills the gap with points every 20 s that stand still at the
    ''' earlier point. The gap test uses TPX_BoschTimeSecond, so it compares seconds within a day.
    ''' </summary>
    Public Sub TPXBoschInsertBreak()

        Dim i, a As Integer
        Dim pausenpunkte, diffhh, diffmm, diffss As Integer
        Dim zaehlerc As Integer

        a = 0
        Do
            a += 1

            ' AndAlso stops the test at the last point, so a+1 never passes
            ' TPX_BoschTrackPointCnt. The count is read again on each pass, so points shifted up
            ' by earlier pauses are also checked.
            If a < TPX_BoschTrackPointCnt AndAlso TPX_BoschTimeSecond(a + 1) - TPX_BoschTimeSecond(a) > 60 Then

                ' Only whole 20 s steps that end before the next point count. Example: a 90 s gap
                ' gives 4 points at +20, +40, +60 and +80 s, and a 70 s or an 80 s gap gives 3.
                pausenpunkte = (TPX_BoschTimeSecond(a + 1) - TPX_BoschTimeSecond(a) - 1) \ 20

                'move all trackpoints by pausenpunkte
                For i = TPX_BoschTrackPointCnt To a + 1 Step -1
                    ' Copying from the last point downward reads every source slot before anything
                    ' is written over it, whereas an upward loop would overwrite points before
                    ' they were moved.
                    TPX_BoschTime(i + pausenpunkte) = TPX_BoschTime(i)
                    TPX_BoschTimeSecond(i + pausenpunkte) = TPX_BoschTimeSecond(i)
                    TPX_BoschCadence(i + pausenpunkte) = TPX_BoschCadence(i)
                    TPX_BoschSpeed(i + pausenpunkte) = TPX_BoschSpeed(i)
                    TPX_BoschWatts(i + pausenpunkte) = TPX_BoschWatts(i)
                    TPX_BoschLatitude(i + pausenpunkte) = TPX_BoschLatitude(i)
                    TPX_BoschLongitude(i + pausenpunkte) = TPX_BoschLongitude(i)
                    TPX_BoschHeartRateBpm(i + pausenpunkte) = TPX_BoschHeartRateBpm(i)
                    TPX_BoschAltitude(i + pausenpunkte) = TPX_BoschAltitude(i)
                    TPX_BoschDistanceMeters(i + pausenpunkte) = TPX_BoschDistanceMeters(i)
                    TPX_BoschTrackPointValid(i + pausenpunkte) = TPX_BoschTrackPointValid(i)
                Next
                ' The count is raised before the new points are filled, so the loop test below
                ' covers the whole enlarged track.
                TPX_BoschTrackPointCnt += pausenpunkte

                'insert trackpoints from a to a+pausenpunkte
                zaehlerc = 0
                ' The new points fill slots a+1 to a+pausenpunkte, exactly the slots freed by the
                ' shift. Afterwards the last new point lies at most 20 s before the next original
                ' point (a 90 s gap leaves 10 s), so the 60 s test does not fire again when a
                ' reaches it.
                For i = a + 1 To a + pausenpunkte
                    zaehlerc += 1
                    ' Hour, minute and second are taken from point a's timestamp text at the same
                    ' offsets TPXBoschExtract uses, and are converted to Integer on assignment.
                    diffhh = Mid(TPX_BoschTime(a), 12, 2)
                    diffmm = Mid(TPX_BoschTime(a), 15, 2)
                    diffss = Mid(TPX_BoschTime(a), 18, 2)
                    diffss += 20 * zaehlerc
                    ' Carries are done by hand. Example: point a at 10:59:50 and the first
                    ' inserted point give 50+20 = 70 s, which becomes 10 s with minute 60; that
                    ' becomes minute 0 and hour 11, giving 11:00:10Z.
                    Do While diffss >= 60
                        diffss -= 60
                        diffmm += 1
                    Loop
                    Do While diffmm >= 60
                        diffmm -= 60
                        diffhh += 1
                    Loop
                    ' The first 11 characters keep point a's date text and the 'T' separator
                    ' unchanged, and each '00' pattern pads its part to two digits.
                    TPX_BoschTime(i) = Left(TPX_BoschTime(a), 11) + Format(diffhh, "00:") + Format(diffmm, "00:") + Format(diffss, "00Z")
                    TPX_BoschTimeSecond(i) = TPX_BoschTimeSecond(a) + zaehlerc * 20

                    ' During a pause the rider is shown standing still: cadence, speed and watts
                    ' are 0, while position, altitude and distance repeat point a, so the distance
                    ' stays flat.
                    TPX_BoschCadence(i) = 0
                    TPX_BoschSpeed(i) = 0
                    TPX_BoschWatts(i) = 0
                    TPX_BoschLatitude(i) = TPX_BoschLatitude(a)
                    TPX_BoschLongitude(i) = TPX_BoschLongitude(a)
                    TPX_BoschHeartRateBpm(i) = TPX_BoschHeartRateBpm(a)
                    TPX_BoschAltitude(i) = TPX_BoschAltitude(a)
                    TPX_BoschDistanceMeters(i) = TPX_BoschDistanceMeters(a)
                    TPX_BoschTrackPointValid(i) = TPX_BoschTrackPointValid(a)

                Next
            End If
        Loop Until a >= TPX_BoschTrackPointCnt

    End Sub

    ''' <summary>
    ''' Writes the lap header from the summary values, then one Trackpoint element for each slot
    ''' from 1 to TPX_BoschTrackPointCnt, into a new file next to the input, followed by a fixed
    ''' Creator block and the closing tags.
    ''' </summary>
    Public Sub GarminWriteFile()

        Dim FNrWriteNewTCX As Short = FreeFile()
        Dim zeile As String
        Dim i As Integer
        ' The last 4 characters of BoschFileName are dropped, which expects a 4-character
        ' extension. Example: 'ride.tcx' becomes 'ride2Garmin.tcx'.
        Dim FileNameNewTCX As String = Left(BoschFileName, BoschFileName.Length - 4) + "2Garmin.tcx"
        TCX_Bosch2GarminConverter.TextBox_OutputFileName.Text = FileNameNewTCX
        Application.DoEvents()
        ' OpenMode.Output creates the file or overwrites an existing one of that name.
        FileOpen(FNrWriteNewTCX, FileNameNewTCX, OpenMode.Output, OpenAccess.Write)

        ' Chr(34) supplies the double quotes around the XML attribute values.
        zeile = "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + "?>"
        PrintLine(FNrWriteNewTCX, zeile)

        'XSD Schemen Definition
        zeile = "<TrainingCenterDatabase" + vbCrLf +
            "xsi:schemaLocation=" + Chr(34) + "http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2 http://www.garmin.com/xmlschemas/TrainingCenterDatabasev2.xsd" + Chr(34) + vbCrLf +
            "xmlns:ns5=" + Chr(34) + "http://www.garmin.com/xmlschemas/ActivityGoals/v1" + Chr(34) + vbCrLf +
            "xmlns:ns3=" + Chr(34) + "http://www.garmin.com/xmlschemas/ActivityExtension/v2" + Chr(34) + vbCrLf +
            "xmlns:ns2=" + Chr(34) + "http://www.garmin.com/xmlschemas/UserProfile/v2" + Chr(34) + vbCrLf +
            "xmlns=" + Chr(34) + "http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2" + Chr(34) + vbCrLf +
            "xmlns:xsi=" + Chr(34) + "http://www.w3.org/2001/XMLSchema-instance" + Chr(34) + " " +
            "xmlns:ns4=" + Chr(34) + "http://www.garmin.com/xmlschemas/ProfileExtension/v1" + Chr(34) + ">"
        ' The root element is written with line breaks between its namespace declarations, and its
        ' ns3 ActivityExtension namespace is the same one each trackpoint's TPX element declares.
        PrintLine(FNrWriteNewTCX, zeile)

        zeile = "<Activities>"
        PrintLine(FNrWriteNewTCX, zeile)

        zeile = "<Activity Sport=" + Chr(34) + "Biking" + Chr(34) + ">"
        PrintLine(FNrWriteNewTCX, zeile)

        zeile = "<Id>" + TPX_BoschID + "</Id>"
        PrintLine(FNrWriteNewTCX, zeile)
        ' Id and StartTime are written as the 20-character texts taken from the input.
        zeile = "<Lap StartTime=" + Chr(34) + TPX_BoschLapStartTime + Chr(34) + ">"
        PrintLine(FNrWriteNewTCX, zeile)
        zeile = "<TotalTimeSeconds>" + Format(TPX_BoschTotalTimeSeconds, "#####0.0") + "</TotalTimeSeconds>"
        ' Format uses the current culture's decimal separator, so a comma is replaced to keep '.'
        ' as the decimal point in the XML. The patterns have no digit grouping, so no other comma
        ' can appear.
        PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
        zeile = "<DistanceMeters>" + Format(TPX_BoschDistanceMetersMax, "#####0.00") + "</DistanceMeters>"
        PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
        zeile = "<MaximumSpeed>" + Format(TPX_BoschMaximumSpeed, "#0.000") + "</MaximumSpeed>"
        PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
        zeile = "<Calories>" + Format(TPX_BoschCalories, "###0") + "</Calories>"
        PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
        ' Heart-rate summaries are written as a Value element on its own line between the opening
        ' and closing tags, the same layout TPXBoschExtract reads.
        zeile = "<Value>" + Format(TPX_BoschAverageHeartRateBpm, "###0") + "</Value>"
        PrintLine(FNrWriteNewTCX, "<AverageHeartRateBpm>")
        PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
        PrintLine(FNrWriteNewTCX, "</AverageHeartRateBpm>")
        zeile = "<Value>" + Format(TPX_BoschMaximumHeartRateBpm, "###0") + "</Value>"
        PrintLine(FNrWriteNewTCX, "<MaximumHeartRateBpm>")
        PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
        PrintLine(FNrWriteNewTCX, "</MaximumHeartRateBpm>")
        ' Intensity and TriggerMethod are fixed text and are not taken from the input.
        PrintLine(FNrWriteNewTCX, "<Intensity>Active</Intensity>")
        PrintLine(FNrWriteNewTCX, "<TriggerMethod>Manual</TriggerMethod>")

        PrintLine(FNrWriteNewTCX, "<Track>")
        ' Every slot is written, pause points and points still marked invalid included.
        For i = 1 To TPX_BoschTrackPointCnt
            PrintLine(FNrWriteNewTCX, "<Trackpoint>")
            zeile = "<Time>" + TPX_BoschTime(i) + "</Time>"
            PrintLine(FNrWriteNewTCX, zeile)
            PrintLine(FNrWriteNewTCX, "<Position>")
            ' Coordinates get seven decimals, while the '#####0' pattern below rounds distance to
            ' whole meters.
            zeile = "<LatitudeDegrees>" + Format(TPX_BoschLatitude(i), "#0.0000000") + "</LatitudeDegrees>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            zeile = "<LongitudeDegrees>" + Format(TPX_BoschLongitude(i), "#0.0000000") + "</LongitudeDegrees>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            PrintLine(FNrWriteNewTCX, "</Position>")
            zeile = "<AltitudeMeters>" + Format(TPX_BoschAltitude(i), "####0.00") + "</AltitudeMeters>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            zeile = "<DistanceMeters>" + Format(TPX_BoschDistanceMeters(i), "#####0") + "</DistanceMeters>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            ' Heart rate is written only above 10, so an unfilled -1 or a zero reading leaves the
            ' element out of that point.
            If TPX_BoschHeartRateBpm(i) > 10 Then
                PrintLine(FNrWriteNewTCX, "<HeartRateBpm>")
                zeile = "<Value>" + Format(TPX_BoschHeartRateBpm(i), "####0") + "</Value>"
                PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
                PrintLine(FNrWriteNewTCX, "</HeartRateBpm>")
            End If
            zeile = "<Cadence>" + Format(TPX_BoschCadence(i), "#####0") + "</Cadence>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            PrintLine(FNrWriteNewTCX, "<Extensions>")
            ' Speed and Watts go into the ActivityExtension TPX element, which declares its
            ' namespace again on each point.
            PrintLine(FNrWriteNewTCX, "<TPX xmlns=" + Chr(34) + "http://www.garmin.com/xmlschemas/ActivityExtension/v2" + Chr(34) + ">")
            zeile = "<Speed>" + Format(TPX_BoschSpeed(i), "#0.000") + "</Speed>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            zeile = "<Watts>" + Format(TPX_BoschWatts(i), "#####0") + "</Watts>"
            PrintLine(FNrWriteNewTCX, zeile.Replace(",", "."))
            PrintLine(FNrWriteNewTCX, "</TPX>")
            PrintLine(FNrWriteNewTCX, "</Extensions>")

            PrintLine(FNrWriteNewTCX, "</Trackpoint>")
        Next

        ' Closes the Track, Lap, Activity and document in one write, after a fixed Creator element
        ' naming the device.
        PrintLine(FNrWriteNewTCX, "</Track>" + vbCrLf +
              "</Lap>" + vbCrLf +
              "<Creator xsi:type=" + Chr(34) + "Device_t" + Chr(34) + ">" + vbCrLf +
              "<Name>Bosch eBike Connect with barometer</Name>" + vbCrLf +
              "<Version>" + vbCrLf +
              "<BuildMajor>0</BuildMajor>" + vbCrLf +
              "<BuildMinor>0</BuildMinor>" + vbCrLf +
              "</Version>" + vbCrLf +
              "</Creator>" + vbCrLf +
              "</Activity>" + vbCrLf +
              "</Activities>" + vbCrLf +
              "</TrainingCenterDatabase>")

        ' Releases the file number so FreeFile can hand it out again.
        FileClose(FNrWriteNewTCX)

    End Sub

End Module
