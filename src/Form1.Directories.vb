' Wraps the My.Computer.FileSystem directory operations (create, delete, rename, move and copy) so
' that each checks its preconditions, retries when the call fails and reports the result through
' AddDebug. Every method follows the same pattern. It skips empty names, checks which folders
' exist, and repeats the call under On Error Resume Next until Err is clear or the MaxRetry budget
' runs out. It then checks the disk to decide whether to log OK, FAILED or INFO. MoveDirectory
' also writes its duration to the shared LastMoveCalcTime field.
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Compression.ZipFile
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.Devices


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Directory"
    'Directory functions are working
    ' - Copy
    ' - Move
    ' - Rename
    ' - Delete
    ' - Create
    Sub CreateDirectory(ByVal strFolderName As String)
        ' The budget counts attempts. With MaxRetry = 3, a call that keeps failing is tried three
        ' times, and each failure costs 200 ms plus 2000 ms, so about 6.6 seconds pass before
        ' giving up.
        Dim intRetry As Integer = MaxRetry
        ' Errors from the FileSystem call set Err instead of throwing, which is what lets the loop
        ' test Err.Number; On Error GoTo 0 at the end turns this off again.
        On Error Resume Next
        ' An empty name does nothing and logs nothing.
        If Len(strFolderName) > 0 Then
            If Not My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                Do
                    ' Clearing first makes Err.Number describe only the current attempt.
                    Err.Clear()
                    My.Computer.FileSystem.CreateDirectory(strFolderName)
                    System.Threading.Thread.Sleep(200)
                    ' DoEvents keeps the form responsive while this thread sleeps between
                    ' attempts.
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    intRetry = intRetry - 1
                Loop Until Err.Number = 0 Or intRetry = 0
                ' Success is judged by the folder's presence on disk rather than by Err, so the
                ' log reflects the real end state.
                If My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                    AddDebug(" CREATE Directory '" & strFolderName & "' - OK", True)
                Else
                    AddDebug(" CREATE Directory '" & strFolderName & "' - FAILED : Check Diskspace, FilePermissions, DirectoryName", True)
                    ' Err still holds the last attempt's error at this point, which supplies the
                    ' detail line.
                    If Err.Number > 0 Then
                        AddDebug("                  " & Err.Description, True)
                    End If
                End If
            Else
                ' An existing folder is reported as INFO, not as a failure, and nothing is
                ' changed.
                AddDebug(" INFO - CREATE Directory '" & strFolderName & "' : Could not Create as it already existed.", True)
            End If
        End If
        On Error GoTo 0
    End Sub

    Sub DeleteDirectory(ByVal strFolderName As String)
        Dim intRetry As Integer = MaxRetry
        On Error Resume Next
        If Len(strFolderName) > 0 Then
            If My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                Do
                    Err.Clear()
                    ' DeleteAllContents lets the call remove a folder that still holds files or
                    ' subfolders.
                    My.Computer.FileSystem.DeleteDirectory(strFolderName, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    intRetry = intRetry - 1
                Loop Until Err.Number = 0 Or intRetry = 0
                ' Deletion counts as done only once the folder is gone.
                If Not My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                    AddDebug(" DELETE Directory '" & strFolderName & "' - OK", True)
                Else
                    AddDebug(" DELETE Directory '" & strFolderName & "' - FAILED : Check Folder Permissions or Long Path+File Names.", True)
                    If Err.Number > 0 Then
                        AddDebug("                  " & Err.Description, True)
                    End If
                End If
            Else
                AddDebug(" INFO - DELETE Directory '" & strFolderName & "' : Could Not Delete As It Does Not Exist.", True)
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' newFolderName is a bare name, not a path, so the folder keeps its parent and only its last
    ''' segment changes.
    ''' </summary>
    Sub RenameDirectory(ByVal strFolderName As String, newFolderName As String)
        Dim intRetry As Integer = MaxRetry
        Dim FolderPath As String

        On Error Resume Next
        If Len(strFolderName) > 0 And Len(newFolderName) > 0 Then
            ' The parent path is built only for the existence checks. For "C:\Data\Old" and "New",
            ' the parent "C:\Data" becomes "C:\Data\", and the target checked is "C:\Data\New".
            FolderPath = My.Computer.FileSystem.GetParentPath(strFolderName)
            If Mid(FolderPath, Len(FolderPath), 1) <> "\" Then
                FolderPath = FolderPath & "\"
            End If
            ' The rename is attempted only when the source exists and the new name is free in the
            ' same parent; otherwise the INFO lines below say which condition failed, possibly
            ' both.
            If My.Computer.FileSystem.DirectoryExists(strFolderName) And Not My.Computer.FileSystem.DirectoryExists(FolderPath & newFolderName) Then
                Do
                    Err.Clear()
                    My.Computer.FileSystem.RenameDirectory(strFolderName, newFolderName)
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    intRetry = intRetry - 1
                Loop Until Err.Number = 0 Or intRetry = 0
                ' Both sides must agree: the old name gone and the new one present.
                If Not My.Computer.FileSystem.DirectoryExists(strFolderName) And My.Computer.FileSystem.DirectoryExists(FolderPath & newFolderName) Then
                    AddDebug(" RENAME Directory '" & strFolderName & "' TO '" & FolderPath & newFolderName & "' - OK", True)
                Else
                    AddDebug(" RENAME Directory '" & strFolderName & "' TO '" & FolderPath & newFolderName & "' - FAILED : Check Folder Permissions or Long Path+File Names", True)
                    If Err.Number > 0 Then
                        AddDebug("                  " & Err.Description, True)
                    End If
                End If
            Else
                If Not My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                    AddDebug(" INFO - RENAME Directory '" & strFolderName & "' : FROM Folder Does Not Exist.", True)
                End If
                If My.Computer.FileSystem.DirectoryExists(FolderPath & newFolderName) Then
                    AddDebug(" INFO - RENAME Directory '" & FolderPath & newFolderName & "' : TO Folder Already exists.", True)
                End If
            End If
        End If
        On Error GoTo 0
    End Sub

    Sub MoveDirectory(ByVal strFolderName As String, newFolderName As String)
        Dim intRetry As Integer = MaxRetry
        Dim start As Date
        Dim finish As Date

        On Error Resume Next
        ' Resetting here means LastMoveCalcTime stays 0 for empty names, a missing source or a
        ' failed move.
        LastMoveCalcTime = 0
        If Len(strFolderName) > 0 And Len(newFolderName) > 0 Then
            ' A trailing backslash is trimmed from both paths, so "D:\Archive\" becomes
            ' "D:\Archive" before the existence checks and log lines use it.
            If Mid(newFolderName, Len(newFolderName), 1) = "\" Then
                newFolderName = Mid(newFolderName, 1, Len(newFolderName) - 1)
            End If
            If Mid(strFolderName, Len(strFolderName), 1) = "\" Then
                strFolderName = Mid(strFolderName, 1, Len(strFolderName) - 1)
            End If
            ' Unlike CopyDirectory, this method does not check whether the destination already
            ' exists before trying the move.
            If My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                ' The timing spans every attempt, including the 200 ms and 2000 ms pauses between
                ' retries.
                start = DateTime.Now
                Do
                    Err.Clear()
                    My.Computer.FileSystem.MoveDirectory(strFolderName, newFolderName)
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    intRetry = intRetry - 1
                Loop Until Err.Number = 0 Or intRetry = 0
                finish = DateTime.Now
                If My.Computer.FileSystem.DirectoryExists(newFolderName) And Not My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                    AddDebug(" MOVE Directory '" & strFolderName & "' TO '" & newFolderName & "' - OK", True)
                    ' The duration is stored in minutes, as DateDiff computes them for the "n"
                    ' interval, and only after a verified success.
                    LastMoveCalcTime = DateDiff("n", start, finish)
                Else
                    AddDebug(" MOVE Directory '" & strFolderName & "' TO '" & newFolderName & "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("                     " & Err.Description, True)
                    End If
                End If
                ' These checks run after the outcome line, so a failed move can log FAILED plus
                ' one or two INFO lines naming which side is wrong; on success neither condition
                ' holds.
                If My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                    AddDebug(" INFO - MOVE Directory '" & strFolderName & " - FAILED : The OLD folder Still Exists.", True)
                    If Err.Number > 0 Then
                        AddDebug("                     " & Err.Description, True)
                    End If
                End If
                If Not My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                    AddDebug(" INFO - MOVE Directory '" & newFolderName & "' - FAILED : The NEW folder Does Not Exist.", True)
                    If Err.Number > 0 Then
                        AddDebug("                     " & Err.Description, True)
                    End If
                End If
            Else
                AddDebug(" INFO - MOVE Directory '" & strFolderName & "' : The FROM Folder Does Not Exist.", True)
            End If
        End If
        On Error GoTo 0
    End Sub

    Sub CopyDirectory(ByVal strFolderName As String, newFolderName As String)
        Dim intRetry As Integer = MaxRetry
        On Error Resume Next
        If Len(strFolderName) > 0 And Len(newFolderName) > 0 Then
            ' The same trailing-backslash trimming as in MoveDirectory keeps the existence checks
            ' and messages consistent.
            If Mid(newFolderName, Len(newFolderName), 1) = "\" Then
                newFolderName = Mid(newFolderName, 1, Len(newFolderName) - 1)
            End If
            If Mid(strFolderName, Len(strFolderName), 1) = "\" Then
                strFolderName = Mid(strFolderName, 1, Len(strFolderName) - 1)
            End If
            ' The destination must not exist beforehand, so the copy is only started into a fresh
            ' folder.
            If My.Computer.FileSystem.DirectoryExists(strFolderName) And Not My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                Do
                    Err.Clear()
                    My.Computer.FileSystem.CopyDirectory(strFolderName, newFolderName)
                    System.Threading.Thread.Sleep(200)
                    Application.DoEvents()
                    If Err.Number <> 0 Then
                        System.Threading.Thread.Sleep(2000)
                        Application.DoEvents()
                    End If
                    intRetry = intRetry - 1
                Loop Until Err.Number = 0 Or intRetry = 0
                ' Success is judged only by the destination existing, not by comparing its
                ' contents with the source.
                If My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                    AddDebug(" COPY Directory '" & strFolderName & "' to '" & newFolderName & "' - OK", True)
                Else
                    AddDebug(" COPY Directory '" & strFolderName & "' to '" & newFolderName & "' - FAILED", True)
                    If Err.Number > 0 Then
                        AddDebug("                " & Err.Description, True)
                    End If
                End If
            Else
                ' Both INFO checks can fire together when the source is missing and the
                ' destination already exists.
                If Not My.Computer.FileSystem.DirectoryExists(strFolderName) Then
                    AddDebug(" INFO - COPY Directory '" & strFolderName & "' : This FROM Folder Does Not Exist.", True)
                End If
                If My.Computer.FileSystem.DirectoryExists(newFolderName) Then
                    AddDebug(" INFO - COPY Directory '" & newFolderName & "' : This TO Folder Already Exists.", True)
                End If
            End If
        End If
        On Error GoTo 0
    End Sub
#End Region

End Class
