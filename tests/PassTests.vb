''' <summary>Log checks, special functions, pause, settings reload and low disk space.</summary>
Public Class PassTests

    <Fact>
    Public Sub KeptLogsAreSavedPerJobAndAnErrorTextInThemFailsTheBuild()
        Using rig As New Rig()
            ' The script puts "Lighting failed" in build.log only for job 555 and prints the OK
            ' text for both jobs. That leaves the Error check on the kept log as the only way 555
            ' can fail.
            Dim build = rig.Script("build.sh", "[ $1 = 555 ] && echo 'Lighting failed' > build.log || echo 'all fine' > build.log" & vbLf & "echo BUILD OK")
            rig.WriteIni("[scripts]", "RunScript=" & build, "Args=%jobnumber%", "[errors]", "ErrorText=BUILD FAILED", "OKText=BUILD OK", "Error=Lighting failed",
                         "[logs]", "KeepLogs=true", "SavedLogFolder=" & rig.Folder("Logs"), "BuildLogFile=" & rig.PathOf("build.log"))
            rig.DropFolder("Job_12345_House")
            rig.DropFolder("Job_555_Shed")
            rig.Start()
            Assert.True(rig.RunUntil(Function() Split(rig.ReadText("Daily.log"), vbLf).Length > 2, 90), rig.Log)

            Assert.Contains(" CHECK TextOK 'BUILD OK' was Found", rig.Log)
            Assert.Contains(" , 12345 , OK , ", rig.ReadText("Daily.log"))
            ' Each job's build log is saved in the Logs folder as Build-<job number>.log.
            Assert.Contains("all fine", rig.ReadText("Logs/Build-12345.log"))
            Assert.Contains("Lighting failed", rig.ReadText("Logs/Build-555.log"))
            Assert.Contains("Error Text Found in Log File 'Lighting failed'", rig.ReadText("Failed/Job_555_Shed_Assets/FAILED.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ASpecialFunctionRunsItsScriptWithItsNotifyFileAndAStandingTriggerHoldsOn()
        Using rig As New Rig()
            ' The script writes seen.txt only if the notify file is in Check while it runs. This
            ' proves the notify file is created before the script runs and, as checked below,
            ' removed afterwards.
            Dim special = rig.Script("special.sh", "[ -f Check/special.running ] && echo running > seen.txt")
            ' Each SpecialFunction trigger file is followed by its script. Only the first trigger
            ' also has a notify name, and the second names a script path that does not exist.
            rig.WriteIni("[scripts]", "SpecialFunction=" & rig.PathOf("Check/rebuild.now"), "SpecialFunctionScript=" & special,
                         "SpecialFunctionNotify=special.running",
                         "SpecialFunction=" & rig.PathOf("Check/hold.now"), "SpecialFunctionScript=" & rig.PathOf("missing.sh"))
            File.WriteAllText(rig.PathOf("Check/rebuild.now"), "")
            File.WriteAllText(rig.PathOf("Check/hold.now"), "")
            rig.Start()
            ' Label1 is expected to read "Hold On" while the hold.now trigger stays in place.
            Assert.True(rig.RunUntil(Function() rig.Form.Label1.Text.StartsWith("Hold On"), 20), rig.Log)

            Assert.Equal("running", rig.ReadText("seen.txt").Trim())
            ' The rebuild.now trigger is used up, and the daily log gets a line naming its script.
            Assert.False(File.Exists(rig.PathOf("Check/rebuild.now")))
            Assert.False(File.Exists(rig.PathOf("Check/special.running")))
            Assert.Contains(" , special.sh , ", rig.ReadText("Daily.log"))
        End Using
    End Sub

    <Fact>
    Public Sub APauseFileStopsProcessingUntilItIsGone()
        Using rig As New Rig()
            Dim build = rig.Script("build.sh", "echo BUILD OK")
            rig.WriteIni("[scripts]", "RunScript=" & build, "[start]", "PauseProcessingFile=" & rig.PathOf("pause.flag"))
            File.WriteAllText(rig.PathOf("pause.flag"), "")
            rig.DropFolder("Job_12345_House")
            rig.Start()
            Assert.True(rig.RunUntil(Function() rig.Form.Label1.Text.StartsWith("PAUSED"), 20))
            ' A condition that never holds makes RunUntil just pump the form's events for the full
            ' 6 seconds.
            rig.RunUntil(Function() False, 6)
            Assert.StartsWith("PAUSED", rig.Form.Label1.Text)
            ' Both entries of the paused drop, its .udatasmith and its _Assets folder, stay
            ' untouched in Check.
            Assert.Equal(2, Directory.GetFileSystemEntries(rig.PathOf("Check")).Length)

            File.Delete(rig.PathOf("pause.flag"))
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 12345 , OK , "), 30), rig.Log)
            ' Once the pause file is gone, the job runs and the label is back to Listening.
            Assert.StartsWith("Listening", rig.Form.Label1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AnEditedIniIsUsedFromTheNextPass()
        Using rig As New Rig()
            Dim build = rig.Script("build.sh", "echo ""$@"" > args.txt" & vbLf & "echo BUILD OK")
            rig.WriteIni("[scripts]", "RunScript=" & build, "Args=old %jobnumber%")
            ' The form starts with "old" arguments, and the INI is rewritten before the drop.
            ' args.txt must then hold only "new 12345".
            rig.Start()
            rig.WriteIni("[scripts]", "RunScript=" & build, "Args=new %jobnumber%")
            rig.DropFolder("Job_12345_House")
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 12345 , OK , "), 30), rig.Log)

            Assert.Contains("INI File has been updated", rig.Log)
            Assert.Equal("new 12345", rig.ReadText("args.txt").Trim())
        End Using
    End Sub

    <Fact>
    Public Sub LowDiskSpaceWarnsOnceThenHoldsTheJobWithAnErrorFile()
        Using rig As New Rig()
            Dim build = rig.Script("build.sh", "echo BUILD OK")
            ' A MinSpace of Long.MaxValue puts any drive below its minimum.
            rig.WriteIni("[scripts]", "RunScript=" & build, "[check]", "DriveSpace=/", "MinSpace=" & Long.MaxValue)
            rig.DropFolder("Job_12345_House")
            rig.DropFolder("Job_777_Barn")
            rig.Start()
            Assert.True(rig.RunUntil(Function() File.Exists(rig.PathOf("Check/ERROR.txt")), 60), rig.Log)

            Assert.Contains("Sending DiskSpace Low Warning Email", rig.Log)
            Assert.Contains("LOW Disk Space - /", rig.ReadText("Check/ERROR.txt"))
            ' One job folder is expected in Out and one drop left in Check, next to its ERROR.txt.
            Assert.Equal(1, Directory.GetDirectories(rig.PathOf("Out")).Length)
            Assert.Equal(1, Directory.GetDirectories(rig.PathOf("Check")).Length)
        End Using
    End Sub

End Class
