''' <summary>Builds that start RunScript and wait for WaitForFile.</summary>
Public Class WaitTests

    ''' <summary>
    ''' Builds the INI lines shared by these tests: the job number as the script's argument,
    ''' done.flag as the file to wait for, and the wait limit under [start]; extra lines come last,
    ''' so a bare key such as RenameImport lands in [start] unless extra opens its own section.
    ''' </summary>
    Private Shared Function WaitIni(rig As Rig, run As String, minutes As Integer, ParamArray extra() As String) As String()
        Return {"[scripts]", "RunScript=" & run, "Args=%jobnumber%", "WaitForFile=" & rig.PathOf("done.flag"),
                "[start]", "ScriptWaitMins=" & minutes}.Concat(extra).ToArray()
    End Function

    <Fact>
    Public Sub NotifyFilesRenameTheStatusFileAndTheJobGoesOnWhenWaitForFileAppears()
        Using rig As New Rig()
            ' Touches the notify file twice, six seconds apart, before creating done.flag, so the
            ' status file should pass through two renamed names.
            Dim run = rig.Script("run.sh", "touch notify.flag; sleep 6; touch notify.flag; sleep 6; touch done.flag")
            rig.WriteIni(WaitIni(rig, run, 1, "[check]", "NotifyFile=" & rig.PathOf("notify.flag")))
            rig.DropFolder("Job_12345_House")
            rig.Start()
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 12345 , OK , "), 90), rig.Log)

            Dim log = rig.Log
            Assert.Contains("\IMPORTING-Job_12345_House_Assets.txt' - OK", log)
            Assert.Contains("\LIGHTING-Job_12345_House_Assets.txt' - OK", log)
            ' done.flag is gone after the job, and the Check folder is left empty.
            Assert.False(File.Exists(rig.PathOf("done.flag")))
            Assert.Empty(Directory.GetFileSystemEntries(rig.PathOf("Check")))
        End Using
    End Sub

    <Fact>
    Public Sub AWaitEndsInFailureOnTimeOutOrWhenTheStatusFileIsDeleted()
        Using rig As New Rig()
            Dim run = rig.Script("run.sh", "true")
            ' The user deletes job 111's status file once it is there; job 222 waits in vain.
            Dim status = "Check/Job_111_Gone_Assets.txt"
            ' Polls every 0.2 seconds for up to 600 tries, and a second after the status file
            ' appears deletes it.
            Process.Start(rig.Script("user.sh", "for i in $(seq 600); do [ -f " & status & " ] && sleep 1 && rm " & status & " && exit; sleep 0.2; done"))
            Dim terminate = rig.Script("terminate.sh", "echo terminated > terminated.txt")
            ' ScriptWaitMins=0 and a script that never creates done.flag give job 222 its
            ' time-out.
            rig.WriteIni(WaitIni(rig, run, 0, "[scripts]", "TerminateScript=" & terminate))
            rig.DropFolder("Job_111_Gone")
            rig.DropFolder("Job_222_Late")
            rig.Start()
            Assert.True(rig.RunUntil(Function() File.Exists(rig.PathOf("Failed/Job_111_Gone_Assets/FAILED.txt")) AndAlso
                                         File.Exists(rig.PathOf("Failed/Job_222_Late_Assets/FAILED.txt")), 120), rig.Log)

            Assert.Contains("Terminate Manually Initiated", rig.ReadText("Failed/Job_111_Gone_Assets/FAILED.txt"))
            Assert.True(File.Exists(rig.PathOf("terminated.txt")))
            Assert.Contains("TimeOut - Waiting for '" & rig.PathOf("done.flag"), rig.ReadText("Failed/Job_222_Late_Assets/FAILED.txt"))
            ' Only the timed-out job gets a Daily.log line; the terminated one gets none.
            Dim daily = rig.ReadText("Daily.log")
            Assert.Contains(" , 222 , FAILED , ", daily)
            Assert.DoesNotContain(" , 111 , ", daily)
        End Using
    End Sub

    <Fact>
    Public Sub RenameImportShortensTheNamesForTheScriptAndPutsThemBack()
        Using rig As New Rig()
            ' The script records the Import listing and the contents of Short.udatasmith, then
            ' creates done.flag.
            Dim run = rig.Script("run.sh", "ls Import > seen.txt; cat Import/Short.udatasmith >> seen.txt; touch done.flag")
            rig.WriteIni(WaitIni(rig, run, 1, "RenameImport=Short"))
            rig.DropFolder("Job_444_Tower")
            rig.Start()
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 444 , OK , "), 90), rig.Log)

            Dim seen = rig.ReadText("seen.txt")
            ' Short_Assets ends a listing line, and the paths inside the file name it too, so
            ' contents are renamed along with names.
            Assert.Contains("Short_Assets" & vbLf, seen)
            Assert.Contains("Short.udatasmith", seen)
            Assert.Contains("Short_Assets/m1.udsmesh", seen)
            ' Afterwards both names and contents carry the job's name again.
            Dim delivered = rig.ReadText("Import/Job_444_Tower.udatasmith")
            Assert.Contains("Job_444_Tower_Assets/m1.udsmesh", delivered)
            Assert.DoesNotContain("Short", delivered)
            Assert.True(File.Exists(rig.PathOf("Import/Job_444_Tower_Assets/m1.udsmesh")))
        End Using
    End Sub

End Class
