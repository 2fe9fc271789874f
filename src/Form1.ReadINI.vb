' Loads program settings from an INI-style text file into fields of Form1 in a single pass.
' ReadINI reads the whole file, splits it into lines and tracks the current [section] header. Each
' name=value line is routed to a field chosen by the lowercased section and key names. Most keys
' overwrite one field; a few repeatable keys append to fixed-capacity arrays through shared
' counters, and companion keys attach to the entry appended last. Runtime errors are suppressed
' for the whole load, so a failing statement is skipped instead of aborting it.
Imports System.IO
Imports System.IO.Compression
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Read INI"
    ''' <summary>
    ''' Does nothing when the file is missing, leaving every setting at its current value, and
    ''' settings absent from the file are left untouched as well. The list counters (specialcount,
    ''' MaxErr, MaxSoftErr, LogFileTimeCount, NotifyFileCount) are not reset here, so a second call
    ''' appends after whatever entries the counters already point past.
    ''' </summary>
    Public Sub ReadINI(ByVal strFileName As String)
        If My.Computer.FileSystem.FileExists(strFileName) Then
            ' Resume Next makes every failing statement below fall through to the next one, so an
            ' assignment that throws, such as a number conversion, leaves its target field as it
            ' was and parsing simply continues.
            Err.Clear() : On Error Resume Next
            ' The whole file is read at once before any parsing starts.
            Dim strFileData As String = System.IO.File.ReadAllText(strFileName)
            ' The result of GetMD5Hash for the file name is stored in IniHashValue before parsing,
            ' so it is updated whenever the file exists, even if the file turns out to be empty.
            IniHashValue = GetMD5Hash(strFileName)
            Dim line As String
            Dim strKey As String = ""
            Dim strLine As String = ""
            Dim strSection As String = ""
            Dim fileLines() As String
            Dim keyValue() As String

            ' A zero-length file skips all parsing and changes no setting.
            If Len(strFileData) > 0 Then
                ' Lines are split only on CR+LF pairs, so each line must end with that
                ' two-character sequence for the next line to be seen on its own.
                fileLines = Split(strFileData, vbCrLf)
                For Each line In fileLines
                    ' Headers are recognised on the trimmed line and need at least three
                    ' characters, so "[]" is ignored while "[x]" is accepted.
                    If Len(Trim(line)) > 2 Then
                        If Mid(Trim(line), 1, 1) = "[" And Mid(Trim(line), Len(Trim(line)), 1) = "]" Then
                            ' The text between the brackets becomes the current section, for
                            ' example "  [Folders] " gives "Folders". It stays in effect for all
                            ' following lines until the next header and is lowercased only when
                            ' compared below.
                            strSection = Mid(Trim(line), 2, Len(Trim(line)) - 2)
                        End If
                    End If
                    ' Key/value parsing runs on every line longer than two characters, header
                    ' lines included; a header has no "=" and so drops out at the two-part check.
                    If Len(line) > 2 Then
                        ' Splitting on every "=" means a value that itself contains "=" yields
                        ' three or more parts, and the whole line is then ignored.
                        keyValue = line.Split("=")
                        If keyValue.Length = 2 Then
                            ' The key is not trimmed, so "CheckFolder = C:\x" gives the key
                            ' "CheckFolder " (with a trailing space), which matches no case below;
                            ' the name must sit directly against the "=".
                            strKey = keyValue(0)
                            ' The raw value after the "=" is passed through Prune together with
                            ' the double-quote character before it is used.
                            strLine = Prune(keyValue(1), Chr(34))
                            ' Lines with an empty key or an empty value are skipped, so the file
                            ' cannot set a setting to an empty string; its earlier value remains.
                            If Len(strKey) > 0 And Len(strLine) > 0 Then
                                ' Section and key names are compared in lowercase, so matching
                                ' ignores letter case. Lines before the first header have an empty
                                ' section and match nothing. Unknown sections or keys are ignored,
                                ' and when a single-value key repeats, the last occurrence wins.
                                Select Case LCase(strSection)
                                    Case "folders"
                                        Select Case LCase(strKey)
                                            Case "checkfolder"
                                                Me.CheckFolder = strLine
                                            Case "buildfolder"
                                                BuildFolder = strLine
                                            Case "importfolder"
                                                ImportFolder = strLine
                                            Case "completedfolder"
                                                CompletedFolder = strLine
                                            Case "precleanfolder"
                                                PreCleanFolder = strLine
                                            Case "outjobfolder"
                                                OutJobFolder = strLine
                                            Case "failedfolder"
                                                FailedFolder = strLine
                                        End Select
                                    Case "scripts"
                                        Select Case LCase(strKey)
                                            Case "runscript"
                                                RunScript = strLine
                                            Case "args"
                                                ScriptArgs = strLine
                                            Case "waitforfile"
                                                WaitForFile = strLine
                                            Case "cleanupscript"
                                                CleanUpScript = strLine
                                            Case "prerunscript"
                                                PreRunScript = strLine
                                            Case "terminatescript"
                                                TerminateScript = strLine
                                            Case "cleanimport"
                                                CleanImport = strLine
                                            Case "specialfunction"
                                                ' Each specialfunction line takes the next slot, so
                                                ' the first one lands at index 1. Once 50 are
                                                ' stored, further specialfunction lines are dropped.
                                                If specialcount < 50 Then
                                                    specialcount = specialcount + 1
                                                    specialfunctions(specialcount) = strLine
                                                End If
                                            ' The script and notify keys write to the slot of the
                                            ' most recent specialfunction, so they must come after
                                            ' it in the file. After the cap is reached, they keep
                                            ' overwriting slot 50.
                                            Case "specialfunctionscript"
                                                specialfunctionsrun(specialcount) = strLine
                                            Case "specialfunctionnotify"
                                                specialfunctionnotify(specialcount) = strLine
                                        End Select
                                    Case "start"
                                        Select Case LCase(strKey)
                                            Case "scriptwaitmins"
                                                ScriptWaitMins = strLine
                                                ' Values above 120 are clamped, for example 300
                                                ' becomes 120; no lower limit is applied.
                                                If ScriptWaitMins > 120 Then ScriptWaitMins = 120
                                            Case "projectname"
                                                ProjectName = strLine
                                            Case "project"
                                                Project = strLine
                                            Case "buildfoldername"
                                                BuildFolderName = strLine
                                            ' If a field here is numeric, the text is converted
                                            ' implicitly on assignment, and a conversion that
                                            ' fails is skipped under Resume Next.
                                            Case "filecount"
                                                MaxFileCount = strLine
                                            Case "createpackageinfofile"
                                                CreatePackageInfoFile = strLine
                                            Case "design"
                                                ' Design and OrigDesign receive the same value from
                                                ' one line; JobNumber, Address and Customer are
                                                ' paired with their Orig fields the same way below.
                                                Design = strLine
                                                OrigDesign = strLine
                                            Case "designregex"
                                                DesignREGEX = strLine
                                            Case "designregexpos"
                                                DesignRegexValue = strLine
                                            Case "jobnumber"
                                                JobNumber = strLine
                                                OrigJobNumber = strLine
                                            Case "jobnumberregex"
                                                JobNumberREGEX = strLine
                                            Case "jobnumberregexpos"
                                                JobNumberRegexValue = strLine
                                            Case "address"
                                                Address = strLine
                                                OrigAddress = strLine
                                            Case "addressregex"
                                                AddressREGEX = strLine
                                            Case "addressregexpos"
                                                AddressRegexValue = strLine
                                            Case "customer"
                                                Customer = strLine
                                                OrigCustomer = strLine
                                            Case "customerregex"
                                                CustomerREGEX = strLine
                                            Case "customerregexpos"
                                                CustomerRegexValue = strLine
                                            Case "stripfromfoldername"
                                                StripFromFolderName = strLine
                                            Case "pauseprocessingfile"
                                                PauseProcessingFile = strLine
                                            Case "renameimport"
                                                RenameImport = strLine
                                            Case "nvidia"
                                                nVIDIA = strLine
                                        End Select
                                    Case "errors"
                                        Select Case LCase(strKey)
                                            Case "errorfile"
                                                ErrorFile = strLine
                                            Case "errortext"
                                                ErrorText = strLine
                                            Case "oktext"
                                                OKText = strLine
                                            Case "errorwarningregex"
                                                ErrorWarningRegex = strLine
                                            Case "errorerrorsregex"
                                                ErrorErrorsRegex = strLine
                                            Case "errorimportsregex"
                                                ErrorImportsRegex = strLine
                                            Case "error"
                                                ' Up to 100 error lines are collected in Errorinlog
                                                ' at indices 1 to 100, and extra lines are ignored.
                                                ' Soft errors below follow the same rule with their
                                                ' own counter and array.
                                                If MaxErr < 100 Then
                                                    MaxErr = MaxErr + 1
                                                    Errorinlog(MaxErr) = strLine
                                                End If
                                            Case "softerror"
                                                If MaxSoftErr < 100 Then
                                                    MaxSoftErr = MaxSoftErr + 1
                                                    SoftErrorinlog(MaxSoftErr) = strLine
                                                End If
                                        End Select
                                    Case "complete"
                                        Select Case LCase(strKey)
                                            Case "savecompleted"
                                                ' Boolean keys accept "true"/"yes" and "false"/"no"
                                                ' in any letter case. Any other text, such as "1",
                                                ' matches neither test and leaves the previous
                                                ' value. KeepLogs, EmailSSL and the clean flags
                                                ' below use the same pattern.
                                                If LCase(strLine) = "true" Or LCase(strLine) = "yes" Then
                                                    SaveCompleted = True
                                                End If
                                                If LCase(strLine) = "false" Or LCase(strLine) = "no" Then
                                                    SaveCompleted = False
                                                End If
                                            Case "movefile"
                                                MoveFile = strLine
                                            Case "movefilecheck"
                                                MoveFileCheck = strLine
                                            Case "movefolder"
                                                MoveFolder = strLine
                                            Case "movetofolder"
                                                MoveToFolder = strLine
                                            Case "movetocheck"
                                                MoveToCheck = strLine
                                            Case "movesuccesscheck"
                                                MoveSuccessCheck = strLine
                                            Case "movedatasmithtofolder"
                                                MoveDataSmithtoFolder = strLine
                                            Case "virusfile"
                                                VirusFile = strLine
                                            Case "virusok"
                                                VirusOK = strLine
                                        End Select
                                    Case "logs"
                                        Select Case LCase(strKey)
                                            Case "logfile"
                                                LogFile = strLine
                                            Case "importlogfile"
                                                ImportLogFile = strLine
                                            Case "resavelogfile"
                                                ReSaveLogFile = strLine
                                            Case "buildlogfile"
                                                BuildLogFile = strLine
                                            Case "lightinglogfile"
                                                LightingLogFile = strLine
                                            Case "packagelogfile"
                                                PackageLogFile = strLine
                                            Case "appenddailylogfile"
                                                AppendDailyLog = strLine
                                            Case "keeplogs"
                                                If LCase(strLine) = "true" Or LCase(strLine) = "yes" Then
                                                    KeepLogs = True
                                                End If
                                                If LCase(strLine) = "false" Or LCase(strLine) = "no" Then
                                                    KeepLogs = False
                                                End If
                                            Case "savedlogfolder"
                                                SavedFolder = strLine
                                            Case "logfiletime"
                                                ' logfiletime lines append up to 50 entries from
                                                ' index 1. The logfiletimestart and logfiletimestop
                                                ' keys apply to the latest entry, so they must
                                                ' follow their logfiletime line, as with
                                                ' specialfunction.
                                                If LogFileTimeCount < 50 Then
                                                    LogFileTimeCount = LogFileTimeCount + 1
                                                    LogFileTime(LogFileTimeCount) = strLine
                                                End If
                                            Case "logfiletimestart"
                                                LogFileTimeStart(LogFileTimeCount) = strLine
                                            Case "logfiletimestop"
                                                LogFileTimeStop(LogFileTimeCount) = strLine
                                        End Select
                                    Case "check"
                                        Select Case LCase(strKey)
                                            Case "notifyimportfile"
                                                NotifyImportFile = strLine
                                            Case "notifybuildfile"
                                                NotifyBuildFile = strLine
                                            Case "notifylightingfile"
                                                NotifyLightingFile = strLine
                                            Case "notifypackagefile"
                                                NotifyPackageFile = strLine
                                            Case "notifyfile"
                                                ' Up to 50 notifyfile lines are kept, indexed from
                                                ' 1; later ones are ignored.
                                                If NotifyFileCount < 50 Then
                                                    NotifyFileCount = NotifyFileCount + 1
                                                    NotifyFile(NotifyFileCount) = strLine
                                                End If
                                            Case "drivespace"
                                                DriveSpace = strLine
                                            Case "minspace"
                                                MinSpace = strLine
                                        End Select
                                    Case "email"
                                        Select Case LCase(strKey)
                                            Case "emailserver"
                                                EmailServer = strLine
                                            Case "emailfrom"
                                                EmailFrom = strLine
                                            Case "emailto"
                                                EmailTo = strLine
                                            Case "emailusername"
                                                EmailUsername = strLine
                                            Case "emailpassword"
                                                EmailPassword = strLine
                                            Case "emailport"
                                                EmailPort = strLine
                                            Case "emailssl"
                                                If LCase(strLine) = "true" Or LCase(strLine) = "yes" Then
                                                    EmailSSL = True
                                                End If
                                                If LCase(strLine) = "false" Or LCase(strLine) = "no" Then
                                                    EmailSSL = False
                                                End If
                                        End Select
                                    Case "extra"
                                        Select Case LCase(strKey)
                                            Case "killprocess"
                                                KillProcess = strLine
                                            Case "maxprocesstime"
                                                MaxProcessTime = strLine
                                            Case "killscript"
                                                KillSCRIPT = strLine
                                            Case "cleanhour"
                                                CleanHour = strLine
                                                ' Clamped so no hour above 23 is stored, for example
                                                ' 30 becomes 23; smaller values, including negative
                                                ' ones, pass through unchanged.
                                                If CleanHour > 23 Then CleanHour = 23
                                            Case "cleanlogfiles"
                                                If LCase(strLine) = "true" Or LCase(strLine) = "yes" Then
                                                    CleanLogFiles = True
                                                End If
                                                If LCase(strLine) = "false" Or LCase(strLine) = "no" Then
                                                    CleanLogFiles = False
                                                End If
                                            Case "cleanfailed"
                                                If LCase(strLine) = "true" Or LCase(strLine) = "yes" Then
                                                    CleanFailed = True
                                                End If
                                                If LCase(strLine) = "false" Or LCase(strLine) = "no" Then
                                                    CleanFailed = False
                                                End If
                                            Case "cleancompletedfolders"
                                                If LCase(strLine) = "true" Or LCase(strLine) = "yes" Then
                                                    CleanCompletedFolders = True
                                                End If
                                                If LCase(strLine) = "false" Or LCase(strLine) = "no" Then
                                                    CleanCompletedFolders = False
                                                End If
                                            Case "cleandays"
                                                CleanDays = strLine
                                            ' nvidia is also accepted under [start]; both sections
                                            ' write the same field, so whichever occurs later in
                                            ' the file wins.
                                            Case "nvidia"
                                                nVIDIA = strLine
                                        End Select
                                End Select
                            End If
                        End If
                    End If
                Next line
            End If
            ' Lets the form process pending window messages after the load, which can run other
            ' event handlers before ReadINI returns.
            Application.DoEvents()
            ' Turns the error suppression off again before the method returns.
            On Error GoTo 0
        End If
    End Sub
#End Region
End Class
