' Runs at form load to prepare and report the folder-watching process. It sets tooltips, points
' the CPU counter at the processor total, reads CheckFolder.ini from the program folder, and
' probes for up to four Nvidia GPUs by running the tool at the nVIDIA path, showing one usage
' label per GPU found. It then writes every setting to the debug log between star banners and
' starts Timer1 last. The dump reports values as they stand after ReadINI, so ReadINI must come
' first. ShowIfnotBlank adds hint text to a logged setting only when the setting has a value.
Imports System.IO
Imports System.Drawing.Color
Imports System.Text.RegularExpressions
Imports System.Net.Mail

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        roundCorners(Me)
        ToolTip1.SetToolTip(Button1, "Close")
        ToolTip1.SetToolTip(LabelCPU, "CPU Usage")
        ToolTip1.SetToolTip(labelGPU1, "GPU-1 Usage")
        ToolTip1.SetToolTip(LabelGPU2, "GPU-2 Usage")
        ToolTip1.SetToolTip(LabelGPU3, "GPU-3 Usage")
        ToolTip1.SetToolTip(LabelGPU4, "GPU-4 Usage")
        Dim probeOutput As String = ""
        Dim index As Integer = 0
        Dim amPm As String = "AM"
        Dim autoText As String = ""


        ' The "_Total" instance of "Processor" gives the load summed across all
        ' processors, not the load of one core.
        cpuCounter.CategoryName = "Processor"
        cpuCounter.CounterName = "% Processor Time"
        cpuCounter.InstanceName = "_Total"

        ' The INI is always taken from the executable's own folder. The GPU probe, the AM/PM
        ' choice and the settings dump below all run after this read.
        lpFilename = My.Application.Info.DirectoryPath & "\" & "CheckFolder.ini"
        ReadINI(lpFilename)
        AddDebug("", False)

        AddDebug("Detecting Server Nvidia GPUs", True)
        ' Without a file at the nVIDIA path the probe is skipped, GPUStats is not set here, MaxGPU
        ' keeps its current value, and no GPU labels are shown unless MaxGPU is already above
        ' zero.
        If My.Computer.FileSystem.FileExists(nVIDIA) Then
            AddDebug("Found '" & nVIDIA & "'", True)
            GPUStats = True
            MaxGPU = 0
            ' The probe counts down from the highest device. It tries "-i 3", "-i 2", and so on.
            ' The first output without "No devices were found" sets MaxGPU to that device id plus
            ' one and ends the loop. With two GPUs, ids 3 and 2 fail and id 1 succeeds, so MaxGPU
            ' = 2.
            index = 4
            Do
                probeOutput = RunFileResult(nVIDIA, " -i " & (index - 1), False)
                If InStr(probeOutput, "No devices were found") = 0 Then
                    MaxGPU = index
                End If
                ' If no device answers, index reaches 0, which runs the tool with "-i -1". The
                ' loop then ends on index < 0, and MaxGPU stays 0.
                index -= 1
            Loop Until MaxGPU <> 0 Or index < 0
        End If
        ' Labels are shown cumulatively, so MaxGPU = 3 shows GPU-1 to GPU-3. A count above four
        ' still shows only the four labels.
        If MaxGPU > 0 Then
            AddDebug("Found " & MaxGPU & " GPU's", True)
            labelGPU1.Visible = True
            If MaxGPU > 1 Then
                LabelGPU2.Visible = True
            End If
            If MaxGPU > 2 Then
                LabelGPU3.Visible = True
            End If
            If MaxGPU > 3 Then
                LabelGPU4.Visible = True
            End If

            AddDebug("", True)
        End If
        ' amPm is only used in the CleanHour log line. Hours 13 and up are tagged PM, and the hour
        ' value itself is printed unchanged.
        If CleanHour > 12 Then
            amPm = "PM"
        End If
        ' Timer4 starts before the dump, while Timer1 is not started until the end of this method.
        Timer4.Enabled = True
        Timer4.Start()

        AddDebug(LineStars, True)
        AddDebug(LineStarsText("Initalizing Checkfolder Process"), True)
        AddDebug(LineStars, True)

        AddDebug("nVidia                 : " + UPdateValues(nVIDIA), True)
        AddDebug("Project                : " + UPdateValues(Project), True)
        AddDebug("ProjectName            : " + UPdateValues(ProjectName), True)
        AddDebug("BuildFolderName        : " + UPdateValues(BuildFolderName), True)
        AddDebug("CheckFolder            : " + UPdateValues(CheckFolder), True)
        AddDebug("BuildFolder            : " + UPdateValues(BuildFolder), True)
        AddDebug("ImportFolder           : " + UPdateValues(ImportFolder), True)
        AddDebug("StripFromFolderName    : " + UPdateValues(StripFromFolderName), True)
        AddDebug("RenameImport           : " + UPdateValues(RenameImport), True)
        AddDebug("CleanImportScript      : " + UPdateValues(CleanImport), True)
        AddDebug("PreCleanFolder         : " + UPdateValues(PreCleanFolder), True)
        AddDebug("CompletedFolder        : " + UPdateValues(CompletedFolder), True)
        AddDebug("OutJobFolder           : " + UPdateValues(OutJobFolder), True)
        AddDebug("PreRunScript           : " + UPdateValues(PreRunScript), True)

        AddDebug("ScriptWaitMins         : " & ScriptWaitMins & " mins", True)
        AddDebug("RunScript              : " + UPdateValues(RunScript), True)
        AddDebug("Args==>                : " + UPdateValues(ScriptArgs), True)
        AddDebug("PauseProcessingFile    : " + UPdateValues(PauseProcessingFile), True)
        AddDebug("WaitForFile            : " + UPdateValues(WaitForFile), True)
        AddDebug("CleanUpScript          : " + UPdateValues(CleanUpScript), True)
        AddDebug("TerminateScript        : " + UPdateValues(TerminateScript), True)
        AddDebug("FailedFolder           : " + UPdateValues(FailedFolder), True)
        AddDebug("ErrorFile              : " + UPdateValues(ErrorFile), True)
        AddDebug("ErrorText              : " + UPdateValues(ErrorText), True)
        AddDebug("OKText                 : " + UPdateValues(OKText), True)

        ' NotifyFile is read from index 1 to NotifyFileCount. Nothing is logged when the count is
        ' zero.
        If NotifyFileCount > 0 Then
            For index = 1 To NotifyFileCount
                ' The index becomes text and gets one leading space whenever it has fewer than ten
                ' digits. Index 3 becomes " 3", which keeps the label column roughly aligned.
                autoText = index
                If Len(autoText) < 10 Then
                    autoText = " " & autoText
                End If
                AddDebug("NotifyFile " & autoText & "          : " + ShowIfnotBlank(NotifyFile(index), " "), True)
            Next
        End If

        AddDebug("MoveFileCheck          : " + UPdateValues(MoveFileCheck), True)
        AddDebug("MoveFolder             : " + UPdateValues(MoveFolder), True)
        AddDebug("MoveToCheck            : " + UPdateValues(MoveToCheck), True)
        AddDebug("MoveToFolder           : " + UPdateValues(MoveToFolder), True)
        AddDebug("MoveSuccessCheck       : " + UPdateValues(MoveSuccessCheck), True)

        AddDebug("MoveDataSmithToFolder  : " + UPdateValues(MoveDataSmithtoFolder), True)
        ' The hint is added only when SaveCompleted is non-blank. It names the resolved
        ' CompletedFolder, so the reader sees where the kept package goes.
        AddDebug("SaveCompleted          : " + ShowIfnotBlank(SaveCompleted, " (If TRUE, A copy of the package Is left in " + UPdateValues(CompletedFolder)), True)
        AddDebug("KeepLogs               : " & KeepLogs, True)
        AddDebug("SavedLogFolder         : " + UPdateValues(SavedFolder), True)
        AddDebug("BuildLogFile           : " + UPdateValues(BuildLogFile), True)
        AddDebug("LightingLogFile        : " + UPdateValues(LightingLogFile), True)
        AddDebug("PackageLogFile         : " + UPdateValues(PackageLogFile), True)
        AddDebug("ImportLogFile          : " + UPdateValues(ImportLogFile), True)
        AddDebug("ResaveLogFile          : " + UPdateValues(ReSaveLogFile), True)
        AddDebug("AppendDailyLogFile     : " + UPdateValues(AppendDailyLog), True)
        AddDebug("DriveSpace             : " + ShowIfnotBlank(DriveSpace, " (Check this drive for free space just before the build script Is run)"), True)
        ' The human-readable size is worked out from MinSpace before ShowIfnotBlank is called.
        ' Both the byte count and the formatted size appear only when MinSpace has a value.
        AddDebug("MinSpace               : " + ShowIfnotBlank(MinSpace, " Bytes - " & FormatToHumanReadableFileSize(MinSpace) & ""), True)
        AddDebug("EmailServer            : " & EmailServer, True)
        AddDebug("EmailPort              : " & EmailPort, True)
        AddDebug("EmailSSL               : " & EmailSSL, True)
        AddDebug("EmailUsername          : " & EmailUsername, True)
        ' The password itself is never written to the log. Eight asterisks appear when any
        ' password is set, and nothing appears otherwise.
        AddDebug("EmailPassword          : " & If(Len(EmailPassword) > 0, "********", ""), True)
        AddDebug("EmailTo                : " & EmailTo, True)
        AddDebug("EmailFrom              : " + UPdateValues(EmailFrom), True)
        AddDebug("JobNumber              : " + ShowIfnotBlank(JobNumber, "  (Get the JobNumber using this value.)"), True)
        AddDebug("JobNumberREGEX         : " + ShowIfnotBlank(JobNumberREGEX, " (Regex Expression that creates seprated results.)"), True)
        AddDebug("JobNumberREGEXPos      : " + ShowIfnotBlank(JobNumberRegexValue, " (Get this nth result as the value.)"), True)
        AddDebug("Address                : " + ShowIfnotBlank(Address, "  (Get the Address using this value.)"), True)
        AddDebug("AddressREGEX           : " + ShowIfnotBlank(AddressREGEX, "  (Regex Expression that creates seprated results.)"), True)
        AddDebug("AddressREGEXPos        : " + ShowIfnotBlank(AddressRegexValue, " (Get this nth result as the value.)"), True)
        AddDebug("Design                 : " + ShowIfnotBlank(Design, "  (Get the Design using this value.)"), True)
        AddDebug("DesignREGEX            : " + ShowIfnotBlank(DesignREGEX, "  (Regex Expression that creates seprated results.)"), True)
        AddDebug("DesignREGEXPos         : " + ShowIfnotBlank(DesignRegexValue, "  (Get this nth result as the value.)"), True)
        AddDebug("Customer               : " + ShowIfnotBlank(Customer, "  (Get the Customer using this value.)"), True)
        AddDebug("CustomerREGEX          : " + ShowIfnotBlank(CustomerREGEX, "  (Regex Expression that creates seprated results.)"), True)
        AddDebug("CustomerREGEXPos       : " + ShowIfnotBlank(CustomerRegexValue, "  (Get this nth result as the value.)"), True)


        ' Each log-time entry writes three lines from parallel arrays that share index i, from 1
        ' to LogFileTimeCount. The label, start and stop values for one entry stay together.
        If LogFileTimeCount > 0 Then
            For index = 1 To LogFileTimeCount
                autoText = index
                If Len(autoText) < 10 Then
                    autoText = " " & autoText
                End If
                AddDebug("LogFileTime " & autoText & "         : " + ShowIfnotBlank(LogFileTime(index), " "), True)
                AddDebug("LogFileTimeStart " & autoText & "    : " + ShowIfnotBlank(LogFileTimeStart(index), " "), True)
                AddDebug("LogFileTimeStop  " & autoText & "    : " + ShowIfnotBlank(LogFileTimeStop(index), " "), True)
            Next
        End If

        ' Each special function logs its trigger file, its script and its notify file. All three
        ' come from parallel 1-based arrays of length specialcount.
        If specialcount > 0 Then
            For index = 1 To specialcount
                autoText = index
                If Len(autoText) < 10 Then
                    autoText = " " & autoText
                End If
                AddDebug("SpecialFunctions  " & autoText & "   : " + ShowIfnotBlank(specialfunctions(index), "  (If this file is found, then run the Script."), True)
                AddDebug("SpecialFunctionsRun " & autoText & " : " + ShowIfnotBlank(specialfunctionsrun(index), " (Run this Script.) "), True)
                AddDebug("SpecialFunctionNotify" & autoText & ": " + ShowIfnotBlank(specialfunctionnotify(index), " (Create This Text File in CheckBuild Folder.)"), True)
            Next

        End If

        AddDebug("KillProcess            : " & KillProcess, True)
        AddDebug("MaxProcessTime         : " + ShowIfnotBlank(MaxProcessTime, " Secs"), True)
        AddDebug("KillScript             : " & KillSCRIPT, True)
        AddDebug("CleanCompletedFolders  : " & CleanCompletedFolders, True)
        AddDebug("CleanLogFiles          : " & CleanLogFiles, True)
        AddDebug("CleanDays              : " + ShowIfnotBlank(CleanDays, " (Only Clean LogFiles & Completed Folders, if they are older than this number of Days.)"), True)
        AddDebug("CleanFailed            : " + ShowIfnotBlank(CleanFailed, " (If TRUE, Removes ALL Folders in the Failed Folder)"), True)
        AddDebug("CleanHour              : " + ShowIfnotBlank(CleanHour, " " & amPm & " (Hour that Clean Up Runs.)"), True)
        ' UPdateValues is applied first, so the blank check and the hint depend on the resolved
        ' VirusFile value, not the raw one.
        AddDebug("VirusFile              : " + ShowIfnotBlank(UPdateValues(VirusFile), " (File to Check for 'VirusOK' Text)"), True)
        AddDebug("VirusOK                : " & VirusOK, True)

        AddDebug(LineStars, True)
        AddDebug(LineStarsText("Checkfolder Process Started."), True)
        AddDebug(LineStars, True)


        ' Timer1 is started only after the settings are loaded and logged, so the listening work
        ' never runs with unread configuration.
        SetMessage("Listening.")
        ToolTip1.SetToolTip(Label1, "Just Listening..")
        Timer1.Enabled = True
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Returns the value unchanged when it is empty or only spaces, so hints are not attached to
    ''' missing settings. "5" with " Secs" gives "5 Secs", while "" gives "". No return type is
    ''' declared, so the result is an Object holding the string.
    ''' </summary>
    Public Function ShowIfnotBlank(strvalue As String, additionaltext As String)
        ShowIfnotBlank = strvalue
        If Len(Trim(strvalue)) > 0 Then
            ShowIfnotBlank = strvalue & additionaltext
        End If
    End Function

End Class
