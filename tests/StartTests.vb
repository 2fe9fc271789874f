''' <summary>
''' Writes an INI holding only an Args line, starts the form through the rig, and checks the logged
''' settings, the status label and its tooltip, the form's visibility and Timer1.
''' </summary>
Public Class StartTests

    ''' <summary>The form reads the INI, dumps the settings, listens and runs Timer1.</summary>
    <Fact>
    Public Sub StartReadsTheIniLogsTheSettingsAndListens()
        Using rig As New Rig()
            rig.WriteIni("[scripts]", "Args=%jobnumber% %importfolder%")
            Dim form = rig.Start()
            Dim log = rig.Log
            Assert.Contains("CheckFolder            : " & rig.Folder("Check"), log)
            ' In the expected dump %importfolder% is shown as the Import folder, while %jobnumber%
            ' stays as written.
            Assert.Contains("Args==>                : %jobnumber% " & rig.Folder("Import"), log)
            Assert.Contains("Checkfolder Process Started.", log)
            Assert.StartsWith("Listening", form.Label1.Text)
            Assert.True(form.Timer1.Enabled)
            Assert.True(form.Visible)
            Assert.Equal("Just Listening..", form.ToolTip1.GetToolTip(form.Label1))
        End Using
    End Sub

End Class
