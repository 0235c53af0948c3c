<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TCX_Bosch2GarminConverter
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.ButtonConvert = New System.Windows.Forms.Button()
        Me.LabelAnzahlTrackPunkte = New System.Windows.Forms.Label()
        Me.TextBoxAnzahlTrackPunkte = New System.Windows.Forms.TextBox()
        Me.LabelOutputFileName = New System.Windows.Forms.Label()
        Me.TextBox_OutputFileName = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'ButtonConvert
        '
        Me.ButtonConvert.Location = New System.Drawing.Point(12, 12)
        Me.ButtonConvert.Name = "ButtonConvert"
        Me.ButtonConvert.Size = New System.Drawing.Size(200, 28)
        Me.ButtonConvert.Text = "Bosch TCX Dateien konvertieren"
        '
        'LabelAnzahlTrackPunkte
        '
        Me.LabelAnzahlTrackPunkte.AutoSize = True
        Me.LabelAnzahlTrackPunkte.Location = New System.Drawing.Point(12, 55)
        Me.LabelAnzahlTrackPunkte.Name = "LabelAnzahlTrackPunkte"
        Me.LabelAnzahlTrackPunkte.Text = "Anzahl Trackpunkte"
        '
        'TextBoxAnzahlTrackPunkte
        '
        Me.TextBoxAnzahlTrackPunkte.Location = New System.Drawing.Point(130, 52)
        Me.TextBoxAnzahlTrackPunkte.Name = "TextBoxAnzahlTrackPunkte"
        Me.TextBoxAnzahlTrackPunkte.ReadOnly = True
        Me.TextBoxAnzahlTrackPunkte.Size = New System.Drawing.Size(100, 20)
        '
        'LabelOutputFileName
        '
        Me.LabelOutputFileName.AutoSize = True
        Me.LabelOutputFileName.Location = New System.Drawing.Point(12, 85)
        Me.LabelOutputFileName.Name = "LabelOutputFileName"
        Me.LabelOutputFileName.Text = "Garmin Datei"
        '
        'TextBox_OutputFileName
        '
        Me.TextBox_OutputFileName.Location = New System.Drawing.Point(130, 82)
        Me.TextBox_OutputFileName.Name = "TextBox_OutputFileName"
        Me.TextBox_OutputFileName.ReadOnly = True
        Me.TextBox_OutputFileName.Size = New System.Drawing.Size(440, 20)
        '
        'TCX_Bosch2GarminConverter
        '
        Me.ClientSize = New System.Drawing.Size(584, 117)
        Me.Controls.Add(Me.ButtonConvert)
        Me.Controls.Add(Me.LabelAnzahlTrackPunkte)
        Me.Controls.Add(Me.TextBoxAnzahlTrackPunkte)
        Me.Controls.Add(Me.LabelOutputFileName)
        Me.Controls.Add(Me.TextBox_OutputFileName)
        Me.Name = "TCX_Bosch2GarminConverter"
        Me.Text = "TCX Bosch2Garmin Converter"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButtonConvert As System.Windows.Forms.Button
    Friend WithEvents LabelAnzahlTrackPunkte As System.Windows.Forms.Label
    Friend WithEvents TextBoxAnzahlTrackPunkte As System.Windows.Forms.TextBox
    Friend WithEvents LabelOutputFileName As System.Windows.Forms.Label
    Friend WithEvents TextBox_OutputFileName As System.Windows.Forms.TextBox
End Class
