Imports System.Text.RegularExpressions

''' <summary>Log timing, job timing, clean-up, kill, CPU reading, status text, close and drag.</summary>
Public Class TimedTests

    <Fact>
    Public Sub LogFileTimeLogsTheMinutesBetweenItsStartAndStopMarks()
        Using rig As New Rig()
            ' The script writes 10:00:00 and 10:42:30, which are 42.5 minutes apart, and the
            ' expected log line reports this as 42 Mins.
            Dim build = rig.Script("build.sh", "printf 'Lighting started at 10:00:00\nLighting done at 10:42:30\n' > light.log; echo BUILD OK")
            ' Both marks are regular expressions; the stop one ends in $, so it must match at the
            ' end of a line.
            rig.WriteIni("[scripts]", "RunScript=" & build, "[logs]", "LogFileTime=" & rig.PathOf("light.log"),
                         "LogFileTimeStart=\d\d:\d\d:\d\d", "LogFileTimeStop=\d\d:\d\d:\d\d$")
            rig.DropFolder("Job_12345_House")
            rig.Start()
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 12345 , OK , "), 30), rig.Log)

            Assert.Contains(" Log File Time '" & rig.PathOf("light.log") & "' : 42 Mins.", rig.Log)
        End Using
    End Sub

    <Fact>
    Public Sub AtCleanHourOldDeliveriesAndSavedLogsAndAllFailedFoldersGoOncePerDay()
        Using rig As New Rig()
            ' Ten days back is past the CleanDays=7 limit set below.
            Dim old = DateTime.Now.AddDays(-10)
            For Each folder In {"Out/Old", "Out/New", "Failed/A", "Failed/B"}
                Directory.CreateDirectory(rig.PathOf(folder))
            Next
            For Each logFile In {"Logs/Build-1.log", "Logs/Build-2.log", "Logs/notes.txt"}
                File.WriteAllText(rig.PathOf(logFile), "")
            Next
            Directory.SetLastWriteTime(rig.PathOf("Out/Old"), old)
            File.SetLastWriteTime(rig.PathOf("Logs/Build-1.log"), old)
            ' notes.txt is aged too, yet the expected listing keeps it, so age alone does not
            ' remove a file from the saved log folder.
            File.SetLastWriteTime(rig.PathOf("Logs/notes.txt"), old)
            ' Keep clear of an hour's turn, so that CleanHour is still the hour at the first pass.
            While DateTime.Now.Minute = 59 AndAlso DateTime.Now.Second >= 45
                Thread.Sleep(1000)
            End While
            rig.WriteIni("[logs]", "SavedLogFolder=" & rig.Folder("Logs"), "[extra]", "CleanHour=" & DateTime.Now.Hour, "CleanDays=7",
                         "CleanCompletedFolders=true", "CleanFailed=true", "CleanLogFiles=true")
            rig.Start()
            ' The removal of Failed/A marks the clean-up pass; the unasserted wait for REMOVE OLD
            ' FILES gives the rest of that pass time to finish.
            Assert.True(rig.RunUntil(Function() Not Directory.Exists(rig.PathOf("Failed/A")), 10), rig.Log)
            rig.RunUntil(Function() rig.Log.Contains("REMOVE OLD FILES"), 5)

            ' Only Out/Old is older than seven days.
            Assert.Equal({"New"}, Directory.GetDirectories(rig.PathOf("Out")).Select(Function(d) Path.GetFileName(d)))
            ' Both failed folders are fresh, yet both go.
            Assert.Empty(Directory.GetDirectories(rig.PathOf("Failed")))
            ' Sorted because GetFiles gives no fixed order.
            Assert.Equal({"Build-2.log", "notes.txt"}, Directory.GetFiles(rig.PathOf("Logs")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            ' A failed folder made after the pass must survive a wait whose condition never holds,
            ' so the clean-up does not repeat while CleanHour is still the hour.
            Directory.CreateDirectory(rig.PathOf("Failed/C"))
            rig.RunUntil(Function() False, 6)
            Assert.True(Directory.Exists(rig.PathOf("Failed/C")))
        End Using
    End Sub

    <Fact>
    Public Sub AProcessRunningLongerThanMaxProcessTimeGetsKillScriptWithItsId()
        Using rig As New Rig()
            ' A random suffix gives the copied sleep a process name unlikely to be shared.
            Dim name = "cfsleep" & New Random().Next(1000, 9999)
            File.Copy("/bin/sleep", rig.PathOf(name))
            Process.Start("chmod", "+x " & rig.PathOf(name)).WaitForExit()
            Dim sleeper = Process.Start(rig.PathOf(name), "300")
            Try
                Dim kill = rig.Script("kill.sh", "echo $1 > killed.txt; kill $1")
                ' The test expects MaxProcessTime=1 to be passed while the 300-second sleep still
                ' runs; the kill script writes its first argument, the process id, to killed.txt
                ' and kills it.
                rig.WriteIni("[extra]", "KillProcess=" & name, "MaxProcessTime=1", "KillScript=" & kill)
                rig.Start()
                Assert.True(rig.RunUntil(Function() sleeper.HasExited, 15), rig.Log)

                Assert.Equal(CStr(sleeper.Id), rig.ReadText("killed.txt").Trim())
                Assert.Contains("KILLING Process " & name & " " & sleeper.Id, rig.Log)
            Finally
                ' Stops the sleeper if the kill never came.
                If Not sleeper.HasExited Then sleeper.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Timer4ShowsTheCpuReadingOfABusyMachine()
        ' An endless shell loop keeps a core busy so the reading is not zero.
        Dim busy = Process.Start("sh", "-c ""while :; do :; done""")
        Try
            Using rig As New Rig()
                rig.WriteIni()
                Dim form = rig.Start()
                form.LabelCPU.Text = ""
                ' The pattern wants a whole number without a leading zero followed by %, so 0% or
                ' the blanked label fails.
                Assert.True(rig.RunUntil(Function() Regex.IsMatch(form.LabelCPU.Text, "^[1-9]\d*%$"), 15), form.LabelCPU.Text)
            End Using
        Finally
            busy.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SetMessageRunsDotsAfterTheTextAndDisplayMessageStopsThem()
        Using form As New Form1()
            form.SetMessage("Working")
            Assert.Equal("Working", form.Label1.Text)
            Dim seen As New List(Of String)
            Dim deadline = DateTime.Now.AddSeconds(8)
            ' Records each new label text until six are seen or eight seconds pass; the expected
            ' cycle grows to four dots and then returns to the bare text.
            While seen.Count < 6 AndAlso DateTime.Now < deadline
                Application.DoEvents()
                If seen.LastOrDefault() <> form.Label1.Text Then seen.Add(form.Label1.Text)
                Thread.Sleep(20)
            End While
            Assert.Equal({"Working", "Working.", "Working..", "Working...", "Working....", "Working"}, seen)

            form.DisplayMessage("Fixed")
            Dim until = DateTime.Now.AddSeconds(1.5)
            While DateTime.Now < until
                Application.DoEvents()
                Thread.Sleep(20)
            End While
            ' After 1.5 seconds of message handling the label still reads Fixed, so the dots have
            ' stopped.
            Assert.Equal("Fixed", form.Label1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ADragOnTheBarLeavesItRunningAndTheCloseButtonLogsTheEndSavesTheLogAndEndsIt()
        Using rig As New Rig()
            Dim build = rig.Script("build.sh", "echo BUILD OK")
            rig.WriteIni("[scripts]", "RunScript=" & build, "[logs]", "KeepLogs=true", "SavedLogFolder=" & rig.Folder("Logs"))
            rig.DropFolder("Job_12345_House")
            ' Runs the real program under mono as its own process, so its exit can be awaited.
            Dim program = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CheckFolder.exe"))
            Try
                Assert.True(rig.RunUntil(Function() rig.Log.Contains("COMPLETE Total Time"), 30), rig.Log)
                ' The status label's own X window, at (4, 7) in the form; the button is at (541, 5), 24 square.
                Dim label As String = Nothing
                ' Polls xdotool for a visible window whose name starts with Listening and keeps
                ' the first id it prints.
                Assert.True(rig.RunUntil(Function()
                                             Dim search = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ^Listening") With {
                                                                        .UseShellExecute = False, .RedirectStandardOutput = True})
                                             label = search.StandardOutput.ReadLine()
                                             search.WaitForExit()
                                             Return label IsNot Nothing
                                         End Function, 15))
                ' A press on the bar itself, away from its labels, starts the window drag.
                Process.Start("xdotool", "mousemove --window " & label & " 296 13 mousedown 1 mousemove_relative 30 10 mouseup 1").WaitForExit()
                ' The program is still running three seconds after the drag.
                Assert.False(program.WaitForExit(3000))
                ' Relative to the label at (4, 7), (549, 10) is (553, 17) in the form, inside the
                ' button's span of 541 to 565 across and 5 to 29 down.
                Process.Start("xdotool", "mousemove --window " & label & " 549 10 click 1").WaitForExit()
                Assert.True(program.WaitForExit(20000))

                Assert.Contains("APPLICATION TERMINATED By User Request!", rig.Log)
                ' KeepLogs=true leaves exactly one saved CheckFolder log.
                Assert.Single(Directory.GetFiles(rig.PathOf("Logs"), "CheckFolder-*.log"))
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

End Class
