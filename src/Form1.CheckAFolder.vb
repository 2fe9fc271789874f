' Runs one polling pass over a watched check folder, turning dropped job folders and zip files
' into build jobs and carrying each job through to delivery or failure. A pass first runs the
' special-function checks, honours a pause file and re-reads the INI when its hash changes, then
' marks at most one new subfolder with a .dir file holding its asset hash. A marked folder whose
' hash still matches, or a zip that can be renamed, becomes a job: its asset folder and dSmith
' file move to ImportFolder, the pre-run, main and optional wait-for-file scripts run, and script
' output and logs are searched for error text. A good build can be moved on to MoveToFolder and
' the out-job folder, while a failed one goes to FailedFolder with a FAILED.txt note; either way
' the daily log, timing averages and marker files are updated. Most state lives in fields shared
' with the helpers it calls, and the in-progress marker in BuildFolder plus the status .txt in the
' check folder keep a job from being started twice.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each call is one pass. CheckFolder goes through UPdateValues wherever a path is needed, and
    ''' that path is joined to names with no separator added, so it has to end in one; for example
    ''' C:\Check\ and a folder JobA give the marker C:\Check\JobA.dir. The locals below live for one
    ''' call, while job details such as JobNumber, DirName and the Found flags are fields outside
    ''' this method.
    ''' </summary>
    Public Sub CheckAFolder(ByVal CheckFolder As Object)

        Dim CheckFileName As String = ""
        Dim FailedFileName As String = ""
        Dim BuildMarkerFile As String = ""
        ' GoodBuild is set once per call, not in the per-job reset further down; only the
        ' ErrorText, OKText and log-error checks change it.
        Dim GoodBuild As Boolean = True
        Dim ErrMsg As String = ""
        Dim scriptOutput As String = ""
        Dim ListOutput As String = ""
        Dim cFileExtn As String = ""
        ' NewFileName carries the name of the marker created in this pass from the folder scan
        ' into the file loop; the completed-folder rename later reuses it to hold folder paths.
        Dim NewFileName As String = ""
        Dim FileHasErr As Boolean = False
        Dim DirAssetFolder As String = ""
        Dim FreeSpace As Long = 0
        Dim SendEmailError As Boolean = False
        Dim DoMove As Boolean = True
        Dim MovedSuccessfully As Boolean = True
        Dim GoodBad As String = ""
        Dim PersonName As String = ""
        Dim OutJobName As String = ""
        Dim spi As Integer = 0
        Dim FileReady As Boolean = False
        ' ListenPending stays False when specialcount is 0, so the file loop then never stops
        ' early.
        Dim ListenPending As Boolean = False
        Dim strTimes As String = ""

        ' Lets the form handle pending messages before the pass starts, since the pass runs on the
        ' calling thread and can block for a long time while scripts run.
        Application.DoEvents()
        ' The special-function arrays are used from slot 1 to specialcount, so slot 0 is never
        ' read; with specialcount at 0 the loop is skipped.
        If specialcount > 0 Then
            For spi = 1 To specialcount
                CheckSpecialfunctions(specialfunctions(spi), specialfunctionsrun(spi), specialfunctionnotify(spi))
            Next
        End If
        ' An empty PauseProcessingFile turns pausing off. When it names a file that exists, the
        ' whole pass is skipped, and PreviousPause makes the PAUSED and Listening messages appear
        ' once per change of state instead of on every pass.
        If Len(PauseProcessingFile) > 0 Then
            If My.Computer.FileSystem.FileExists(PauseProcessingFile) Then
                If PreviousPause = False Then
                    SetMessage("PAUSED")
                    PreviousPause = True
                End If
                Exit Sub
            Else
                If PreviousPause = True Then
                    PreviousPause = False
                    SetMessage("Listening")
                End If
            End If
        End If
        ' Both the INI path and a stored hash must be set. When the INI file's MD5 hash differs
        ' from IniHashValue, ReadINI runs before any folder is scanned, so this pass already works
        ' with the new settings.
        If Len(lpFilename) > 0 And Len(IniHashValue) > 0 Then
            If GetMD5Hash(lpFilename) <> IniHashValue Then
                AddDebug("INI File has been updated - Re-Reading INI File '" & lpFilename & "'", True)
                ReadINI(lpFilename)
            End If
        End If

        ' Only direct subfolders of the check folder are scanned, and _COMPLETED and _FAILED are
        ' passed over by name. DirName and FolderHash are fields, so the values left here are
        ' overwritten again in the file loop below.
        For Each BldFolder As String In My.Computer.FileSystem.GetDirectories(UPdateValues(CheckFolder))
            DirName = System.IO.Path.GetFileName(BldFolder) ' work out the folder name for the CheckFolder.
            If DirName <> "_COMPLETED" And DirName <> "_FAILED" Then
                ' An empty hash means no assets were found, and the folder is left alone.
                FolderHash = CheckForAssets(DirName)
                If Len(FolderHash) > 0 Then
                    ' A folder that already has its .dir marker is not marked again; only a folder
                    ' without one reaches CreateNewTextFile.
                    If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + DirName + ".dir") = False Then
                        CheckFileName = UPdateValues(CheckFolder) + DirName + ".dir"
                        ' The marker holds the folder hash. Exit For limits a pass to one new
                        ' marker, and NewFileName keeps its name so it waits for a later pass.
                        CreateNewTextFile(CheckFileName, FolderHash)
                        NewFileName = DirName + ".dir"
                        Exit For
                    End If
                End If
            End If
        Next

        Application.DoEvents()
        ' The second loop works on files in the check folder. The .dir markers and dropped zips
        ' are jobs; the status files and ERROR.txt this method writes there end in .txt and are
        ' passed over.
        For Each ProcessCheckFile As String In My.Computer.FileSystem.GetFiles(UPdateValues(CheckFolder))
            FileReady = False
            ' A file that is listed but gone by the time it is checked keeps the .txt default and
            ' is skipped like a status file.
            cFileExtn = ".txt"
            If My.Computer.FileSystem.FileExists(ProcessCheckFile) = True Then
                cFileExtn = System.IO.Path.GetExtension(ProcessCheckFile)
            End If
            ' Only .dir markers and .zip files go further; anything else falls straight through to
            ' the special-function check at the end of the loop body.
            If cFileExtn = ".dir" Or cFileExtn = ".zip" Then
                ProcessFile = My.Computer.FileSystem.GetName(ProcessCheckFile)
                ProcessFile = StripFromString(ProcessFile, UPdateValues(StripFromFolderName) + "," + DataSmithFileExtension + ",.dir,.txt,_") ' STRIP all unnwanted Text off the filename.
                ' BuildMarkerFile is the in-progress marker in the build folder. While it exists the job is
                ' not started again, and the final clean-up deletes it. Replacing .txt before
                ' appending it leaves exactly one .txt suffix.
                BuildMarkerFile = UPdateValues(BuildFolder) + ProcessFile
                ' For example, with BuildFolder D:\Build\ and a ProcessFile of JobA.dir, the three
                ' replacements give D:\Build\JobA and then D:\Build\JobA.txt.
                BuildMarkerFile = Replace(BuildMarkerFile, ".dir", "")
                BuildMarkerFile = Replace(BuildMarkerFile, DataSmithFileExtension, "")
                BuildMarkerFile = Replace(BuildMarkerFile, ".txt", "") & ".txt"
                ' aFileNAme is the bare name with extension, such as JobA.dir; it is compared with
                ' NewFileName below and, for a zip, is the base of the .chk name.
                aFileNAme = System.IO.Path.GetFileName(ProcessCheckFile)
                ' Strings.Right keeps the last 44 characters, so a long name shows its end rather
                ' than its start.
                DisplayMessage("INSPECTING '" & Strings.Right(ProcessFile, 44) & "'")

                If cFileExtn = ".zip" Then
                    ' For a zip, FileReady is TryRenameFile's result: JobA.zip is renamed to
                    ' JobA.zip.chk, and the block below renames it back once FileReady is True.
                    ' ProcessCheckFile still holds the original name for the later steps.
                    FileReady = TryRenameFile(ProcessCheckFile, aFileNAme + ".chk")
                Else ' if zip
                    ' For a marker, DirName is the folder the marker stands for: C:\Check\JobA.dir
                    ' becomes C:\Check\JobA and then JobA.
                    DirName = ProcessCheckFile
                    DirName = Replace(DirName, ".dir", "") ' work out the folder name for the CheckFolder.
                    DirName = System.IO.Path.GetFileName(DirName)
                    Application.DoEvents()
                    ' A marker written in this pass keeps FileReady False and waits for a later
                    ' pass.
                    If aFileNAme <> NewFileName Then
                        ' The folder's current hash is compared with the one written into the
                        ' marker on an earlier pass. On a mismatch the marker is deleted, so a
                        ' later scan re-marks the folder with its current hash, and the job only
                        ' starts once the hashes agree.
                        If CheckForAssets(DirName) = ReadFile(ProcessCheckFile) Then
                            AddDebug(" INFO - Folder Hash values Match - OK", True)
                            FileReady = True
                        Else
                            AddDebug(" INFO - Folder Hash values Dont Match - FAILED", True)
                            DeleteFile(ProcessCheckFile)
                            FileReady = False
                        End If
                    End If
                End If
                If FileReady = True Then
                    ' The rename back only happens when the .chk file is present, which is the zip
                    ' case; if that rename fails, FileReady turns False and the job is skipped
                    ' this pass.
                    If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + aFileNAme + ".chk") Then
                        FileReady = TryRenameFile(UPdateValues(CheckFolder) + aFileNAme + ".chk", aFileNAme)
                    End If
                    aFileNAme = System.IO.Path.GetFileName(ProcessCheckFile)
                    FileName = System.IO.Path.GetFileName(ProcessCheckFile)
                    ZippedFilename = aFileNAme
                    ' FileFolderName drops the extension by length: JobA.zip has 8 characters, and
                    ' taking off 4 for .zip leaves JobA. UnZippedFolder keeps the same value and
                    ' later names the zip and the folder to delete in BuildFolder.
                    FileFolderName = Mid(FileName, 1, Len(FileName) - Len(cFileExtn))
                    UnZippedFolder = FileFolderName
                    ' Extract a ZIP file.
                    If cFileExtn = ".zip" Then
                        ' A zip is extracted only when no folder of its name exists yet.
                        ' Extraction writes into the check folder itself, so a top-level folder
                        ' inside the zip appears there for the subfolder scan to mark on a later
                        ' pass, and setting cFileExtn to .txt skips the zip for the rest of this
                        ' pass. If the folder already exists, the zip goes on as a job with its
                        ' .zip extension.
                        If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + UnZippedFolder) = False Then
                            DisplayMessage("UNZIP '" & UnZippedFolder & "'")
                            AddDebug("UNZIP '" + ProcessCheckFile + "' to '" + UPdateValues(CheckFolder), True)
                            System.IO.Compression.ZipFile.ExtractToDirectory(ProcessCheckFile, UPdateValues(CheckFolder))
                            Application.DoEvents() ' So it dosent lock up during an unzip session
                            cFileExtn = ".txt"
                        End If
                    End If
                    If FileReady = False Then cFileExtn = ".txt" ' if the File is not ready, then skip it...
                    If cFileExtn <> ".txt" Then
                        ' skip all the .txt output files... we only want folders and zips.
                        FileHasErr = False
                        ' UPdateValues sets FoundJobNumber once it cuts a valid number out of
                        ' JobNumber; without that the job fails the job number check below.
                        FoundJobNumber = False
                        ' Every job starts from a clean state: the Found flags, counters and sizes
                        ' are cleared, and JobNumber, Address and Design go back to their Orig
                        ' values because the steps further down overwrite them with their
                        ' UPdateValues results.
                        FoundAddress = False
                        FoundDesign = False
                        JobNumber = OrigJobNumber
                        Address = OrigAddress
                        Design = OrigDesign
                        ErrorErrors = 0
                        ErrorWarnings = 0
                        ErrMsg = ""
                        SendEmailError = False
                        FoundAssetFolder = False
                        FoundAssetFile = False
                        FoundDsmith = False
                        FolderSize = 0
                        AssetFolderSize = 0
                        filecount = 0
                        MovedSuccessfully = True
                        CurrentTxtFile = ""
                        scriptOutput = ""
                        ' Check for Drive Space available
                        If Len(DriveSpace) > 0 Then
                            ' GetDriveInfo takes DriveSpace as a drive name, and
                            ' AvailableFreeSpace is the space free to the current user in bytes,
                            ' so MinSpace is compared in bytes too.
                            FreeSpace = My.Computer.FileSystem.GetDriveInfo(DriveSpace).AvailableFreeSpace
                            AddDebug("DiskSpace Drive " & DriveSpace & " has '" & FormatFileSize(FreeSpace) & "' Free ", True)
                            ' Low space is handled in two steps. The first time it is seen, a
                            ' warning email goes out and NotifyEmailSent is set, but the job still
                            ' goes ahead. On any later low reading while NotifyEmailSent is True,
                            ' SendEmailError blocks the job and ERROR.txt is written in the check
                            ' folder; this method never resets NotifyEmailSent.
                            If FreeSpace < CLng(MinSpace) Then
                                If NotifyEmailSent = False Then
                                    AddDebug("Sending DiskSpace Low Warning Email to " & EmailTo & " via " & EmailServer, True)
                                    SendEmail("WARNING - Low Disk Space", "Please urgently free up disk space on server " & ServerName & vbNewLine & DriveSpace & " " & FormatFileSize(FreeSpace) & " Available")
                                    NotifyEmailSent = True
                                Else
                                    SendEmailError = True
                                    ErrMsg = "LOW Disk Space - " & DriveSpace & " " & FormatFileSize(FreeSpace) & " Available"
                                    AddDebug(" LOW Disk Space - " & DriveSpace & " " & FormatFileSize(FreeSpace) & " Available", True)
                                    CheckFileName = UPdateValues(CheckFolder) + "ERROR.txt"
                                    ' ERROR.txt ends in .txt, so the file loop never treats it as
                                    ' a job.
                                    CreateNewTextFile(CheckFileName, ErrMsg + vbNewLine + "Building " + UPdateValues(ProjectName) + " Cannot Proceed!")
                                End If
                            End If
                        End If
                        ' A job starts only when its in-progress marker is absent and the disk
                        ' check did not block it. A blocked job keeps its .dir marker or zip, so
                        ' it is tried again on a later pass.
                        If My.Computer.FileSystem.FileExists(BuildMarkerFile) = False And SendEmailError = False Then
                            AddDebug(LineStars, True)
                            AddDebug(LineStarsText("DATASMITH Import Files Found '" & FileFolderName & "'"), True)
                            AddDebug(LineStars, True)
                            ' The .dir marker is deleted as soon as the job starts, so the
                            ' subfolder scan can mark the folder again only if the folder still
                            ' exists after the job.
                            DirFolder = Replace(ProcessCheckFile, ".dir", "") ' work out the folder name for the CheckFolder.
                            DirFolder = Replace(DirFolder, DataSmithFileExtension, "") ' work out the folder name for the CheckFolder.
                            DeleteFile(DirFolder & ".dir")
                            DirName = Replace(ProcessCheckFile, ".dir", "") ' work out the folder name for the CheckFolder.
                            DirName = System.IO.Path.GetFileName(DirName)

                            ' Names are built so that a folder named JobA and one named
                            ' JobA_Assets both give JobA_Assets for the asset folder and JobA plus
                            ' DataSmithFileExtension for the dSmith file, because any _Assets is
                            ' removed before it is added back.
                            DirAssetFolder = DirName
                            DirAssetFolder = Replace(DirAssetFolder, "_Assets", "") & "_Assets"
                            dSmith = DirName
                            dSmith = Replace(dSmith, "_Assets", "") & DataSmithFileExtension
                            AddDebug("Looking for Datasmith Files and Folders.", True)
                            DirSubFolder = ""
                            DirAssetSubFolder = ""
                            ' Check for the pressence of a Folder in the Check Root Dir as well as the levels below.
                            If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + dSmith) Then
                                DirSubFolder = ""
                                FoundDsmith = True
                            End If
                            If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + DirName + "\" + dSmith) Then
                                DirSubFolder = DirName & "\"
                                FoundDsmith = True
                            End If
                            If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + DirName + "\" + DirName + "\" + dSmith) Then
                                DirSubFolder = DirName & "\" & DirName & "\"
                                FoundDsmith = True
                            End If
                            If FoundDsmith Then AddDebug(" Found Datasmith File '" + UPdateValues(CheckFolder) + DirSubFolder + dSmith + "' - OK", True)
                            ' PersonName is only filled when the dSmith file was found, as
                            ' GetFileOwner's result with double quotes pruned; otherwise it stays
                            ' empty, which also suppresses the Owner line below.
                            If FoundDsmith Then PersonName = Prune(GetFileOwner(UPdateValues(CheckFolder) + DirSubFolder + dSmith), """")

                            ' The asset folder is searched for at the same three depths, and
                            ' DirAssetSubFolder is set apart from DirSubFolder, so the two parts
                            ' may sit at different depths.
                            If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + DirAssetFolder) Then
                                DirAssetSubFolder = ""
                                FoundAssetFolder = True
                            End If
                            If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + DirName + "\" + DirAssetFolder) Then
                                DirAssetSubFolder = DirName & "\"
                                FoundAssetFolder = True
                            End If
                            If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + DirName + "\" + DirName + "\" + DirAssetFolder) Then
                                DirAssetSubFolder = DirName & "\" & DirName & "\"
                                FoundAssetFolder = True
                            End If
                            If FoundAssetFolder Then
                                ' GetFiles with a pattern counts matching files at the top of the
                                ' asset folder only, not in its subfolders. FoundAssetFile needs
                                ' strictly more than MaxFileCount: with MaxFileCount at 10, ten
                                ' files fall short and the job fails with the Missing Some Asset
                                ' Files message, while with 0 a single file is enough.
                                filecount = System.IO.Directory.GetFiles(UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder, "*" & DataSmithAssetFileExtension).Length()
                                If filecount > MaxFileCount Then FoundAssetFile = True
                            End If
                            If FoundAssetFolder Then AddDebug(" Found Asset folder '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "' - OK", True)
                            If FoundAssetFile Then AddDebug(" Found " & filecount & " '" & DataSmithAssetFileExtension & "' Asset Files Inside Folder - OK", True)
                            If Len(PersonName) > 0 Then AddDebug(" Owner '" & PersonName & "'", True)
                            ' TotalStartTime starts the clock for the total job time reported at
                            ' the very end; StartTime, set later, times only the script run.
                            TotalStartTime = Date.Now
                            ' UPdateValues cuts the number out of the expanded JobNumber only on a
                            ' later call with a %-value, so it is called once more for the check below.
                            If Len(JobNumber) > 0 Then JobNumber = UPdateValues(JobNumber) : UPdateValues(OrigJobNumber)
                            If Len(Address) > 0 Then Address = UPdateValues(Address)
                            If Len(Design) > 0 Then Design = UPdateValues(Design)
                            If Len(Customer) > 0 Then Customer = UPdateValues(Customer)

                            ' Clean up the Import Folders before starting
                            AddDebug("Pre-clean ImportFolder + AssetFolder.", True)
                            ' The pre-clean runs for every job, even one about to fail, so files
                            ' left in ImportFolder by an earlier job with the same names never mix
                            ' with this one.
                            DeleteDirectory(UPdateValues(ImportFolder) + DirAssetFolder)
                            DeleteFile(UPdateValues(ImportFolder) + dSmith)
                            ' Files move to ImportFolder only when all three parts were found,
                            ' with the optional CleanImport script run first. AssetFolderSize then
                            ' measures the whole ImportFolder, not only the asset folder.
                            If FoundAssetFolder And FoundAssetFile And FoundDsmith Then
                                If Len(CleanImport) > 0 Then
                                    RunFileResult(UPdateValues(CleanImport), "", True)
                                End If
                                AddDebug("Moving AssetFolder + Datasmith File to ImportFolder.", True)
                                MoveDirectory(UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder, UPdateValues(ImportFolder) + DirAssetFolder)
                                MoveFiletoFolder(UPdateValues(CheckFolder) + DirSubFolder + dSmith, UPdateValues(ImportFolder))
                                AssetFolderSize = GetDirectorySize(UPdateValues(ImportFolder), "", True)
                                AddDebug(" Import Asset Folder Size : " & FormatToHumanReadableFileSize(AssetFolderSize), True)
                            End If

                            ' Each failed check overwrites ErrMsg, so only the last failing reason
                            ' is kept; the order is asset folder, dSmith file, asset files, then
                            ' job number. A job with no asset folder and no valid job number
                            ' therefore reports the job number.
                            If FoundAssetFolder = False Then
                                AddDebug(" ERROR - Missing Asset Folder. Can't Find '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "'", True)
                                ErrMsg = "Missing Asset Folder. Can't Find '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "'"
                                FileHasErr = True
                            End If
                            If FoundDsmith = False Then
                                AddDebug(" ERROR - Missing a Datasmith file. Can't find '" + UPdateValues(CheckFolder) + DirSubFolder + dSmith + "'", True)
                                ErrMsg = "Missing Datasmith File. Can't Find '" + UPdateValues(CheckFolder) + DirSubFolder + dSmith + "'"
                                FileHasErr = True
                            End If
                            If FoundAssetFile = False Then
                                If filecount = 0 Then
                                    AddDebug(" ERROR - Missing Asset Files. Can't Find Any '" + DataSmithAssetFileExtension + "' files inside '" + UPdateValues(CheckFolder) + DirSubFolder + DirAssetFolder + "'", True)
                                    ErrMsg = "Missing Asset Files Inside Asset Folder. Can't Find Any '" + DataSmithAssetFileExtension + "' Files inside '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "'"
                                Else
                                    AddDebug(" ERROR - Missing Some Asset Files. Can't Find Enough '" + DataSmithAssetFileExtension + "' " + CStr(filecount) + " files inside '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "'", True)
                                    ErrMsg = "Missing Some Asset Files Inside Asset Folder. Can't Find Enough '" + DataSmithAssetFileExtension + "' " + CStr(filecount) + " Files inside '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "'"
                                End If
                                FileHasErr = True
                            End If

                            ' The zip is moved into BuildFolder only when the job number is valid
                            ' as well; otherwise it stays in the check folder and the delete
                            ' further down removes it.
                            If FoundAssetFile And FoundAssetFolder And FoundDsmith And FoundJobNumber Then
                                ' Move the Check Zip file to the Build Folder if it exists.
                                If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + UnZippedFolder + ".zip") Then
                                    AddDebug("Moving Zip File to BuildFolder", True)
                                    MoveFiletoFolder(UPdateValues(CheckFolder) + UnZippedFolder + ".zip", UPdateValues(BuildFolder))
                                End If
                            End If

                            If FoundJobNumber = False Then
                                AddDebug("ERROR - Could Not Find A Valid JobNumber '" & JobNumber & "' - FAILED", True)
                                ErrMsg = "Missing a valid JobNumber '" + JobNumber + "' for '" + UPdateValues(CheckFolder) + DirAssetSubFolder + DirAssetFolder + "'"
                                FileHasErr = True
                            End If
                            ' This block needs only the three file checks, not the job number. A
                            ' missing job number has already set FileHasErr, so such a job still
                            ' enters, skips its scripts and ends in the failure path. When any of
                            ' the three parts is missing the block is skipped entirely, and those
                            ' errors are only logged.
                            If FoundAssetFile And FoundAssetFolder And FoundDsmith Then
                                ' LETS GET TO IT. WE HAVE GOOD FILES AND FOLDERS! 
                                AddDebug("Deleting any Leftover Files or Folders in CheckFolder.", True)
                                ' The job's input now sits in ImportFolder, or in BuildFolder for
                                ' a zip, so the marker or zip and the source folder are removed
                                ' from the check folder.
                                DeleteFile(ProcessCheckFile)
                                DeleteDirectory(UPdateValues(CheckFolder) + DirName)
                                ' The status file name comes from the marker path without its
                                ' extension: C:\Check\JobA_Assets.dir becomes
                                ' C:\Check\JobA_Assets. With StripFromFolderName set, _Assets is
                                ' removed, _-_ becomes -, the strip list is applied, and one
                                ' trailing - or _ is trimmed when the name is longer than two
                                ' characters, giving C:\Check\JobA.txt in the end.
                                CheckFileName = Mid(ProcessCheckFile, 1, Len(ProcessCheckFile) - Len(cFileExtn))
                                If Len(UPdateValues(StripFromFolderName)) > 0 Then
                                    CheckFileName = Replace(CheckFileName, "_Assets", "")
                                    CheckFileName = Replace(CheckFileName, "_-_", "-")
                                    CheckFileName = StripFromString(CheckFileName, UPdateValues(StripFromFolderName))
                                End If
                                If Len(CheckFileName) > 2 Then
                                    If Mid(CheckFileName, Len(CheckFileName), 1) = "-" Or Mid(CheckFileName, Len(CheckFileName), 1) = "_" Then
                                        CheckFileName = Mid(CheckFileName, 1, Len(CheckFileName) - 1)
                                    End If
                                End If

                                CheckFileName = CheckFileName & ".txt"
                                ' CurrentTxtFile keeps this path for the whole job. If the file is
                                ' deleted from outside while the wait loop runs, the job is
                                ' treated as a manual terminate, and the final clean-up deletes
                                ' it.
                                CurrentTxtFile = CheckFileName
                                CreateNewTextFile(CheckFileName, "Building " + UPdateValues(ProjectName) + " Project. Please Wait.... (10 mins)")
                                ' Two markers now exist: the status file in the check folder and
                                ' BuildMarkerFile in the build folder.
                                CreateNewTextFile(BuildMarkerFile, "Building " + UPdateValues(ProjectName) + " Project for " + UPdateValues(JobNumber))

                                ' With RenameImport set, the asset folder and dSmith file in
                                ' ImportFolder get short names built from it, and every occurrence
                                ' of the old asset folder name in the dSmith text is replaced so
                                ' its paths point at the renamed folder. For example JobA_Assets
                                ' becomes R_Assets when RenameImport gives R. The wait branch
                                ' below reverses this after the script run.
                                If Len(UPdateValues(RenameImport)) > 0 Then
                                    RenameOldAsset = DirAssetFolder
                                    RenameOldDsmith = dSmith
                                    AddDebug("Renaming the AssetFolder + Datasmith Files to ensure Unreal Does Not Complain About Long File Names.", True)
                                    RenameDirectory(UPdateValues(ImportFolder) + DirAssetFolder, UPdateValues(RenameImport) + "_Assets")
                                    TryRenameFile(UPdateValues(ImportFolder) + dSmith, UPdateValues(RenameImport) + DataSmithFileExtension)
                                    AddDebug("Updating File Paths in File '" + UPdateValues(ImportFolder) + UPdateValues(RenameImport) + DataSmithFileExtension + "'", True)
                                    dSmithText = ReadFile(UPdateValues(ImportFolder) + UPdateValues(RenameImport) + DataSmithFileExtension)
                                    dSmithText = Replace(dSmithText, DirAssetFolder, UPdateValues(RenameImport) + "_Assets")
                                    SaveFile(UPdateValues(ImportFolder) + UPdateValues(RenameImport) + DataSmithFileExtension, dSmithText)
                                End If

                                ' A missing RunScript file fails the job, which then skips the scripts
                                ' and still gets its failure note, daily log and clean-up below.
                                If My.Computer.FileSystem.FileExists(UPdateValues(RunScript)) = False Then
                                    AddDebug(" ERROR - Can't Find RunScript '" + UPdateValues(RunScript) + "' - FAILED", True)
                                    ErrMsg = "Missing RunScript '" + UPdateValues(RunScript) + "'"
                                    FileHasErr = True
                                End If
                                ' After the check above, one of these two conditions always holds,
                                ' so this block runs for every job that gets here; FileHasErr then
                                ' decides inside which scripts actually run.
                                If FileHasErr Or My.Computer.FileSystem.FileExists(UPdateValues(RunScript)) Then
                                    StartTime = Date.Now
                                    ' Clean the Precleanfolder before stuffing it up.
                                    AddDebug("Deleting and Recreating PreCleanFolder.", True)
                                    ' PreCleanFolder is emptied by deleting and recreating it, so
                                    ' each job starts with nothing left from the previous one.
                                    DeleteDirectory(UPdateValues(PreCleanFolder))
                                    CreateDirectory(UPdateValues(PreCleanFolder))
                                    ' Run the PRE-Run Script File. 
                                    If FileHasErr = False Then
                                        ' The RUNNING line is logged whenever there is no error,
                                        ' but the pre-run script itself runs only when
                                        ' PreRunScript is set; its output starts scriptOutput.
                                        AddDebug("RUNNING '" + GetFileName(UPdateValues(PreRunScript)) + "' PreRunScript", True)
                                        If Len(UPdateValues(PreRunScript)) > 0 Then
                                            SetMessage("RUNNING '" + GetFileName(UPdateValues(PreRunScript)) + "'")
                                            scriptOutput = scriptOutput + RunFileResult(UPdateValues(PreRunScript), "", True)
                                        End If
                                    End If
                                    ' RUN MAIN script file
                                    SetMessage("RUNNING '" + GetFileName(UPdateValues(RunScript)) + "'")
                                    ' ScriptArgs keeps the [scripts] Args setting; each job's script
                                    ' gets its own expansion of it.
                                    If Len(UPdateValues(WaitForFile)) > 0 And FileHasErr = False Then
                                        ' Nothing in this method sets FoundTheFile to False; the
                                        ' loop's second exit and the timeout report below depend
                                        ' on it being cleared while Timer2 runs.
                                        FoundTheFile = True
                                        ' resetting the timer.
                                        If ScriptWaitMins > 0 Then Timer2.Interval = (ScriptWaitMins * 60 * 1000)
                                        ' OldTxt is only the status file's name, such as JobA.txt,
                                        ' which the notify names below are built from.
                                        OldTxt = My.Computer.FileSystem.GetFileInfo(CheckFileName).Name
                                        ' THE TIMER NEEDS STARTING HERE
                                        Timer2.Enabled = True
                                        Timer2.Start()
                                        AddDebug("RUNNING RunScript - Waiting a Maximum of " + CStr(ScriptWaitMins) + " Mins For File '" + UPdateValues(WaitForFile) + "'", True)
                                        RunApp(UPdateValues(RunScript), UPdateValues(ScriptArgs), True)
                                        ' Each round first waits through slowdown, then treats a
                                        ' missing status file as a manual terminate and leaves at
                                        ' once. Otherwise UpdateNotifyFile is called with the
                                        ' IMPORTING-, LIGHTING- and BUILDING- names, and the loop
                                        ' ends when WaitForFile exists or FoundTheFile has been
                                        ' cleared.
                                        Do
                                            slowdown(5)
                                            If My.Computer.FileSystem.FileExists(CurrentTxtFile) = False Then
                                                SendEmailError = True
                                                Exit Do
                                            End If
                                            UpdateNotifyFile("IMPORTING-" & OldTxt)
                                            UpdateNotifyFile("LIGHTING-" & OldTxt)
                                            UpdateNotifyFile("BUILDING-" & OldTxt)
                                        Loop Until My.Computer.FileSystem.FileExists(UPdateValues(WaitForFile)) Or FoundTheFile = False
                                        'TURN THE TMER OFF... ASAP.
                                        Timer2.Enabled = False
                                        Timer2.Stop()
                                        ' REVERSe the Renaming of the import folders
                                        If Len(UPdateValues(RenameImport)) > 0 Then
                                            ' The folder and file get their original names back,
                                            ' and the short asset name in the dSmith text is
                                            ' replaced with DirAssetFolder again, so the later
                                            ' moves find them by DirAssetFolder and dSmith.
                                            RenameOldAsset = DirAssetFolder
                                            RenameOldDsmith = dSmith
                                            AddDebug("Renaming the Imported AssetFolder + Datasmith Files Back to Their Original Names.", True)
                                            RenameDirectory(UPdateValues(ImportFolder) + UPdateValues(RenameImport) + "_Assets", DirAssetFolder)
                                            TryRenameFile(UPdateValues(ImportFolder) + UPdateValues(RenameImport) + DataSmithFileExtension, dSmith)
                                            AddDebug("Modifying File Paths in File '" + UPdateValues(ImportFolder) + dSmith + "'", True)
                                            dSmithText = ReadFile(UPdateValues(ImportFolder) + dSmith)
                                            dSmithText = Replace(dSmithText, UPdateValues(RenameImport) + "_Assets", DirAssetFolder)
                                            SaveFile(UPdateValues(ImportFolder) + dSmith, dSmithText)
                                        End If
                                        ' SendEmailError here means the status file was deleted
                                        ' during the wait. The terminate script runs only when it
                                        ' is set and exists, and its output is appended to
                                        ' scriptOutput.
                                        If SendEmailError Then
                                            AddDebug("ERROR - TERMINATE ACTIONED", True)
                                            ErrMsg = "Terminate Manually Initiated. Packaging Canceled."
                                            If Len(UPdateValues(TerminateScript)) > 0 Then
                                                If My.Computer.FileSystem.FileExists(UPdateValues(TerminateScript)) Then
                                                    AddDebug("TERMINATE - Running '" + GetFileName(UPdateValues(TerminateScript)) + "'", True)
                                                    SetMessage("RUNNING Terminate Script '" + GetFileName(UPdateValues(TerminateScript)) + "'")
                                                    scriptOutput = scriptOutput + RunFileResult(UPdateValues(TerminateScript), "", False)
                                                End If
                                            End If
                                        End If

                                        ' A timeout fails the job. WaitForFile is deleted in both
                                        ' cases, so the next job does not find a stale copy and
                                        ' stop waiting at once.
                                        If FoundTheFile = False Then
                                            FileHasErr = True
                                            AddDebug(" ERROR - TIMEOUT wating for '" + UPdateValues(WaitForFile) + "'", True)
                                            ErrMsg = "TimeOut - Waiting for '" + UPdateValues(WaitForFile) + "'"
                                        Else
                                            DisplayMessage("FOUND File '" + UPdateValues(WaitForFile) + "'")
                                        End If
                                        AddDebug(" Deleting WaitForFile.", True)
                                        DeleteFile(UPdateValues(WaitForFile))
                                    Else
                                        ' Here the main script runs through RunFileResult with the
                                        ' ScriptArgs value, and its output is appended to
                                        ' scriptOutput; a job that already has an error skips it.
                                        If FileHasErr = False Then
                                            AddDebug("RUNNING '" + GetFileName(UPdateValues(RunScript)) + "'", True)
                                            scriptOutput = scriptOutput + RunFileResult(UPdateValues(RunScript), UPdateValues(ScriptArgs), True)
                                        End If
                                    End If
                                    ' CHECK SCRIPT/FILE OUTPUT FOR KEY TEXT
                                    If Len(UPdateValues(ErrorText)) > 0 And FileHasErr = False And SendEmailError = False Then
                                        If Len(scriptOutput) = 0 Then
                                            AddDebug("Checking Error Files and Script Output for Error or OK Messages.", True)
                                            scriptOutput = ReadFile(UPdateValues(ErrorFile))
                                        End If
                                        If Len(scriptOutput) > 0 Then
                                            If InStr(LCase(scriptOutput), LCase(UPdateValues(ErrorText))) > 0 Then
                                                'Error has been found.
                                                GoodBuild = False
                                                FileHasErr = True
                                                AddDebug(" ERROR '" + UPdateValues(ErrorText) + "' ErrorText found in Error File Or Script Output", True)
                                                ErrMsg = "ErrorText '" + UPdateValues(ErrorText) + "' Error was Found in Error File Or Script Output"
                                            End If
                                            ' The OK check runs even after ErrorText matched. It
                                            ' can set GoodBuild back to True, but FileHasErr stays
                                            ' True, so the build still fails. If the OKText value
                                            ' comes back empty, InStr returns 1 and GoodBuild is
                                            ' set.
                                            If InStr(LCase(scriptOutput), LCase(UPdateValues(OKText))) > 0 Then
                                                ' OK text found so all good..
                                                GoodBuild = True
                                                AddDebug(" CHECK TextOK '" + UPdateValues(OKText) + "' was Found in Error File or Script Output", True)
                                            End If
                                        End If
                                    End If
                                    ' Copy the Unreal log files to the saved log folder. 
                                    If KeepLogs And Len(UPdateValues(SavedFolder)) > 0 Then
                                        AddDebug("Backup " + JobNumber + " Unreal Log Files to '" + UPdateValues(SavedFolder) + "'", True)
                                        If Len(LightingLogFile) <> 0 Then
                                            CopyFiletoFile(UPdateValues(LightingLogFile), UPdateValues(SavedFolder) + "Lighting-" + JobNumber + ".log", True)
                                        End If
                                        If Len(BuildLogFile) <> 0 Then
                                            CopyFiletoFile(UPdateValues(BuildLogFile), UPdateValues(SavedFolder) + "Build-" + JobNumber + ".log", True)
                                        End If
                                        If Len(ImportLogFile) <> 0 Then
                                            CopyFiletoFile(UPdateValues(ImportLogFile), UPdateValues(SavedFolder) + "Import-" + JobNumber + ".log", True)
                                        End If
                                        If Len(PackageLogFile) <> 0 Then
                                            CopyFiletoFile(UPdateValues(PackageLogFile), UPdateValues(SavedFolder) + "Package-" + JobNumber + ".log", True)
                                        End If
                                        If Len(ReSaveLogFile) <> 0 Then
                                            CopyFiletoFile(UPdateValues(ReSaveLogFile), UPdateValues(SavedFolder) + "Resave-" + JobNumber + ".log", True)
                                        End If
                                    End If
                                    ' CheckLogFiles runs only when LogFileTimeCount is above 0.
                                    If LogFileTimeCount > 0 Then CheckLogFiles()

                                    ' On a clean run, the lighting, build, package and re-save
                                    ' logs are joined into ListOutput; the import log is not read
                                    ' here. Joined text longer than one character is also appended
                                    ' to scriptOutput, which goes into the LogFile output.
                                    If FileHasErr = False And SendEmailError = False Then
                                        ListOutput = ""
                                        If Len(LightingLogFile) <> 0 Then
                                            ListOutput = ListOutput + ReadFile(UPdateValues(LightingLogFile))
                                        End If
                                        If Len(BuildLogFile) <> 0 Then
                                            ListOutput = ListOutput + ReadFile(UPdateValues(BuildLogFile))
                                        End If
                                        If Len(PackageLogFile) <> 0 Then
                                            ListOutput = ListOutput + ReadFile(UPdateValues(PackageLogFile))
                                        End If
                                        If Len(ReSaveLogFile) <> 0 Then
                                            ListOutput = ListOutput + ReadFile(UPdateValues(ReSaveLogFile))
                                        End If
                                        If Len(ListOutput) > 1 Then scriptOutput = scriptOutput & ListOutput
                                        ' CHECK LIGHTING LOGFILE FOR ANY ERRORS.. If Any errors then FAIL BUILD. 
                                        ' NEVER IGNORE A SINGLE LIGHTING ERROR IN THE LOG FILE EVER!!
                                        If Len(ListOutput) > 1 And MaxErr > 0 Then
                                            For spi = 1 To MaxErr
                                                If InStr(ListOutput, Errorinlog(spi)) > 0 Then
                                                    AddDebug(" ERROR - Error text '" & Errorinlog(spi) & "' was found in log file.", True)
                                                    ErrMsg = "ERROR - Error Text Found in Log File '" & Errorinlog(spi) & "' on server " & ServerName
                                                    FileHasErr = True
                                                    GoodBuild = False
                                                    spi = MaxErr
                                                End If
                                            Next
                                        End If
                                        ' Check Log file for SoftErrors. Error texts that alert something nasty wrong, that 
                                        ' Unreal might choose to Ignore. DRAW AGENTS ETC!!
                                        If Len(ListOutput) > 1 And MaxSoftErr > 0 Then
                                            For spi = 1 To MaxSoftErr
                                                If InStr(ListOutput, SoftErrorinlog(spi)) > 0 Then
                                                    AddDebug(" ERROR - SoftError text found in log file '" & SoftErrorinlog(spi) & "' - SENDING EMAIL", True)
                                                    SendEmail("ERROR - SoftError Detected in Unreal Server " & ServerName & " Package Build JobID " & JobNumber, "TEXT FOUND:" & SoftErrorinlog(spi) & vbCrLf & vbCrLf & ListOutput)
                                                    spi = MaxSoftErr
                                                End If
                                            Next
                                        End If

                                    End If
                                    AddDebug("Finalising Package.", True)
                                    ' When LogFile is set, all output gathered so far is written
                                    ' to that name with .txt appended.
                                    If Len(LogFile) > 0 Then CreateNewTextFile(LogFile & ".txt", scriptOutput)

                                    ' FoundTheFile is only set in the wait branch, so a job
                                    ' without WaitForFile sees whatever value the field already
                                    ' had.
                                    If FoundTheFile And SendEmailError = False Then UpdateNotifyFile("FINALISING-" & OldTxt)
                                    ' OutJobName names the job's folders under OutJobFolder and
                                    ' FailedFolder and is cleaned like the status file, though
                                    ' here the strip list runs first. DirName JobA_Assets becomes
                                    ' JobA when StripFromFolderName is set and stays JobA_Assets
                                    ' when it is not.
                                    OutJobName = DirName
                                    If Len(UPdateValues(StripFromFolderName)) > 0 Then
                                        OutJobName = StripFromString(OutJobName, UPdateValues(StripFromFolderName))
                                        OutJobName = Replace(OutJobName, "_Assets", "")
                                        OutJobName = Replace(OutJobName, "_-_", "-")
                                        If Len(OutJobName) > 2 Then
                                            If Mid(OutJobName, Len(OutJobName), 1) = "-" Or Mid(OutJobName, Len(OutJobName), 1) = "_" Then
                                                OutJobName = Mid(OutJobName, 1, Len(OutJobName) - 1)
                                            End If
                                        End If
                                    End If
                                    ' A MoveFileCheck that is set but whose file is missing fails
                                    ' the build here, before the good/bad split, so the move step
                                    ' never runs.
                                    If Len(UPdateValues(MoveFileCheck)) > 0 Then
                                        If My.Computer.FileSystem.FileExists(UPdateValues(MoveFileCheck)) Then
                                            AddDebug(" FOUND Check File '" + UPdateValues(MoveFileCheck) + "' - OK", True)
                                        Else
                                            AddDebug(" ERROR - Can't find check file '" + UPdateValues(MoveFileCheck) + "' - BUILD FAILED", True)
                                            FileHasErr = True
                                        End If
                                    End If
                                    ' A good build needs GoodBuild, no error, and no terminate or
                                    ' disk block; anything else takes the Else branch.
                                    If GoodBuild = True And FileHasErr = False And SendEmailError = False Then
                                        ' A GOOD BUILD SO DO THE COMMON THINGS.
                                        AddDebug("BUILD - OK", True)
                                        StopTime = Date.Now
                                        ' DateDiff with "n" counts minute boundaries crossed, so
                                        ' 10:00:59 to 10:01:01 gives 1. The daily log reads
                                        ' calctime below; a failed build sets it further down.
                                        calctime = DateDiff("n", StartTime, StopTime).ToString
                                        ' JobTime keeps build minutes in slots 1 to 5000. After
                                        ' the 5000th job the count restarts at 1, so new times
                                        ' overwrite the oldest slots; CalcAverage gets the array
                                        ' together with the current count.
                                        JobCount = JobCount + 1
                                        If JobCount > 5000 Then JobCount = 1
                                        JobTime(JobCount) = calctime
                                        AvgTime = CalcAverage(JobTime, JobCount)
                                        AddDebug(" Build Time : " & calctime & " Mins.  (" & JobCount & " Jobs -  Average Time : " & AvgTime & " Mins)", True)
                                        ' The clean-up script's output replaces scriptOutput.
                                        ' LogFile was already written above, so this output does
                                        ' not reach that file.
                                        If Len(UPdateValues(CleanUpScript)) > 0 Then
                                            DisplayMessage("BUILD OK - Running '" + GetFileName(UPdateValues(CleanUpScript)) + "'")
                                            AddDebug("Running CleanUpScript '" + GetFileName(UPdateValues(CleanUpScript)) + "'", True)
                                            scriptOutput = RunFileResult(UPdateValues(CleanUpScript), "", True)
                                        End If
                                        SetMessage("BUILD - OK (Running POST Cleanup)")
                                        ' The rename changes the PreCleanFolder, CompletedFolder
                                        ' and MoveFolder fields themselves, so later jobs see the
                                        ' new names. Replace swaps every occurrence of
                                        ' BuildFolderName: D:\Out\Build\ with BuildFolderName
                                        ' Build and ProjectName Proj becomes D:\Out\Proj\.
                                        If RenameCompletedFolder And Len(BuildFolderName) > 0 And Len(ProjectName) > 0 Then
                                            ' WE are renaming the Folders so that the Final Printed file name matches the iHub File. 
                                            AddDebug(" Renaming Completed Folders.", True)
                                            NewFileName = Replace(UPdateValues(PreCleanFolder), BuildFolderName, UPdateValues(ProjectName))
                                            RenameDirectory(UPdateValues(PreCleanFolder), NewFileName)
                                            PreCleanFolder = NewFileName
                                            NewFileName = Replace(UPdateValues(CompletedFolder), BuildFolderName, UPdateValues(ProjectName))
                                            RenameDirectory(UPdateValues(CompletedFolder), NewFileName)
                                            CompletedFolder = NewFileName
                                            If Len(MoveFolder) > 0 Then
                                                MoveFolder = Replace(MoveFolder, BuildFolderName, UPdateValues(ProjectName))
                                            End If
                                        End If
                                        ' FolderSize is only measured when the MoveFolder folder
                                        ' exists; otherwise it keeps the 0 set at the start of the
                                        ' job, and the info file and daily log show 0.
                                        If Len(UPdateValues(MoveFolder)) > 0 Then
                                            If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveFolder)) Then
                                                ' Get the folder Size of the Completed Folder
                                                FolderSize = GetDirectorySize(UPdateValues(MoveFolder), "", True)
                                                AddDebug(" Package Size is " & FormatToHumanReadableFileSize(FolderSize), True)
                                            End If
                                        End If
                                        ' CreatePackageInfoFile is compared in lower case, so True
                                        ' and TRUE both count. The info file name comes from
                                        ' Customer: an empty value gives Customer.txt, and Info
                                        ' gives Info.txt. The same text is written into
                                        ' CompletedFolder and PreCleanFolder, each only when set.
                                        If LCase(CreatePackageInfoFile) = "true" Then
                                            Customer = UPdateValues(Customer)
                                            If Len(Customer) = 0 Then Customer = "Customer.txt"
                                            If InStr(Customer, ".txt") = 0 Then Customer = Customer & ".txt"
                                            AddDebug(" Creating Package Text Infofile '" & Customer & "'", True)
                                            txtmsg = ""
                                            txtmsg = txtmsg & "Date Created    : " & Format(Now(), "d MMMM yyyy") & vbNewLine
                                            txtmsg = txtmsg + "JobNumber       : " + UPdateValues(JobNumber) + vbNewLine
                                            txtmsg = txtmsg + "Address         : " + UPdateValues(Address) + vbNewLine
                                            txtmsg = txtmsg + "Design          : " + UPdateValues(Design) + vbNewLine
                                            txtmsg = txtmsg & "Size            : " & FormatToHumanReadableFileSize(FolderSize) & vbNewLine
                                            txtmsg = txtmsg & "Assets Imported : " & filecount & vbNewLine
                                            txtmsg = txtmsg & "Assets Size     : " & FormatToHumanReadableFileSize(AssetFolderSize) & vbNewLine
                                            If Len(UPdateValues(CompletedFolder)) > 0 Then CreateNewTextFile(UPdateValues(CompletedFolder) + Customer, txtmsg)
                                            If Len(UPdateValues(PreCleanFolder)) > 0 Then CreateNewTextFile(UPdateValues(PreCleanFolder) + Customer, txtmsg)
                                        End If

                                        ' The job's out folder is deleted and recreated, so a
                                        ' resubmitted job replaces its earlier output. With
                                        ' SaveCompleted, CompletedFolder moves inside it under
                                        ' ProjectName, and the job's zip in BuildFolder moves
                                        ' there too.
                                        AddDebug(" Creating OutjobFolder '" & OutJobName & "'", True)
                                        DeleteDirectory(UPdateValues(OutJobFolder) + OutJobName)
                                        CreateDirectory(UPdateValues(OutJobFolder) + OutJobName)
                                        If SaveCompleted Then
                                            MoveDirectory(UPdateValues(CompletedFolder), UPdateValues(OutJobFolder) + OutJobName + "\" + UPdateValues(ProjectName))
                                        End If
                                        If My.Computer.FileSystem.FileExists(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder) + ".zip") Then
                                            MoveFiletoFolder(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder) + ".zip", UPdateValues(OutJobFolder) + OutJobName)
                                        End If

                                        ' Delete any residual Failed Folder.. 
                                        If My.Computer.FileSystem.DirectoryExists(UPdateValues(FailedFolder) + OutJobName) Then
                                            AddDebug(" Deleting Previous Failed Folder '" + UPdateValues(FailedFolder) + OutJobName + "' As the Build Was Now OK", True)
                                            DeleteDirectory(UPdateValues(FailedFolder) + OutJobName)
                                        End If
                                        ' VIRUS CHECK TEXT FILE EXISTS AND CONTAINS THE OK TEXT
                                        If Len(UPdateValues(VirusFile)) > 0 And Len(VirusOK) > 0 Then
                                            If My.Computer.FileSystem.FileExists(UPdateValues(VirusFile)) Then
                                                AddDebug(" Inspecting Antivirus File : '" + UPdateValues(VirusFile) + "' For Any Threats.", True)
                                                scriptOutput = ReadFile(UPdateValues(VirusFile))
                                                If Len(scriptOutput) > 0 Then
                                                    If InStr(scriptOutput, VirusOK) = 0 Then
                                                        AddDebug("WARNING *** Possible Virus Found in Unreal Package Created on " + ServerName + " Text '" + VirusOK + "' Not Found Integer File '" + UPdateValues(VirusFile) + "'" + vbNewLine + "Check iHub Folder : '" + UPdateValues(MoveToFolder) + "'", True)
                                                        SendEmail("URGENT - Possible Virus Found in Unreal Package Created on " & ServerName, "Text: '" + VirusOK + "' Not Found Integer File '" + UPdateValues(VirusFile) + "'" + vbNewLine + "Check iHub Folder : '" + UPdateValues(MoveToFolder) + "'" + vbNewLine + scriptOutput)
                                                    Else
                                                        AddDebug(" Virus File Check '" + UPdateValues(VirusFile) + "' - OK", True)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' The move needs both the MoveToFolder and MoveFolder
                                        ' values set. DoMove starts True, and each configured
                                        ' check can only clear it: MoveFileCheck must exist as a
                                        ' file, then MoveToCheck must exist as a folder. If either
                                        ' check fails, the Else branch at the end of this block
                                        ' fails the job.
                                        If Len(MoveToFolder) > 0 And Len(MoveFolder) > 0 Then
                                            SetMessage("Moving " & ProjectName & " Package to iHub " & JobNumber)
                                            AddDebug("Moving " + ProjectName + " Package to iHub '" + UPdateValues(MoveToFolder) + "'", True)
                                            DoMove = True
                                            If Len(UPdateValues(MoveFileCheck)) <> 0 Then
                                                DoMove = False
                                                If My.Computer.FileSystem.FileExists(UPdateValues(MoveFileCheck)) Then
                                                    DoMove = True
                                                    AddDebug(" FOUND Check File '" + UPdateValues(MoveFileCheck) + "' - OK", True)
                                                Else
                                                    AddDebug(" ERROR - Can't Find Check File '" + UPdateValues(MoveFileCheck) + "' - MOVE CHECK FAILED", True)
                                                End If
                                            End If
                                            If Len(UPdateValues(MoveToCheck)) > 0 And DoMove Then
                                                DoMove = False
                                                If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveToCheck)) Then
                                                    DoMove = True
                                                    AddDebug(" FOUND Check Folder '" + UPdateValues(MoveToCheck) + "' - OK", True)
                                                Else
                                                    AddDebug(" ERROR - Can't Find Check Folder '" + UPdateValues(MoveToCheck) + "' - MOVE TO FAILED", True)
                                                End If
                                            End If
                                            If DoMove = True Then
                                                ' The destination is always emptied first by
                                                ' deleting and recreating it, so nothing from an
                                                ' earlier package is left in it.
                                                If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveToFolder)) = False Then
                                                    CreateDirectory(UPdateValues(MoveToFolder))
                                                Else
                                                    ' Its always good to overwite whats there hence the delete and recreate all files.. 
                                                    DeleteDirectory(UPdateValues(MoveToFolder))
                                                    CreateDirectory(UPdateValues(MoveToFolder))
                                                End If
                                                ' If the destination still does not exist, the
                                                ' package is put under FailedFolder as
                                                ' OutJobName\ProjectName instead, and the job fails.
                                                If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveToFolder)) = False And Len(UPdateValues(MoveToFolder)) > 0 Then
                                                    AddDebug(" ERROR - Could Not Create iHub Folder '" + UPdateValues(MoveToFolder) + "' - MOVETO FAILED ", True)
                                                    AddDebug(" CREATE Failed Folder '" & OutJobName & "'", True)
                                                    DeleteDirectory(UPdateValues(FailedFolder) + OutJobName)
                                                    CreateDirectory(UPdateValues(FailedFolder) + OutJobName)
                                                    MoveDirectory(UPdateValues(MoveFolder), UPdateValues(FailedFolder) + OutJobName + "\" + UPdateValues(ProjectName))
                                                    ErrMsg = "Could Not Create iHub Folder '" + UPdateValues(MoveToFolder) + "'"
                                                    FileHasErr = True
                                                Else
                                                    MoveDirectory(UPdateValues(MoveFolder), UPdateValues(MoveToFolder))
                                                    ' The destination was created above, so a move that
                                                    ' failed shows as the package folder still there.
                                                    If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveToFolder)) = False Or My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveFolder)) Then
                                                        AddDebug(" ERROR - Could Not Move Folder to iHub. '" + UPdateValues(MoveToFolder) + "' Could Not Be Created", True)
                                                        ErrMsg = "Could Not Move Folder to iHub. '" + UPdateValues(MoveToFolder) + "' could not be created"
                                                        FileHasErr = True
                                                    Else
                                                        ' Move time is recorded only when LastMoveCalcTime
                                                        ' is above 0, and this method never sets it;
                                                        ' MoveTime wraps at 5000 like JobTime.
                                                        If LastMoveCalcTime > 0 Then
                                                            MoveCount = MoveCount + 1
                                                            If MoveCount > 5000 Then MoveCount = 1
                                                            MoveTime(MoveCount) = LastMoveCalcTime
                                                            AvgMove = CalcAverage(MoveTime, MoveCount)
                                                            AddDebug(" Move Time : " & LastMoveCalcTime & " Mins.  (" & MoveCount & " Jobs -  Average Time : " & AvgMove & " Mins)", True)
                                                        End If
                                                    End If
                                                End If
                                                ' The dSmith target folder is emptied the same way.
                                                ' The asset folder and dSmith file then move from
                                                ' ImportFolder into it, and a shortcut to it
                                                ' labelled DATASMITH plus the job number goes into
                                                ' the job's out folder.
                                                If Len(MoveDataSmithtoFolder) > 0 And MovedSuccessfully Then
                                                    'Try and Move the other datasmith files as well
                                                    SetMessage("Moving Datasmith Files To iHub " & JobNumber)
                                                    AddDebug("Moving " + ProjectName + " DataSmith Files to iHub '" + UPdateValues(MoveDataSmithtoFolder) + "'", True)

                                                    If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveDataSmithtoFolder)) = False Then
                                                        CreateDirectory(UPdateValues(MoveDataSmithtoFolder))
                                                    Else
                                                        DeleteDirectory(UPdateValues(MoveDataSmithtoFolder))
                                                        CreateDirectory(UPdateValues(MoveDataSmithtoFolder))
                                                    End If
                                                    If My.Computer.FileSystem.DirectoryExists(UPdateValues(MoveDataSmithtoFolder)) = False Then
                                                        AddDebug(" ERROR - Could Not Create iHub Folder '" + UPdateValues(MoveDataSmithtoFolder) + "' ", True)
                                                        ErrMsg = "Could not create iHub Folder '" + UPdateValues(MoveDataSmithtoFolder) + "'"
                                                        FileHasErr = True
                                                    Else
                                                        If Len(DirAssetFolder) > 0 Then
                                                            MoveDirectory(UPdateValues(ImportFolder) + DirAssetFolder, UPdateValues(MoveDataSmithtoFolder) + DirAssetFolder)
                                                        End If
                                                        If Len(dSmith) > 0 Then
                                                            MoveFiletoFile(UPdateValues(ImportFolder) + dSmith, UPdateValues(MoveDataSmithtoFolder) + dSmith)
                                                        End If
                                                        ' ADD THE PACKAGE LINK AFTER ALL FILES HAVE BEEN MOVED to iHub
                                                        CreateShortCut(UPdateValues(MoveDataSmithtoFolder), UPdateValues(OutJobFolder) + OutJobName, "DATASMITH " & JobNumber)
                                                    End If
                                                End If
                                                If Len(MoveDataSmithtoFolder) > 0 And MovedSuccessfully = False Then
                                                    AddDebug(" ERROR - Could Not Complete Moving Datasmith File to Folder '" & MoveDataSmithtoFolder & "' - FAILED", True)
                                                End If
                                                MovedSuccessfully = True
                                                ' When MoveSuccessCheck is set and its file exists,
                                                ' a shortcut to MoveToFolder labelled with the job
                                                ' number is added to the out folder. A missing file
                                                ' only logs an error and leaves FileHasErr as it
                                                ' was.
                                                If Len(UPdateValues(MoveSuccessCheck)) > 0 Then
                                                    If My.Computer.FileSystem.FileExists(UPdateValues(MoveSuccessCheck)) Then
                                                        AddDebug(" FOUND Check File '" + UPdateValues(MoveSuccessCheck) + "' - OK", True)
                                                        MovedSuccessfully = True
                                                        ' ADD THE PACKAGE FOLDER SHORTCUT TO THE CUSTOMER FILE AREA
                                                        CreateShortCut(UPdateValues(MoveToFolder), UPdateValues(OutJobFolder) + OutJobName, "INK " & JobNumber)
                                                    Else
                                                        MovedSuccessfully = False
                                                        AddDebug(" ERROR - Could not Find the CheckFile '" + UPdateValues(MoveSuccessCheck) + "' - FAILED", True)
                                                    End If
                                                End If
                                            Else
                                                ' Reached when MoveFileCheck or MoveToCheck cleared
                                                ' DoMove; the job then fails without moving the
                                                ' package.
                                                AddDebug(" ERROR - Could Not Find iHub Folder '" + UPdateValues(MoveToCheck) + "' ", True)
                                                ErrMsg = "Could Not Find iHub Folder '" + UPdateValues(MoveToCheck) + "' "
                                                FileHasErr = True
                                            End If
                                        End If
                                    Else
                                        ' The failure path records the minutes since StartTime for
                                        ' the daily log. With FailedFolder set, the job's folder
                                        ' there is recreated, and the zip moves in when it is in
                                        ' BuildFolder; otherwise the asset folder and dSmith file
                                        ' are taken from ImportFolder.
                                        DisplayMessage("BUILD - FAILED")
                                        AddDebug("ERROR - BUILD FAILED", True)
                                        calctime = DateDiff("n", StartTime, Date.Now).ToString
                                        If Len(UPdateValues(FailedFolder)) > 0 Then
                                            AddDebug("Creating Failed Folder '" + UPdateValues(FailedFolder) + OutJobName + "'", True)
                                            DeleteDirectory(UPdateValues(FailedFolder) + OutJobName)
                                            CreateDirectory(UPdateValues(FailedFolder) + OutJobName)
                                            If My.Computer.FileSystem.FileExists(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder) + ".zip") Then
                                                AddDebug("Move Zip File to Failed Folder", True)
                                                MoveFiletoFolder(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder) + ".zip", UPdateValues(FailedFolder) + OutJobName)
                                            Else
                                                AddDebug("Moving Asset Folder and Datasmith File to Failed Folder '" + UPdateValues(FailedFolder) + OutJobName + "'", True)
                                                If Len(DirAssetFolder) > 0 Then
                                                    MoveDirectory(UPdateValues(ImportFolder) + DirAssetFolder, UPdateValues(FailedFolder) + OutJobName + "\" + DirAssetFolder)
                                                End If
                                                If Len(dSmith) > 0 Then
                                                    MoveFiletoFile(UPdateValues(ImportFolder) + dSmith, UPdateValues(FailedFolder) + OutJobName + "\" + dSmith)
                                                End If
                                            End If
                                        End If
                                        ' Forcing FileHasErr means the failure note and a FAILED
                                        ' daily log entry appear even when only GoodBuild was
                                        ' False.
                                        FileHasErr = True ' FORCE a fail.
                                    End If
                                    ' The failure note needs a FailedFolder to go in.
                                    If (FileHasErr Or SendEmailError) And Len(UPdateValues(FailedFolder)) > 0 Then
                                        ' FAILED.txt is written when the job failed or was
                                        ' cancelled, holding the last ErrMsg plus owner, job,
                                        ' address, asset count and asset size. The folder is
                                        ' created here when the failure path above did not create
                                        ' it.
                                        If My.Computer.FileSystem.DirectoryExists(UPdateValues(FailedFolder) + OutJobName) = False Then CreateDirectory((UPdateValues(FailedFolder) + OutJobName))
                                        FailedFileName = UPdateValues(FailedFolder) + OutJobName + "\FAILED.txt"
                                        txtmsg = ""
                                        txtmsg = txtmsg & "INFORMATION :" & vbNewLine
                                        txtmsg = txtmsg & ErrMsg & vbNewLine & vbNewLine
                                        txtmsg = txtmsg & "OWNER  : " & PersonName & vbNewLine
                                        txtmsg = txtmsg & "JOBID  : " & JobNumber & vbNewLine
                                        txtmsg = txtmsg & "ADDR   : " & Address & vbNewLine
                                        txtmsg = txtmsg & "ASSETS : " & filecount & vbNewLine
                                        txtmsg = txtmsg & "SIZE   : " & FormatToHumanReadableFileSize(AssetFolderSize) & vbNewLine
                                        CreateNewTextFile(FailedFileName, txtmsg)
                                    End If
                                    ' Cancelled and disk-blocked jobs get no daily log line. Each
                                    ' line holds date, time, minutes, job number, OK or FAILED,
                                    ' the owner with quotes and a fixed domain prefix removed,
                                    ' package size and asset count, separated by commas.
                                    If Len(UPdateValues(AppendDailyLog)) > 0 And SendEmailError = False Then
                                        AddDebug("Updating Details to Daily Log File '" + UPdateValues(AppendDailyLog) + "'", True)
                                        GoodBad = "OK"
                                        If FileHasErr Then GoodBad = "FAILED"
                                        AppendToTextFile(UPdateValues(AppendDailyLog), (Format(Now(), "dd-MM-yyyy") + " , " + Format(Now(), "HH:mm:ss ") + " , " + calctime + " , " + UPdateValues(JobNumber) + " , " + GoodBad + " , " + Replace(Prune(PersonName, """"), "EXAMPLEDOMAIN\", "") + " , " + FormatToHumanReadableFileSize(FolderSize) + " , " + CStr(filecount) + vbNewLine))
                                    End If
                                    AddDebug("Cleaning up any leftover Files and Folders.", True)
                                    ' Deleting BuildMarkerFile and the status file releases the job name so
                                    ' the same folder can be submitted again.
                                    DeleteFile(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder) + ".zip")
                                    ' Clean-up runs for good and failed jobs alike. Each delete
                                    ' targets a name this job may have left in BuildFolder,
                                    ' followed by the in-progress marker and the status file.
                                    DeleteFile(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder) + ".dir")
                                    If Len(UPdateValues(UnZippedFolder)) > 0 Then DeleteDirectory(UPdateValues(BuildFolder) + UPdateValues(UnZippedFolder))
                                    DeleteDirectory(UPdateValues(CompletedFolder))
                                    If Len(BuildFolderName) > 0 Then DeleteDirectory(UPdateValues(BuildFolder) + UPdateValues(BuildFolderName))
                                    If Len(dSmith) > 0 Then DeleteFile(UPdateValues(BuildFolder) + dSmith)
                                    If Len(DirAssetFolder) > 0 Then DeleteDirectory(UPdateValues(BuildFolder) + DirAssetFolder)
                                    DeleteFile(BuildMarkerFile)
                                    DeleteFile(CheckFileName)
                                    DeleteFile(CurrentTxtFile)

                                    ' Total time runs from TotalStartTime, so it covers file
                                    ' moves, scripts and delivery; TotalTime wraps at 5000 like
                                    ' the other counters.
                                    TotalStopTime = Date.Now
                                    calctime = DateDiff("n", TotalStartTime, TotalStopTime).ToString
                                    TotalCount = TotalCount + 1
                                    If TotalCount > 5000 Then TotalCount = 1
                                    TotalTime(TotalCount) = calctime
                                    AvgTotal = CalcAverage(TotalTime, TotalCount)
                                    strTimes = "Total Time : " & calctime & " Mins.  (" & TotalCount & " Jobs -  Average Time : " & AvgTotal & " Mins)"
                                    AddDebug(LineStars, True)
                                    AddDebug(LineStarsText("COMPLETE " & strTimes), True)
                                    AddDebug(LineStars, True)
                                    AddDebug(" ", True)
                                End If

                            End If
                        End If
                    End If
                End If
                ' After each .dir or .zip file, whether or not it became a job, the display
                ' returns to Listening.
                DisplayMessage("Listening")
                ToolTip1.SetToolTip(Label1, "Just Listening..")
            End If
            ' After every file, an existing special-function file sets ListenPending and stops the
            ' file loop, leaving the remaining files for a later pass.
            If specialcount > 0 Then
                ListenPending = False
                For spi = 1 To specialcount
                    If My.Computer.FileSystem.FileExists(specialfunctions(spi)) Then
                        ListenPending = True
                        ' WE FOUND ONE STILL PROCESSING 
                        Exit For
                    End If
                Next
            End If
            If ListenPending = True Then Exit For
        Next
        ' The final status shows Hold On when the loop stopped for a special function, and
        ' Listening otherwise.
        If ListenPending Then
            SetMessage("Hold On....")
            ToolTip1.SetToolTip(Label1, "Hold On...")
        Else
            SetMessage("Listening")
            ToolTip1.SetToolTip(Label1, "Just Listening..")
        End If

    End Sub

End Class
