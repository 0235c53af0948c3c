Namespace My
    Partial Friend Class MyApplication
        ' The converter window is the main form, so the window on screen is its default instance.
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TPX_BoschToGarmin_Converter.TCX_Bosch2GarminConverter
        End Sub
    End Class
End Namespace
