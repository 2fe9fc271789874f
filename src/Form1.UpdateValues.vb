Imports System.IO, System.Threading, System.ComponentModel, System.Security.AccessControl

Imports System.Data, System.Text, System.Text.RegularExpressions

Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports System.Drawing.Bitmap

Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expands %name% placeholders in strValue and returns the result as an Object. Nothing is done
    ''' unless the text is non-empty and holds a "%". Matching is case-sensitive, because both
    ''' setargs and the direct Replace calls use binary comparison, so "%FileName%" is left as it
    ''' is. Values inserted by the direct Replace calls may themselves contain "%", and tokens
    ''' inside them are then expanded by the later steps in this method. The order of the steps
    ''' therefore matters.
    ''' </summary>
    Public Function UPdateValues(strValue As String)
        If Len(strValue) > 0 And InStr(strValue, "%") > 0 Then
            ' setargs leaves the token in place when the value is empty or contains "%". An unset
            ' field therefore shows up as a literal "%filename%" in the result.
            strValue = setargs(strValue, "%filename%", FileName)
            strValue = setargs(strValue, "%fullfilename%", FullProcessFile)
            strValue = setargs(strValue, "%project%", Project)
            strValue = setargs(strValue, "%projectname%", ProjectName)


            strValue = setargs(strValue, "%pauseprocessingfile%", PauseProcessingFile)

            strValue = setargs(strValue, "%appdata%", Environment.GetEnvironmentVariable("appdata"))

            strValue = setargs(strValue, "%buildlogfile%", BuildLogFile)
            strValue = setargs(strValue, "%resavelogfile%", ReSaveLogFile)
            strValue = setargs(strValue, "%importlogfile%", ImportLogFile)
            strValue = setargs(strValue, "%lightinglogfile%", LightingLogFile)

            ' Each folder block adds a trailing backslash to the shared field itself, not a copy,
            ' so the change lasts after this call. For example, BuildFolder "C:\Build" becomes
            ' "C:\Build\" from then on, and "%buildfolder%log.txt" expands to "C:\Build\log.txt".
            If Len(BuildFolder) > 0 Then
                If Mid(BuildFolder, Len(BuildFolder), 1) <> "\" Then BuildFolder = BuildFolder & "\"
                strValue = Replace(strValue, "%buildfolder%", BuildFolder)
            End If

            If Len(ImportFolder) > 0 Then
                If Mid(ImportFolder, Len(ImportFolder), 1) <> "\" Then ImportFolder = ImportFolder & "\"
                strValue = Replace(strValue, "%importfolder%", ImportFolder)
            End If

            If Len(CheckFolder) > 0 Then
                If Mid(CheckFolder, Len(CheckFolder), 1) <> "\" Then CheckFolder = CheckFolder & "\"
                strValue = Replace(strValue, "%checkfolder%", CheckFolder)
            End If

            If Len(PreCleanFolder) > 0 Then
                If Mid(PreCleanFolder, Len(PreCleanFolder), 1) <> "\" Then PreCleanFolder = PreCleanFolder & "\"
                strValue = Replace(strValue, "%precleanfolder%", PreCleanFolder)
            End If
            If Len(OutJobFolder) > 0 Then
                If Mid(OutJobFolder, Len(OutJobFolder), 1) <> "\" Then OutJobFolder = OutJobFolder & "\"
                strValue = Replace(strValue, "%outjobfolder%", OutJobFolder)
            End If


            If Len(CompletedFolder) > 0 Then
                If Mid(CompletedFolder, Len(CompletedFolder), 1) <> "\" Then CompletedFolder = CompletedFolder & "\"
                ' This folder goes through setargs instead of Replace, so a CompletedFolder value
                ' containing "%" is not substituted here.
                strValue = setargs(strValue, "%completedfolder%", CompletedFolder)
            End If

            If Len(MoveFolder) > 0 Then
                If Mid(MoveFolder, Len(MoveFolder), 1) <> "\" Then MoveFolder = MoveFolder & "\"
                strValue = Replace(strValue, "%movefolder%", MoveFolder)
            End If

            If Len(SavedFolder) > 0 Then
                If Mid(SavedFolder, Len(SavedFolder), 1) <> "\" Then SavedFolder = SavedFolder & "\"
                strValue = Replace(strValue, "%savedlogfolder%", SavedFolder)
            End If

            If Len(MoveToFolder) > 0 Then
                If Mid(MoveToFolder, Len(MoveToFolder), 1) <> "\" Then MoveToFolder = MoveToFolder & "\"
                strValue = Replace(strValue, "%movetofolder%", MoveToFolder)
            End If

            If Len(MoveDataSmithtoFolder) > 0 Then
                If Mid(MoveDataSmithtoFolder, Len(MoveDataSmithtoFolder), 1) <> "\" Then MoveDataSmithtoFolder = MoveDataSmithtoFolder & "\"
                strValue = Replace(strValue, "%movedatasmithtofolder%", MoveDataSmithtoFolder)
            End If


            If Len(MoveToCheck) > 0 Then
                If Mid(MoveToCheck, Len(MoveToCheck), 1) <> "\" Then MoveToCheck = MoveToCheck & "\"
                strValue = Replace(strValue, "%movetocheck%", MoveToCheck)
            End If

            ' Unlike the folder values above, MoveSuccessCheck and the values after it get no
            ' trailing backslash.
            If Len(MoveSuccessCheck) > 0 Then strValue = Replace(strValue, "%movesuccesscheck%", MoveSuccessCheck)

            If Len(OutJobFile) > 0 Then
                strValue = Replace(strValue, "%outjobfile%", OutJobFile)
            End If


            If Len(LogFile) > 0 Then strValue = Replace(strValue, "%logfile%", LogFile)


            If Len(AppendDailyLog) > 0 Then strValue = Replace(strValue, "%appenddailylogfile%", AppendDailyLog)


            If Len(StripFromFolderName) > 0 Then strValue = Replace(strValue, "%stripfromfoldername%", StripFromFolderName)

            If Len(FileFolderName) > 0 Then strValue = Replace(strValue, "%filefoldername%", FileFolderName)
            If Len(UnZippedFolder) > 0 Then strValue = Replace(strValue, "%unzippedfolder%", UnZippedFolder)

            If Len(RenameImport) > 0 Then strValue = Replace(strValue, "%renameimport%", RenameImport)


            If Len(ErrorText) > 0 Then strValue = Replace(strValue, "%errortext%", ErrorText)
            If Len(OKText) > 0 Then strValue = Replace(strValue, "%oktext%", OKText)

            If Len(ErrorFile) > 0 Then strValue = Replace(strValue, "%errorfile%", ErrorFile)
            If Len(PreRunScript) > 0 Then strValue = Replace(strValue, "%prerunscript%", PreRunScript)

            If Len(CleanUpScript) > 0 Then strValue = Replace(strValue, "%cleanupscript%", CleanUpScript)

            If Len(TerminateScript) > 0 Then strValue = Replace(strValue, "%terminatescript%", TerminateScript)

            If Len(AdditionalFileName) > 0 Then strValue = Replace(strValue, "%additionalfilename%", AdditionalFileName)


            If Len(MoveFile) > 0 Then strValue = Replace(strValue, "%movefile%", MoveFile)
            If Len(MoveFileCheck) > 0 Then strValue = Replace(strValue, "%movefilecheck%", MoveFileCheck)

            If Len(BuildFolderName) > 0 Then strValue = Replace(strValue, "%buildfoldername%", BuildFolderName)

            If Len(CleanImport) > 0 Then strValue = Replace(strValue, "%cleanimport%", CleanImport)

            If Len(ServerName) > 0 Then strValue = Replace(strValue, "%servername%", ServerName)

            ' The job number is extracted at most until it is accepted. FoundJobNumber blocks this
            ' block from running again after success. JobNumberRegexValue picks which split piece
            ' to keep, and it defaults to the first. Pieces equal to a single space are skipped.
            If Len(JobNumberREGEX) > 0 And FoundJobNumber = False Then ' use regex to get a clean job number
                ' lets see if we have a regular job number with no invalid characters
                Dim regexmatch As Integer = 1
                If Len(JobNumberRegexValue) > 0 Then
                    regexmatch = JobNumberRegexValue
                End If
                ' A JobNumber that still contains "%" is left untouched.
                If InStr(JobNumber, "%") = 0 Then
                    ' JobNumber is overwritten before it is validated. If AllDigits rejects the
                    ' value, FoundJobNumber stays False, and the next call splits this
                    ' already-reduced value again. For example, "12345_Smith House" split on "_"
                    ' keeps "12345" and is accepted only if AllDigits returns True.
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

            ' Design, Address and Customer follow the same steps as the job number but skip the
            ' AllDigits check. A non-empty piece is accepted at once.
            If Len(DesignREGEX) > 0 And FoundDesign = False Then
                Dim regexmatch As Integer = 1
                If Len(DesignRegexValue) > 0 Then
                    regexmatch = DesignRegexValue
                End If
                If InStr(Design, "%") = 0 Then
                    Design = getREGEXvalue(Design, DesignREGEX, " ", regexmatch)

                    If Len(Trim(Design)) > 0 Then
                        ' PruneEither removes only one leading and one trailing underscore, so
                        ' "_Kitchen_Plan_" becomes "Kitchen_Plan" and the inner underscores stay.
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
                        ' Address is cleaned the same way as Design. Only the underscores at its
                        ' ends are removed.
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
                        ' Customer loses every underscore and is then trimmed, so "Smith_Jones_"
                        ' becomes "SmithJones".
                        Customer = Trim(Replace(Customer, "_", ""))
                        AddDebug(" SET Customer='" & Customer & "'", True)
                        FoundCustomer = True
                    End If
                End If
            End If

            ' These four tokens are substituted only after the extraction blocks above, so they
            ' receive the reduced values. Moving these lines earlier would insert the raw values
            ' instead.
            strValue = setargs(strValue, "%jobnumber%", JobNumber)
            strValue = setargs(strValue, "%design%", Design)
            strValue = setargs(strValue, "%address%", Address)
            strValue = setargs(strValue, "%customer%", Customer)

            strValue = setargs(strValue, "%dsmith%", dSmith)

            ' Environ returns an empty string for an unset variable. setargs then leaves the
            ' token, for example "%userfolder%", in the text.
            strValue = setargs(strValue, "%username%", Environ("USERNAME"))
            strValue = setargs(strValue, "%userfolder%", Environ("USERFOLDER"))
            strValue = setargs(strValue, "%userprofile%", Environ("USERPROFILE"))
            strValue = setargs(strValue, "%userdomain%", Environ("USERDOMAIN"))


            strValue = setargs(strValue, "%programfilesx86%", Environ("ProgramFiles(x86)"))
            strValue = setargs(strValue, "%programfiles%", Environ("ProgramFiles"))

            strValue = setargs(strValue, "%killscript%", KillSCRIPT)

            strValue = setargs(strValue, "%virusfile%", VirusFile)

        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Replaces strName in strarg with strvalue. It returns strarg unchanged when strvalue is empty
    ''' or contains "%", so a value holding a token is never inserted. For example,
    ''' setargs("C:\%project%\x", "%project%", "Alpha") gives "C:\Alpha\x". strName is lowercased
    ''' before the search, but strarg is not, so only lowercase tokens in the text match.
    ''' </summary>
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

    ''' <summary>
    ''' The timer is stopped for the length of the work. AddDebug calls Application.DoEvents, which
    ''' could otherwise deliver another Tick and re-enter this handler while a folder check is still
    ''' running. If any of the three calls throws, the lines that restart the timer are not reached
    ''' and it stays stopped.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Timer1.Enabled = False
        CheckAFolder(CheckFolder)
        KillProcesses()
        CleanFiles()

        Timer1.Enabled = True
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Runs a .vbs/.wsf file through cscript, a .bat/.cmd file through cmd /C, and a
    ''' .ps1/.psm1/.psd1 file through powershell -file. Any other file name, including .exe, is
    ''' passed on unchanged. The command's output is not returned; only the elapsed time is kept in
    ''' LastScriptCalcTime.
    ''' </summary>
    Public Sub RunApp(FileName As String, Arguments As String, anyOutput As Boolean)

        ' The reset means LastScriptCalcTime stays 0 if anything below throws before the timing is
        ' recorded.
        LastScriptCalcTime = 0
        Dim CallerArguments As String = Arguments
        ' Or evaluates both sides, so every Substring test runs for each name. This guard keeps
        ' the five-character tests at a start index of zero or more. The extension tests are
        ' case-sensitive, so "RUN.BAT" falls through unchanged.
        If FileName.Length > 4 Then

            If (FileName.Substring(FileName.Length - 4) = ".vbs" Or FileName.Substring(FileName.Length - 4) = ".wsf") And InStr(LCase(FileName), "cscript.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe "
                Else
                    FileName = "cscript.exe "
                End If
                If InStr(LCase(Arguments), "//NoLogo") = 0 Then
                    ' For example, FileName "C:\s\a.vbs" with Arguments "x y" becomes cscript with
                    ' the arguments //NoLogo "C:\s\a.vbs" x y.
                    Arguments = "//NoLogo " & Chr(34) & Prune(Arguments, Chr(34)) & Chr(34) & " " & CallerArguments
                End If
            ElseIf (FileName.Substring(FileName.Length - 4) = ".bat" Or FileName.Substring(FileName.Length - 4) = ".cmd") And InStr(LCase(FileName), "cmd.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe "
                Else
                    FileName = "cmd.exe"
                End If
                ' One surrounding pair of quotes is removed first, so a path that is already
                ' quoted is not wrapped in quotes twice.
                Arguments = Prune(Arguments, Chr(34))
                Arguments = "/C " & Chr(34) & Arguments & Chr(34) & " " & CallerArguments
            ElseIf (FileName.Substring(FileName.Length - 4) = ".ps1" Or FileName.Substring(FileName.Length - 5) = ".psm1" Or FileName.Substring(FileName.Length - 5) = ".psd1") And InStr(LCase(FileName), "powershell.exe") = 0 Then
                Arguments = FileName
                If My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe "
                ElseIf My.Computer.FileSystem.FileExists(Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
                    FileName = Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe "
                Else
                    FileName = "powershell.exe"
                End If
                Arguments = Prune(Arguments, Chr(34))
                ' For example, "C:\p\t.ps1" with caller arguments "-v" becomes -file "C:\p\t.ps1"
                ' -v.
                Arguments = "-file " & Chr(34) & Arguments & Chr(34) & " " & CallerArguments


            End If

        End If
        ' Arguments that are empty or only spaces are passed as Nothing, and no Arg line is logged
        ' for them.
        If Len(Trim(Arguments)) = 0 Then Arguments = Nothing
        If FileName IsNot Nothing Then
            If anyOutput Then AddDebug(" Run ->" & FileName, True)
        End If
        If Arguments IsNot Nothing Then
            If anyOutput Then AddDebug(" Arg ->" & Arguments, True)
        End If
        Dim timeStart As DateTime = DateTime.Now

        ' The wait limit is given in milliseconds: ScriptWaitMins of 5 gives 5 * 60 * 1000 =
        ' 300000. The returned output is stored but not used after this line.
        Dim shOutput As Object = ExecuteShellCommand(FileName, Arguments, ScriptWaitMins * 60 * 1000)
        Windows.Forms.Application.DoEvents()

        Dim timeStop As DateTime = DateTime.Now
        ' LastScriptCalcTime counts minute boundaries crossed between the two timestamps, the same
        ' way as in RunFileResult.
        LastScriptCalcTime = DateDiff("n", timeStart, timeStop)


    End Sub


End Class
