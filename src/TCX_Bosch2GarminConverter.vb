''' <summary>
''' Main window. The button lets the user choose Bosch TCX files, and each one is converted into a
''' file named name2Garmin.tcx beside it.
''' </summary>
Public Class TCX_Bosch2GarminConverter

    Private Sub ButtonConvert_Click(sender As Object, e As EventArgs) Handles ButtonConvert.Click
        Dim OpenBoschFiles As New OpenFileDialog With {.Multiselect = True, .Filter = "Bosch TCX (*.tcx)|*.tcx"}
        ' Cancel converts nothing.
        If OpenBoschFiles.ShowDialog() = DialogResult.OK Then
            BoschFileNames = New List(Of String)(OpenBoschFiles.FileNames)
            ConvertBoschFiles()
        End If
    End Sub

    ''' <summary>
    ''' Runs the four steps of TPX_ReadBosch, in order, for each name in BoschFileNames.
    ''' </summary>
    Public Sub ConvertBoschFiles()
        For Each FName In BoschFileNames
            BoschFileName = FName
            TPXBoschRead(BoschFileName)
            TPXBoschExtract()
            TPXBoschInterpolate()
            GarminWriteFile()
        Next
    End Sub

End Class
