''' <summary>The rules the jobs rest on: settings, placeholders and the text and number helpers.</summary>
Public Class RulesTests

    ''' <summary>
    ''' Writes the lines CRLF-joined to t.ini and calls ReadINI directly. The form is never shown,
    ''' so its Load event does not run.
    ''' </summary>
    Private Shared Function FormReading(rig As Rig, ParamArray lines() As String) As Form1
        Dim form As New Form1()
        File.WriteAllText(rig.PathOf("t.ini"), String.Join(vbCrLf, lines) & vbCrLf)
        form.ReadINI(rig.PathOf("t.ini"))
        Return form
    End Function

    <Fact>
    Public Sub ReadIniTakesKeysInAnyCaseUnderTheirSectionAndSkipsMalformedLines()
        Using rig As New Rig()
            ' A key before any section, a key with a space before "=", and an empty value all
            ' leave their placeholder unchanged. Section and key names match in any case, quotes
            ' are taken off, and a later duplicate key replaces an earlier one, as ErrorText
            ' "second" shows.
            Using form = FormReading(rig, "BuildFolder=/before-any-section\", "[Folders]", "CHECKFOLDER=""/quoted\""",
                                     "BuildFolder =/spaced-key\", "ImportFolder=/a=b\", "ImportFolder=/in\", "PreCleanFolder=",
                                     "[errors]", "ErrorText=first", "ErrorText=second")
                Assert.Equal("/quoted\|%buildfolder%|/in\|%precleanfolder%|second",
                             form.UPdateValues("%checkfolder%|%buildfolder%|%importfolder%|%precleanfolder%|%errortext%"))
            End Using
            ' With LF-only line ends CheckFolder is not taken, and its placeholder stays as
            ' written.
            File.WriteAllText(rig.PathOf("lf.ini"), "[folders]" & vbLf & "CheckFolder=/lf\" & vbLf)
            Using form As New Form1()
                form.ReadINI(rig.PathOf("lf.ini"))
                Assert.Equal("%checkfolder%", form.UPdateValues("%checkfolder%"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpdateValuesExpandsPlaceholdersAndCutsValuesWithTheirRegex()
        Using rig As New Rig()
            Using form = FormReading(rig, "[folders]", "ImportFolder=/in", "[start]",
                                     "JobNumber=Job_4711_Main_Street", "JobNumberREGEX=_", "JobNumberREGEXPos=2",
                                     "Address=Job_4711_Main_Street", "AddressREGEX=\d+", "AddressREGEXPos=2",
                                     "Design=Job_4711_Main_Street", "DesignREGEX=\d+", "DesignREGEXPos=1")
                ' Cutting at "_" takes the second piece, "4711". Cutting at digits gives
                ' "Main_Street" at position 2 and "Job" at position 1. "/in" gets a trailing "\",
                ' and an unknown placeholder is left as is.
                Assert.Equal("4711|Main_Street|Job|/in\|%nosuch%|",
                             form.UPdateValues("%jobnumber%|%address%|%design%|%importfolder%|%nosuch%|"))
                Assert.Equal("no placeholders", form.UPdateValues("no placeholders"))
            End Using
            Using form = FormReading(rig, "[start]", "Design=Job_4711_A", "DesignREGEX=\d+", "DesignREGEXPos=2",
                                     "Customer=Job_4711_Acme_Ltd", "CustomerREGEX=\d+", "CustomerREGEXPos=2")
                ' Customer comes back with its underscore removed ("AcmeLtd"), while Design's "A"
                ' is unchanged.
                Assert.Equal("A|AcmeLtd", form.UPdateValues("%design%|%customer%"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AMoveOrRenameOntoAnExistingFileIsNotReportedAsDone()
        Using rig As New Rig()
            Using form = FormReading(rig, "[logs]", "LogFile=" & rig.PathOf("CheckFolder.log"))
                File.WriteAllText(rig.PathOf("Check/a.zip"), "new")
                File.WriteAllText(rig.PathOf("Check/a.zip.chk"), "old")
                File.WriteAllText(rig.PathOf("Build/a.zip"), "old")
                ' Both the rename and the move target a file that already exists. The rename
                ' returns False, and the move is logged as FAILED, never OK.
                Assert.False(form.TryRenameFile(rig.Folder("Check") & "a.zip", "a.zip.chk"))
                form.MoveFiletoFolder(rig.Folder("Check") & "a.zip", rig.Folder("Build"))
                Assert.Contains("a.zip' - FAILED", rig.Log)
                Assert.DoesNotContain("a.zip' - OK", rig.Log)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetRegexValueSkipsExcludedPiecesAndFallsBackToTheLastKept()
        Using form As New Form1()
            ' In "a,,b,c" the empty piece is skipped, so position 2 is "b". In "a_b", position 5
            ' is past the end and falls back to the last kept piece, "b". Position 25 of 25
            ' numbers is expected to give "".
            Assert.Equal("b", form.getREGEXvalue("a,,b,c", ",", "", 2))
            Assert.Equal("b", form.getREGEXvalue("a_b", "_", " ", 5))
            Assert.Equal("", form.getREGEXvalue(String.Join(",", Enumerable.Range(1, 25)), ",", "", 25))
        End Using
    End Sub

    <Fact>
    Public Sub StripFromStringRemovesEachListedPiece()
        Using form As New Form1()
            ' Each comma-listed piece is removed: "_", "-" and ".dir" turn "Job_12-A.dir" into
            ' "Job12A". Empty input stays empty.
            Assert.Equal("Job12A", form.StripFromString("Job_12-A.dir", "_,-,.dir"))
            Assert.Equal("", form.StripFromString("", "_"))
        End Using
    End Sub

    <Fact>
    Public Sub CalcAverageLeavesOutZeroEntriesAndRoundsHalfToEven()
        Using form As New Form1()
            Dim times(5000) As Long
            times(1) = 10 : times(3) = 20
            ' Entries 1 to 3 are 10, 0 and 20. The zero is left out, so the average is (10 + 20) /
            ' 2 = 15. With a count of 5001 the result is expected to be 10, and all zeros give 0.
            Assert.Equal(15, form.CalcAverage(times, 3))
            Assert.Equal(10, form.CalcAverage(times, 5001))
            Assert.Equal(0, form.CalcAverage(New Long(5000) {}, 4))
            times(1) = 3 : times(2) = 2
            ' Entries 1 and 2 are 3 and 2, so the average is 2.5, which rounds half to even to 2.
            Assert.Equal(2, form.CalcAverage(times, 2))
        End Using
    End Sub

    <Fact>
    Public Sub FileSizesAreShownInTheirUnits()
        Using form As New Form1()
            ' 1500000 / 1048576 ≈ 1.43 MB and 1010 / 1024 ≈ 0.99 KB, while 500 stays in bytes. For
            ' the other formatter, 600 / 1024 ≈ 0.6 KB, 1073741824 is 1024³, giving 1.0 GB, and
            ' text that is not a number gives "0 Bytes".
            Assert.Equal("1.43 MB", form.FormatFileSize(1500000))
            Assert.Equal("500.00 Bytes", form.FormatFileSize(500))
            Assert.Equal("0.99 KB", form.FormatFileSize(1010))
            Assert.Equal("0.6 KB", form.FormatToHumanReadableFileSize(600))
            Assert.Equal("512.0 Bytes", form.FormatToHumanReadableFileSize(512))
            Assert.Equal("1.0 GB", form.FormatToHumanReadableFileSize("1073741824"))
            Assert.Equal("0 Bytes", form.FormatToHumanReadableFileSize("abc"))
        End Using
    End Sub

End Class
