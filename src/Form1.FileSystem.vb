' Provides the form's file helpers: handlers that act when trigger files appear (running a script,
' or renaming the current text file to a marker name), plus read, save, delete, move and copy
' operations that retry. Each retrying helper turns errors off with On Error Resume Next and tries
' the operation up to MaxRetry times. It pauses 200 or 300 ms after each attempt and 2000 ms more
' after a failure, calling Application.DoEvents so the form stays responsive. It then checks the
' result on disk and writes OK or FAILED lines through AddDebug. The trigger handlers share form
' state: CurrentTxtFile, MaxRetry, ToolTip1 and Label1.
Imports System.Text


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "FILE SYSTEM"
    ''' <summary>
    ''' Runs script runme only when both the trigger file strvalue and the script exist. Empty
    ''' arguments or a missing file make the call do nothing and write no log line.
    ''' </summary>
    Sub CheckSpecialfunctions(strvalue As String, runme As String, notify As String)
        On Error Resume Next

        If Len(strvalue) > 0 And Len(runme) > 0 Then
            If My.Computer.FileSystem.FileExists(strvalue) Then
                If My.Computer.FileSystem.FileExists(runme) Then
                    ' Deletes the trigger before running the script. The trigger is then already
                    ' gone while the script runs, including while DoEvents handles other events
                    ' during the run.
                    DeleteFile(strvalue)
                    DisplayMessage("RUNNING '" + GetFileName(runme) + "'")

                    AddDebug(LineStars, True)
                    AddDebug("RUN Script '" + GetFileName(runme) + "' - Initiated Via Text File '" + GetFileName(strvalue) + "'", True)

                    ' The optional notify file is created in the UPdateValues(CheckFolder) folder
                    ' only for the duration of the run. It is removed again once RunFileResult
                    ' returns.
                    If Len(notify) <> 0 Then
                        CreateNewTextFile(UPdateValues(CheckFolder) + notify, "Running Special Script '" + runme + "'")
                    End If
                    ' LastScriptCalcTime is read right after this call, so the logged and appended
                    ' run times depend on RunFileResult setting it.
                    RunFileResult(runme, "", True)

                    AddDebug(" Script Execution Time : " + CStr(LastScriptCalcTime) + " Mins.", True)


                    If Len(notify) <> 0 Then
                        DeleteFile(UPdateValues(CheckFolder) + notify)
                    End If
                    AddDebug(LineStars, True)
                    ' The daily log entry is written only when UPdateValues(AppendDailyLog) gives
                    ' a non-empty path.
                    If Len(UPdateValues(AppendDailyLog)) > 0 Then
                        AddDebug(" Updating Details to DailyLog File '" + UPdateValues(AppendDailyLog) + "'", True)
                        ' Appends one CSV-style line: day-month-year date, 24-hour time, script
                        ' file name and run minutes, separated by " , " and ending in CRLF. The
                        ' format string "HH:mm:ss " has a trailing space, so two spaces come
                        ' before the second comma.
                        AppendToTextFile(UPdateValues(AppendDailyLog), Format(Now(), "dd-MM-yyyy") + " , " + Format(Now(), "HH:mm:ss ") + " , " + GetFileName(runme) + " , " + CStr(LastScriptCalcTime) + vbCrLf)
                    End If
                End If
            End If
        End If
        On Error GoTo 0
    End Sub
#End Region

    ''' <summary>
    ''' When trigger file strValue exists, renames CurrentTxtFile to strMarker inside its own folder
    ''' and points CurrentTxtFile at the new path. Both parameters are untyped, so they are Object
    ''' and are late-bound.
    ''' </summary>
    Sub CheckNotifyFile(strValue, strMarker)
        On Error Resume Next
        Dim NewPath As String = ""
        ' Counts down the remaining rename attempts. The loop stops only when this reaches exactly
        ' zero, so it relies on MaxRetry being at least 1.
        Dim StartNumber As Integer = MaxRetry


        If Len(strValue) > 0 Then
            If My.Computer.FileSystem.FileExists(strValue) Then
                If My.Computer.FileSystem.FileExists(CurrentTxtFile) Then
                    NewPath = My.Computer.FileSystem.GetFileInfo(CurrentTxtFile).DirectoryName
                    ' No rename is tried when a file with the marker name already exists in the
                    ' folder. That case is only logged as INFO.
                    If Not My.Computer.FileSystem.FileExists(NewPath + "\" + strMarker) Then
                        ' Compares full paths as strings. For example, CurrentTxtFile "C:\w\a.txt"
                        ' with strMarker "a.txt" gives the same path, so no rename is tried.
                        If CurrentTxtFile <> NewPath + "\" + strMarker Then
                            ' Each attempt waits 300 ms, and 2000 ms more after a failure. With
                            ' MaxRetry = 3, a rename that never succeeds blocks for about 6.9 s,
                            ' while DoEvents keeps the form painting.
                            Do
                                Err.Clear()
                                ' RenameFile takes only the new name, not a path, so the file
                                ' stays in NewPath.
                                My.Computer.FileSystem.RenameFile(CurrentTxtFile, strMarker)
                                System.Threading.Thread.Sleep(300)
                                Application.DoEvents()
                                If Err.Number <> 0 Then
                                    System.Threading.Thread.Sleep(2000)
                                    Application.DoEvents()
                                End If
                                StartNumber = StartNumber - 1
                            Loop Until Err.Number = 0 Or StartNumber = 0
                            If My.Computer.FileSystem.FileExists(NewPath + "\" + strMarker) Then
                                AddDebug(" RENAME File '" + CurrentTxtFile + "' to '" + NewPath + "\" + strMarker + "' - OK", True)
                                ToolTip1.SetToolTip(Label1, strMarker)
                                CurrentTxtFile = NewPath + "\" + strMarker
                            Else
                                AddDebug(" RENAME File '" + CurrentTxtFile + "' to '" + NewPath + "\" + strMarker + "' (" + CStr(StartNumber) + ") - FAILED", True)
                            End If
                        Else
                            AddDebug(" INFO - Can't Rename '" + CurrentTxtFile + "' to '" + NewPath + "\" + strMarker + "' (Same File)", True)
                        End If
                    Else
                        AddDebug(" INFO - Can't Rename. '" + NewPath + "\" + strMarker + "' Already Exists!", True)
                    End If
                End If
            End If
            ' Err still holds the last error here. After a rename that never succeeded it is
            ' non-zero, so the trigger file stays in place. If CurrentTxtFile is missing, or a
            ' rename check is skipped, Err is normally 0 and the trigger is deleted.
            If Err.Number = 0 Then
                My.Computer.FileSystem.DeleteFile(strValue)
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Loops over the notify files stored in NotifyFile. Whenever one exists, it tries the same
    ''' in-folder rename of CurrentTxtFile to strMarker and deletes that notify file once RunAgain
    ''' is set.
    ''' </summary>
    Sub UpdateNotifyFile(strMarker)


        If NotifyFileCount > 0 Then
            Dim NewPath As String = ""
            Dim StartNumber As Integer = MaxRetry
            Dim NotifyFileName As String = ""
            Dim J As Integer = 0
            Dim RunAgain As Boolean = False
            On Error Resume Next
            ' NotifyFile is read 1-based, from index 1 to NotifyFileCount. A count of 0 skips
            ' everything.
            For J = 1 To NotifyFileCount
                NotifyFileName = NotifyFile(J)
                If My.Computer.FileSystem.FileExists(NotifyFileName) Then
                    If My.Computer.FileSystem.FileExists(CurrentTxtFile) Then
                        NewPath = My.Computer.FileSystem.GetFileInfo(CurrentTxtFile).DirectoryName
                        ' RunAgain is not reset here or when this test fails, so its value carries
                        ' over between passes. For example, after a successful rename at J=1,
                        ' CurrentTxtFile is already the marker at J=2. This test then fails,
                        ' RunAgain stays True, and the second notify file is deleted as well.
                        If Not My.Computer.FileSystem.FileExists(NewPath + "\" + strMarker) Then
                            If CurrentTxtFile <> NewPath + "\" + strMarker Then
                                ' The retry budget is reset for each notify file, so every rename
                                ' gets the full MaxRetry attempts.
                                StartNumber = MaxRetry
                                Do
                                    Err.Clear()
                                    My.Computer.FileSystem.RenameFile(CurrentTxtFile, strMarker)
                                    System.Threading.Thread.Sleep(300)
                                    Application.DoEvents()
                                    If Err.Number <> 0 Then
                                        System.Threading.Thread.Sleep(2000)
                                        Application.DoEvents()
                                    End If
                                    StartNumber = StartNumber - 1
                                Loop Until Err.Number = 0 Or StartNumber = 0
                                If My.Computer.FileSystem.FileExists(NewPath + "\" + strMarker) Then
                                    AddDebug(" RENAME File '" + CurrentTxtFile + "' to '" + NewPath + "\" + strMarker + "' - OK", True)
                                    ToolTip1.SetToolTip(Label1, strMarker)
                                    CurrentTxtFile = NewPath + "\" + strMarker
                                    RunAgain = True
                                Else
                                    AddDebug(" RENAME File '" + CurrentTxtFile + "' to '" + NewPath + "\" + strMarker + "' (" + CStr(StartNumber) + ") - FAILED", True)
                                    RunAgain = False
                                End If
                            Else
                                AddDebug(" INFO - Can't Rename '" + CurrentTxtFile + "' to '" + NewPath + "\" + strMarker + "' (Same File)", True)
                                RunAgain = False
                            End If
                        End If
                    End If
                End If
                ' The delete uses My.Computer.FileSystem directly, without the retry loop. Any
                ' error it raises is swallowed by Resume Next.
                If RunAgain Then
                    My.Computer.FileSystem.DeleteFile(NotifyFileName)
                End If
            Next
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns the name and extension without the folder. It returns an empty string when the file
    ''' does not exist, so callers that log a missing file get blank text.
    ''' </summary>
    Public Function GetFileName(strFileName As String) As Object
        Dim FileName As String = ""
        If My.Computer.FileSystem.FileExists(strFileName) Then FileName = My.Computer.FileSystem.GetFileInfo(strFileName).Name
        Return FileName
    End Function

    ''' <summary>
    ''' Returns the whole file as text, or an empty string when the file is missing or cannot be
    ''' read. The path may contain "*" to pick a file by pattern.
    ''' </summary>
    Public Function ReadFile(strFileName As String) As Object
        Err.Clear()
        On Error Resume Next
        ReadFile = ""
        Dim FolderPath As String = ""
        Dim SearchPattern As String = ""
        ' Only "*" switches to pattern search. A "?" in the path goes straight to FileExists.
        Dim WildcardPos As Integer = InStr(strFileName, "*")
        If WildcardPos > 0 Then
            Dim PathParts As String() = Split(strFileName, "\")
            ' Removing "*" gives a path that GetFileInfo can parse; the file need not exist. For
            ' example, "C:\in\rep*.txt" becomes "C:\in\rep.txt", whose folder is "C:\in".
            SearchPattern = Replace(strFileName, "*", "")
            FolderPath = My.Computer.FileSystem.GetFileInfo(SearchPattern).DirectoryName
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
            ' Adds a trailing backslash so that FolderPath plus a file name forms a valid path,
            ' for example "C:\in\" + "rep1.txt".
            If Mid(FolderPath, Len(FolderPath), 1) <> "\" Then
                FolderPath += "\"
            End If
            ' The pattern is the last path segment with its "*" kept, for example "rep*.txt".
            SearchPattern = PathParts(UBound(PathParts))
            AddDebug(" Finding File to Read '" + SearchPattern + "' in '" + FolderPath + "'", True)
            ' Each match overwrites strFileName, so the file read is the last one GetFiles
            ' returns. With no match, strFileName keeps the pattern text and the read below logs
            ' Not Found.
            For Each FoundFile As String In My.Computer.FileSystem.GetFiles(FolderPath, FileIO.SearchOption.SearchTopLevelOnly, SearchPattern)
                strFileName = FolderPath + System.IO.Path.GetFileName(FoundFile)
            Next
            If Err.Number > 0 Then
                AddDebug("                     " + Err.Description, True)
            End If
        End If
        If My.Computer.FileSystem.FileExists(strFileName) Then
            ReadFile = My.Computer.FileSystem.ReadAllText(strFileName)
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
            ' An existing but empty file is reported as FAILED even though nothing went wrong,
            ' because success is judged by the length of the returned text.
            If Len(ReadFile) > 0 Then
                AddDebug(" READ File '" + strFileName + "' - OK", True)
            Else
                AddDebug(" READ File '" + strFileName + "' - FAILED (no data retrieved)", True)
            End If
            If Err.Number > 0 Then
                AddDebug("           " + Err.Description, True)
            End If
        Else
            AddDebug(" READ File '" + strFileName + "' - FAILED - Not Found!", True)
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Writes txtData as UTF-8 to strFileName, replacing any existing content. File.Create
    ''' truncates an existing file.
    ''' </summary>
    Public Sub SaveFile(strFileName As String, txtData As String)
        Dim RetriesLeft As Integer = MaxRetry
        On Error Resume Next
        ' Empty text writes nothing, so an existing file keeps its old content and nothing is
        ' logged.
        If Len(txtData) > 0 Then
            Dim NewFile As System.IO.FileStream
            Do
                Err.Clear()
                ' Create is retried when the file is locked. If every attempt fails, Err stays
                ' non-zero and the write block is skipped without a log line.
                NewFile = System.IO.File.Create(strFileName)
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
                If Err.Number <> 0 Then
                    System.Threading.Thread.Sleep(2000)
                    Application.DoEvents()
                End If
                RetriesLeft = RetriesLeft - 1
            Loop Until RetriesLeft = 0 Or Err.Number = 0
            If Err.Number = 0 Then
                Err.Clear()
                ' GetBytes returns only the encoded characters. The stream therefore holds exactly
                ' the bytes of txtData.
                Dim FileBytes As Byte() = New UTF8Encoding(True).GetBytes(txtData)
                NewFile.Write(FileBytes, 0, FileBytes.Length)
                NewFile.Close()
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
                If Err.Number > 0 Then
                    AddDebug("           " + Err.Description, True)
                End If
                ' Existence alone does not prove the write worked, so OK is logged only when Err
                ' is also still 0 after writing and closing.
                If Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" SAVE Could not Create File '" + strFileName + "' - FAILED", True)
                Else
                    If Err.Number = 0 Then
                        AddDebug(" SAVE File '" + strFileName + "' - OK", True)
                    End If
                End If
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Deletes a file with retries and logs the outcome. A path that does not exist is skipped
    ''' without any log line.
    ''' </summary>
    Public Sub DeleteFile(strFileName As String)
        Dim RetriesLeft As Integer = MaxRetry
        On Error Resume Next
        ' The "Does Not Exist" message is logged only for an empty path, not for a file that is
        ' missing on disk.
        If Len(strFileName) > 0 Then
            If My.Computer.FileSystem.FileExists(strFileName) Then
                Do
                    Err.Clear()
                    My.Computer.FileSystem.DeleteFile(strFileName)
                    System.Threading.Thread.Sleep(200)
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    RetriesLeft = RetriesLeft - 1
                Loop Until Err.Number = 0 Or RetriesLeft = 0
                ' Success is judged by the file being gone, not by Err. A delete that raised but
                ' still removed the file is therefore logged as OK.
                If Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" DELETE File '" + strFileName + "' - OK", True)
                Else
                    AddDebug(" DELETE File '" + strFileName + "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("             " + Err.Description, True)
                    End If
                End If
                Application.DoEvents()
            End If
        Else
            AddDebug(" DELETE File '" + strFileName + "' Does Not Exist!", True)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Moves or renames strFileName to the full path newFileName. It never overwrites: it acts only
    ''' when the source exists and the target does not.
    ''' </summary>
    Public Sub MoveFiletoFile(strFileName As String, newFileName As String)
        Dim RetriesLeft As Integer = MaxRetry
        On Error Resume Next
        If Len(strFileName) > 0 And Len(newFileName) > 0 Then
            ' Both conditions are evaluated because this uses And, not AndAlso. FileExists does
            ' not raise, so the order does not matter here.
            If My.Computer.FileSystem.FileExists(strFileName) And Not My.Computer.FileSystem.FileExists(newFileName) Then
                Do
                    Err.Clear()
                    My.Computer.FileSystem.MoveFile(strFileName, newFileName)
                    System.Threading.Thread.Sleep(200)
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    RetriesLeft = RetriesLeft - 1
                Loop Until Err.Number = 0 Or RetriesLeft = 0
                ' OK requires both that the target now exists and that the source is gone. This
                ' catches a move that stopped partway.
                If My.Computer.FileSystem.FileExists(newFileName) And Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" MOVE File '" + strFileName + "' to '" + newFileName + "' - OK", True)
                Else
                    AddDebug(" MOVE File '" + strFileName + "' to '" + newFileName + "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("           " + Err.Description, True)
                    End If
                End If
            Else
                AddDebug(" INFO - MOVE File '" + strFileName + "' Missing or '" + newFileName + "' Already Exists", True)
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Copies to the full path newFileName. With overwrite set, it first deletes an existing target
    ''' and then copies.
    ''' </summary>
    Public Sub CopyFiletoFile(strFileName As String, newFileName As String, overwrite As Boolean)
        Dim RetriesLeft As Integer = MaxRetry
        On Error Resume Next
        If Len(strFileName) > 0 And Len(newFileName) > 0 Then
            If overwrite Then
                ' The target is deleted only when the source also exists. A missing source never
                ' removes the old target.
                If My.Computer.FileSystem.FileExists(strFileName) And My.Computer.FileSystem.FileExists(newFileName) Then
                    Do
                        Err.Clear()
                        My.Computer.FileSystem.DeleteFile(newFileName)
                        System.Threading.Thread.Sleep(200)
                        Application.DoEvents()
                        If Err.Number <> 0 Then
                            System.Threading.Thread.Sleep(2000)
                            Application.DoEvents()
                        End If
                        RetriesLeft = RetriesLeft - 1
                    Loop Until Err.Number = 0 Or RetriesLeft = 0
                End If
            End If
            ' Resets the budget because the delete loop may have used it up. The copy below then
            ' gets its own MaxRetry attempts.
            RetriesLeft = MaxRetry
            ' If the delete above failed, the target still exists and this falls through to the
            ' "Already Exists" INFO message. The copy is not attempted.
            If My.Computer.FileSystem.FileExists(strFileName) And Not My.Computer.FileSystem.FileExists(newFileName) Then
                Do
                    Err.Clear()
                    My.Computer.FileSystem.CopyFile(strFileName, newFileName)
                    System.Threading.Thread.Sleep(200)
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    RetriesLeft = RetriesLeft - 1
                Loop Until Err.Number = 0 Or RetriesLeft = 0
                If My.Computer.FileSystem.FileExists(newFileName) Then
                    AddDebug(" COPY File '" + strFileName + "' to '" + newFileName + "' - OK", True)
                Else
                    AddDebug(" COPY File '" + strFileName + "' to '" + newFileName + "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("           " + Err.Description, True)
                    End If
                End If
            Else
                ' Both tests run independently, so a missing source combined with an existing
                ' target produces two INFO lines.
                If Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" INFO - COPY File '" + strFileName + "' Missing!", True)
                End If
                If My.Computer.FileSystem.FileExists(newFileName) Then
                    AddDebug(" INFO - COPY File '" + newFileName + "' Already Exists!", True)
                    If Err.Number > 0 Then
                        AddDebug("           " + Err.Description, True)
                    End If
                End If
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Moves a file into a folder under its own name. A missing trailing backslash on the folder is
    ''' added.
    ''' </summary>
    Public Sub MoveFiletoFolder(strFileName As String, newFolderName As String)
        Dim RetriesLeft As Integer = MaxRetry
        ' This is computed before the error handler is on. A path ending in "\" gives an empty
        ' name, and the length check below then makes the call do nothing.
        Dim FileName As String = System.IO.Path.GetFileName(strFileName)
        On Error Resume Next
        If Len(strFileName) > 0 And Len(newFolderName) > 0 And Len(FileName) > 0 Then
            If Mid(newFolderName, Len(newFolderName), 1) <> "\" Then
                newFolderName += "\"
            End If
            If My.Computer.FileSystem.FileExists(strFileName) And My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                Do
                    Err.Clear()
                    ' MoveFile does not overwrite, so an existing file of the same name in the
                    ' folder makes every attempt fail. The call then logs FAILED after about
                    ' MaxRetry × 2.2 s.
                    My.Computer.FileSystem.MoveFile(strFileName, newFolderName + FileName)
                    System.Threading.Thread.Sleep(200)
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    RetriesLeft = RetriesLeft - 1
                Loop Until Err.Number = 0 Or RetriesLeft = 0
                If My.Computer.FileSystem.FileExists(newFolderName + FileName) And Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" MOVE File '" + strFileName + "' TO Folder '" + newFolderName + FileName + "' - OK", True)
                Else
                    AddDebug(" MOVE File '" + strFileName + "' TO Folder '" + newFolderName + FileName + "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("           " + Err.Description, True)
                    End If
                End If
            Else
                If Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" INFO - MOVE File to Folder '" + strFileName + "' : Can't find this File.", True)
                End If
                If Not My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                    AddDebug(" INFO - MOVE File to Folder '" + strFileName + "' : Can't find this Folder.", True)
                End If
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Copies a file into a folder under its own name. With overwrite set, an existing copy in the
    ''' folder is deleted first.
    ''' </summary>
    Public Sub CopyFiletoFolder(strFileName As String, newFolderName As String, overwrite As Boolean)
        Dim FileName As String = System.IO.Path.GetFileName(strFileName)
        Dim RetriesLeft As Integer = MaxRetry
        On Error Resume Next
        If Len(strFileName) > 0 And Len(newFolderName) > 0 And Len(FileName) > 0 Then
            If Mid(newFolderName, Len(newFolderName), 1) <> "\" Then
                newFolderName += "\"
            End If
            If overwrite Then
                ' The folder path already ends in "\" here, so newFolderName + FileName is the
                ' full target path.
                If My.Computer.FileSystem.FileExists(strFileName) And My.Computer.FileSystem.FileExists(newFolderName + FileName) Then
                    Do
                        Err.Clear()
                        My.Computer.FileSystem.DeleteFile(newFolderName + FileName)
                        System.Threading.Thread.Sleep(200)
                        Application.DoEvents()
                        If Err.Number <> 0 Then
                            System.Threading.Thread.Sleep(2000)
                            Application.DoEvents()
                        End If
                        RetriesLeft = RetriesLeft - 1
                    Loop Until Err.Number = 0 Or RetriesLeft = 0
                    If Err.Number > 0 Then
                        AddDebug("           " + Err.Description, True)
                    End If
                End If
            End If
            ' Clears any error left by the delete loop so that the Err test after the copy
            ' reflects only the copy.
            Err.Clear()
            RetriesLeft = MaxRetry
            If My.Computer.FileSystem.FileExists(strFileName) And My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                Do
                    Err.Clear()
                    My.Computer.FileSystem.CopyFile(strFileName, newFolderName + FileName)
                    System.Threading.Thread.Sleep(200)
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    RetriesLeft = RetriesLeft - 1
                Loop Until Err.Number = 0 Or RetriesLeft = 0
                ' Both the target's existence and a clean Err are required for OK. If a failed
                ' delete left an old copy in place, CopyFile raises and the call logs FAILED.
                If My.Computer.FileSystem.FileExists(newFolderName + FileName) And Err.Number = 0 Then
                    AddDebug(" COPY File '" + UPdateValues(strFileName) + "' to Folder '" + newFolderName + "' - OK", True)
                Else
                    AddDebug(" COPY File '" + UPdateValues(strFileName) + "' to Folder '" + newFolderName + "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("           " + Err.Description, True)
                    End If
                End If
            Else
                If Not My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                    AddDebug(" INFO - COPY File To Folder '" + newFolderName + "' : Can't find this Folder.", True)
                End If
                If Not My.Computer.FileSystem.FileExists(strFileName) Then
                    AddDebug(" INFO - COPY File to Folder '" + strFileName + "' : Can't find this File.", True)
                End If
            End If
        End If
        On Error GoTo 0
    End Sub


End Class
