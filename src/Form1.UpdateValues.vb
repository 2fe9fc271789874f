Imports System.IO, System.Threading, System.ComponentModel, System.Security.AccessControl

Imports System.Data, System.Text, System.Text.RegularExpressions

Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports System.Drawing.Bitmap

Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Function UPdateValues(ScriptArgs As String)
        If Len(ScriptArgs) > 0 And InStr(ScriptArgs, "%") > 0 Then
            ScriptArgs = setargs(ScriptArgs, "%filename%", FileName)
            ScriptArgs = setargs(ScriptArgs, "%fullfilename%", FullProcessFile)
            ScriptArgs = setargs(ScriptArgs, "%project%", Project)
            ScriptArgs = setargs(ScriptArgs, "%projectname%", ProjectName)


            ScriptArgs = setargs(ScriptArgs, "%pauseprocessingfile%", PauseProcessingFile)

            ScriptArgs = setargs(ScriptArgs, "%appdata%", Environment.GetEnvironmentVariable("appdata"))

            ScriptArgs = setargs(ScriptArgs, "%buildlogfile%", BuildLogFile)
            ScriptArgs = setargs(ScriptArgs, "%resavelogfile%", ReSaveLogFile)
            ScriptArgs = setargs(ScriptArgs, "%importlogfile%", ImportLogFile)
            ScriptArgs = setargs(ScriptArgs, "%lightinglogfile%", LightingLogFile)

            If Len(BuildFolder) > 0 Then
                If Mid(BuildFolder, Len(BuildFolder), 1) <> "\" Then BuildFolder = BuildFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%buildfolder%", BuildFolder)
            End If

            If Len(ImportFolder) > 0 Then
                If Mid(ImportFolder, Len(ImportFolder), 1) <> "\" Then ImportFolder = ImportFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%importfolder%", ImportFolder)
            End If

            If Len(CheckFolder) > 0 Then
                If Mid(CheckFolder, Len(CheckFolder), 1) <> "\" Then CheckFolder = CheckFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%checkfolder%", CheckFolder)
            End If

            If Len(PreCleanFolder) > 0 Then
                If Mid(PreCleanFolder, Len(PreCleanFolder), 1) <> "\" Then PreCleanFolder = PreCleanFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%precleanfolder%", PreCleanFolder)
            End If
            If Len(OutJobFolder) > 0 Then
                If Mid(OutJobFolder, Len(OutJobFolder), 1) <> "\" Then OutJobFolder = OutJobFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%outjobfolder%", OutJobFolder)
            End If


            If Len(CompletedFolder) > 0 Then
                If Mid(CompletedFolder, Len(CompletedFolder), 1) <> "\" Then CompletedFolder = CompletedFolder & "\"
                ScriptArgs = setargs(ScriptArgs, "%completedfolder%", CompletedFolder)
            End If

            If Len(MoveFolder) > 0 Then
                If Mid(MoveFolder, Len(MoveFolder), 1) <> "\" Then MoveFolder = MoveFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%movefolder%", MoveFolder)
            End If

            If Len(SavedFolder) > 0 Then
                If Mid(SavedFolder, Len(SavedFolder), 1) <> "\" Then SavedFolder = SavedFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%savedlogfolder%", SavedFolder)
            End If

            If Len(MoveToFolder) > 0 Then
                If Mid(MoveToFolder, Len(MoveToFolder), 1) <> "\" Then MoveToFolder = MoveToFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%movetofolder%", MoveToFolder)
            End If

            If Len(MoveDataSmithtoFolder) > 0 Then
                If Mid(MoveDataSmithtoFolder, Len(MoveDataSmithtoFolder), 1) <> "\" Then MoveDataSmithtoFolder = MoveDataSmithtoFolder & "\"
                ScriptArgs = Replace(ScriptArgs, "%movedatasmithtofolder%", MoveDataSmithtoFolder)
            End If


            If Len(MoveToCheck) > 0 Then
                If Mid(MoveToCheck, Len(MoveToCheck), 1) <> "\" Then MoveToCheck = MoveToCheck & "\"
                ScriptArgs = Replace(ScriptArgs, "%movetocheck%", MoveToCheck)
            End If

            If Len(MoveSuccessCheck) > 0 Then ScriptArgs = Replace(ScriptArgs, "%movesuccesscheck%", MoveSuccessCheck)

            If Len(OutJobFile) > 0 Then
                ScriptArgs = Replace(ScriptArgs, "%outjobfile%", OutJobFile)
            End If


            If Len(LogFile) > 0 Then ScriptArgs = Replace(ScriptArgs, "%logfile%", LogFile)


            If Len(AppendDailyLog) > 0 Then ScriptArgs = Replace(ScriptArgs, "%appenddailylogfile%", AppendDailyLog)


            If Len(StripFromFolderName) > 0 Then ScriptArgs = Replace(ScriptArgs, "%stripfromfoldername%", StripFromFolderName)

            If Len(FileFolderName) > 0 Then ScriptArgs = Replace(ScriptArgs, "%filefoldername%", FileFolderName)
            If Len(UnZippedFolder) > 0 Then ScriptArgs = Replace(ScriptArgs, "%unzippedfolder%", UnZippedFolder)

            If Len(RenameImport) > 0 Then ScriptArgs = Replace(ScriptArgs, "%renameimport%", RenameImport)


            If Len(CheckErrors) > 0 Then ScriptArgs = Replace(ScriptArgs, "%errortext%", CheckErrors)
            If Len(OKText) > 0 Then ScriptArgs = Replace(ScriptArgs, "%oktext%", OKText)

            If Len(ErrorFile) > 0 Then ScriptArgs = Replace(ScriptArgs, "%errorfile%", ErrorFile)
            If Len(PreRunScript) > 0 Then ScriptArgs = Replace(ScriptArgs, "%prerunscript%", PreRunScript)

            If Len(CleanUpScript) > 0 Then ScriptArgs = Replace(ScriptArgs, "%cleanupscript%", CleanUpScript)

            If Len(TerminateScript) > 0 Then ScriptArgs = Replace(ScriptArgs, "%terminatescript%", TerminateScript)

            If Len(AdditionalFileName) > 0 Then ScriptArgs = Replace(ScriptArgs, "%additionalfilename%", AdditionalFileName)


            If Len(MoveFile) > 0 Then ScriptArgs = Replace(ScriptArgs, "%movefile%", MoveFile)
            If Len(MoveFileCheck) > 0 Then ScriptArgs = Replace(ScriptArgs, "%movefilecheck%", MoveFileCheck)

            If Len(BuildFolderName) > 0 Then ScriptArgs = Replace(ScriptArgs, "%buildfoldername%", BuildFolderName)

            If Len(CleanImport) > 0 Then ScriptArgs = Replace(ScriptArgs, "%cleanimport%", CleanImport)

            If Len(ServerName) > 0 Then ScriptArgs = Replace(ScriptArgs, "%servername%", ServerName)

            If Len(JobNumberREGEX) > 0 And FoundJobNumber = False Then ' use regex to get a clean job number
                ' lets see if we have a regular job number with no invalid characters
                Dim regexmatch As Integer = 1
                If Len(JobNumberRegexValue) > 0 Then
                    regexmatch = JobNumberRegexValue
                End If
                If InStr(JobNumber, "%") = 0 Then
                    JobNumber = getREGEXvalue(JobNumber, JobNumberREGEX, " ", regexmatch)
                    JobNumber = Trim(Replace(JobNumber, "_", ""))
                    If Len(Trim(JobNumber)) > 0 Then
                        If AllDigits(JobNumber) Then
                            AddDebug(" SET JobNumber='" & JobNumber & "'", True)
                            FoundJobNumber = True
                        End If
                    End If
                End If
            End If

            If Len(DesignREGEX) > 0 And FoundDesign = False Then
                Dim regexmatch As Integer = 1
                If Len(DesignRegexValue) > 0 Then
                    regexmatch = DesignRegexValue
                End If
                If InStr(Design, "%") = 0 Then
                    Design = getREGEXvalue(Design, DesignREGEX, " ", regexmatch)

                    If Len(Trim(Design)) > 0 Then
                        Design = PruneEither(Design, "_")
                        AddDebug(" SET Design='" & Design & "'", True)
                        FoundDesign = True
                    End If
                End If
            End If


            If Len(AddressREGEX) > 0 And FoundAddress = False Then
                Dim regexmatch As Integer = 1
                If Len(AddressRegexValue) > 0 Then
                    regexmatch = AddressRegexValue
                End If
                If InStr(Address, "%") = 0 Then
                    Address = getREGEXvalue(Address, AddressREGEX, " ", regexmatch)
                    If Len(Trim(Address)) > 0 Then
                        Address = PruneEither(Address, "_")
                        AddDebug(" SET Address='" & Address & "'", True)
                        FoundAddress = True
                    End If
                End If
            End If

            If Len(CustomerREGEX) > 0 And FoundCustomer = False Then
                Dim regexmatch As Integer = 1
                If Len(CustomerRegexValue) > 0 Then
                    regexmatch = CustomerRegexValue
                End If
                If InStr(Customer, "%") = 0 Then
                    Customer = getREGEXvalue(Customer, CustomerREGEX, " ", regexmatch)
                    If Len(Trim(Customer)) > 0 Then
                        Customer = Trim(Replace(Customer, "_", ""))
                        AddDebug(" SET Customer='" & Customer & "'", True)
                        FoundCustomer = True
                    End If
                End If
            End If

            ScriptArgs = setargs(ScriptArgs, "%jobnumber%", JobNumber)
            ScriptArgs = setargs(ScriptArgs, "%design%", Design)
            ScriptArgs = setargs(ScriptArgs, "%address%", Address)
            ScriptArgs = setargs(ScriptArgs, "%customer%", Customer)

            ScriptArgs = setargs(ScriptArgs, "%dsmith%", dSmith)

            ScriptArgs = setargs(ScriptArgs, "%username%", Environ("USERNAME"))
            ScriptArgs = setargs(ScriptArgs, "%userfolder%", Environ("USERFOLDER"))
            ScriptArgs = setargs(ScriptArgs, "%userprofile%", Environ("USERPROFILE"))
            ScriptArgs = setargs(ScriptArgs, "%userdomain%", Environ("USERDOMAIN"))


            ScriptArgs = setargs(ScriptArgs, "%programfilesx86%", Environ("ProgramFiles(x86)"))
            ScriptArgs = setargs(ScriptArgs, "%programfiles%", Environ("ProgramFiles"))

            ScriptArgs = setargs(ScriptArgs, "%killscript%", KillSCRIPT)

            ScriptArgs = setargs(ScriptArgs, "%virusfile%", VirusFile)

        End If
        Return ScriptArgs
    End Function

    Public Function setargs(ByVal strarg As String, ByVal strName As String, ByVal strvalue As String)
        If Len(strvalue) > 0 Then
            If InStr(strvalue, "%") = 0 Then
                Return Replace(strarg, LCase(strName), strvalue)
            Else
                Return strarg
            End If
        Else
            Return strarg
        End If
    End Function

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Timer1.Enabled = False
        CheckAFolder(CheckFolder)
        KillProcesses()
        CleanFiles()

        Timer1.Enabled = True
        Timer1.Start()

    End Sub

    Public Sub RunApp(FileName As String, Arguments As String, anyOutput As Boolean)

        LastScriptCalcTime = 0
        Dim p As Boolean = False
        Dim limit As String = Arguments
        If FileName.Length > 4 Then

            If (FileName.Substring(FileName.Length - 4) = ".vbs" Or FileName.Substring(FileName.Length - 4) = ".wsf") And InStr(LCase(FileName), "cscript.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe "
                Else
                    FileName = "cscript.exe "
                End If
                If InStr(LCase(Arguments), "//NoLogo") = 0 Then
                    Arguments = "//NoLogo " & Chr(34) & Prune(Arguments, Chr(34)) & Chr(34) & " " & limit
                End If

                p = True
            ElseIf (FileName.Substring(FileName.Length - 4) = ".bat" Or FileName.Substring(FileName.Length - 4) = ".cmd") And InStr(LCase(FileName), "cmd.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe "
                Else
                    FileName = "cmd.exe"
                End If
                p = True
                Arguments = Prune(Arguments, Chr(34))
                Arguments = "/C " & Chr(34) & Arguments & Chr(34) & " " & limit
            ElseIf (FileName.Substring(FileName.Length - 4) = ".ps1" Or FileName.Substring(FileName.Length - 5) = ".psm1" Or FileName.Substring(FileName.Length - 5) = ".psd1") And InStr(LCase(FileName), "powershell.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe "
                ElseIf My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe "
                Else
                    FileName = "powershell.exe"
                End If
                p = True
                Arguments = Prune(Arguments, Chr(34))
                Arguments = "-file " & Chr(34) & Arguments & Chr(34) & " " & limit


            End If

        End If
        If Len(Trim(Arguments)) = 0 Then Arguments = Nothing
        If FileName IsNot Nothing Then
            If anyOutput Then AddDebug(" Run ->" & FileName, True)
        End If
        If Arguments IsNot Nothing Then
            If anyOutput Then AddDebug(" Arg ->" & Arguments, True)
        End If
        Dim timeStart As DateTime = DateTime.Now

        Dim shOutput As Object = ExecuteShellCommand(FileName, Arguments, ScriptWaitMins * 60 * 1000)
        Windows.Forms.Application.DoEvents()

        Dim timeStop As DateTime = DateTime.Now
        LastScriptCalcTime = DateDiff("n", timeStart, timeStop)


    End Sub


End Class
