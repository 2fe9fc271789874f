' Holds the helper routines the main form uses: status messages with an animated dot suffix, CPU
' and GPU load readouts, SMTP notifications, file-size formatting, owner lookup, retrying renames,
' text-file writing and MD5 hashing. Timers drive the live parts of the UI. Timer3 animates the
' message stored by SetMessage, Timer4 refreshes the CPU and GPU labels, and Timer2 clears the
' FoundTheFile flag. The rename, shortcut and text-file helpers report their outcome through
' AddDebug rather than throwing. Their wait loops pump Application.DoEvents so the window stays
' responsive. Form fields such as Message, MessagePoints, MaxGPU and TimeOut link these routines
' to the rest of the form.
Imports System.Net.Mail
Imports System.Security.AccessControl
Imports System.Text
Imports System.Security.Principal
Imports System.Threading
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Waits roughly SecondstoPause seconds in one-second steps and pumps the message loop after
    ''' each step so the window keeps repainting. Zero or a negative value returns at once.
    ''' </summary>
    Sub slowdown(ByVal SecondstoPause As Integer)
        Dim x As Integer
        For x = 1 To SecondstoPause
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
        Next
    End Sub

    Sub CheckForErrors()

    End Sub


    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' exit 
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        Timer4.Enabled = False
        Button1.Enabled = False
        Dim strTmp As String
        strTmp = ""
        AddDebug(LineStars, True)
        AddDebug(LineStarsText("APPLICATION TERMINATED By User Request!"), True)
        AddDebug(LineStars, True)
        ' The log is archived only when the log path and save folder resolve to non-empty text,
        ' KeepLogs is set and TotalCount is positive. And does not short-circuit, so UPdateValues
        ' is evaluated for both paths every time.
        If Len(UPdateValues(LogFile)) > 0 And KeepLogs = True And Len(UPdateValues(SavedFolder)) > 0 And TotalCount > 0 Then
            ' The date-time text has its slash and colon separators stripped so it can sit in a
            ' file name, though spaces from the date format remain. The copy is named
            ' CheckFolder-<stamp>.log and appended directly to the folder value, so that value
            ' must already end with a separator.
            strTmp = Date.Now
            strTmp = Replace(strTmp, "/", "")
            strTmp = Replace(strTmp, ":", "")
            CopyFiletoFile(UPdateValues(LogFile), UPdateValues(SavedFolder) + "CheckFolder-" + strTmp + ".log", True)
            AddDebug(LineStars, True)
        End If
        ' Me.Close runs the form's closing events, and End then stops the whole process.
        Me.Close()
        End
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As System.EventArgs) Handles Timer2.Tick
        ' Each Timer2 tick resets FoundTheFile, so a true value set elsewhere lasts at most one
        ' timer interval.
        FoundTheFile = False
    End Sub

    Sub DisplayMessage(ByVal strMessage As String)
        ' show a single message no points
        Timer3.Enabled = False
        Label1.Text = strMessage
        Application.DoEvents()
    End Sub

    Sub SetMessage(ByVal strMessage As String)
        ' show a message in when the timer is active
        MessagePoints = 0
        Label1.Text = strMessage
        Message = strMessage
        Application.DoEvents()
        Timer3.Enabled = True
    End Sub

    Private Sub Timer3_Tick(sender As System.Object, e As System.EventArgs) Handles Timer3.Tick
        ' MessagePoints cycles 1, 2, 3, 4, 0. Over five ticks the label shows Message followed by
        ' one to four dots and then none.
        MessagePoints = MessagePoints + 1
        If MessagePoints = 5 Then MessagePoints = 0
        Label1.Text = Message & StrDup(MessagePoints, ".")
        Application.DoEvents()
    End Sub


    Private Sub Timer4_Tick(sender As System.Object, e As System.EventArgs) Handles Timer4.Tick
        ' GPU labels refresh only when at least one GPU is configured, while the CPU label
        ' refreshes on every tick.
        If MaxGPU > 0 Then
            ReadGPU()
        End If
        ReadCPU()
    End Sub

    Sub ReadCPU()
        ' Int drops the fraction, so a reading of 37.8 shows as 37%.
        LabelCPU.Text = Int(CPUUsage()) & "%"
        Application.DoEvents()
    End Sub

    Sub ReadGPU()
        Dim lngCount As Integer
        Dim lngTmp As Integer
        Dim strResults As String
        Dim strSearch As String
        Dim lngStart As Integer
        Dim strTmp As String

        strResults = ""
        ' The marker's padding must match the tool's output exactly. The value is read from just
        ' after this marker up to the next percent sign.
        strSearch = "Encoder                           :"
        lngStart = 0
        strTmp = ""

        If MaxGPU > 0 Then
            ' Each GPU index from 0 to MaxGPU-1 is queried separately, with the index passed
            ' through --id.
            For lngCount = 0 To MaxGPU - 1
                ' If the program at the nVIDIA path is missing, no query runs and that GPU's label
                ' keeps its previous text.
                If My.Computer.FileSystem.FileExists(nVIDIA) Then
                    strResults = RunFileResult(nVIDIA, "-q --id=" & lngCount & " -d UTILIZATION", False)
                    lngTmp = InStr(strResults, strSearch)
                    strTmp = ""
                    ' Example: output holding the marker followed by "  12 %" gives the text
                    ' between them, trimmed to "12", then "12%". If the marker or the percent sign
                    ' is missing, the label is set to an empty string.
                    If lngTmp > 0 Then
                        lngStart = InStr(lngTmp + Len(strSearch), strResults, "%")
                        If lngStart > 0 Then
                            strTmp = Trim(Mid(strResults, lngTmp + Len(strSearch), lngStart - (lngTmp + Len(strSearch)))) & "%"
                        End If
                    End If
                    ' Only indices 0 to 3 have labels, so readings for a fifth or later GPU are
                    ' fetched but not shown.
                    Select Case lngCount
                        Case 0
                            labelGPU1.Text = strTmp
                        Case 1
                            LabelGPU2.Text = strTmp
                        Case 2
                            LabelGPU3.Text = strTmp
                        Case 3
                            LabelGPU4.Text = strTmp
                    End Select
                End If
            Next
        End If

        Application.DoEvents()
    End Sub

    Private Function CPUUsage() As Single
        ' The reading comes straight from the cpuCounter field, which must be created before
        ' Timer4 starts ticking.
        Return cpuCounter.NextValue()
    End Function


    Sub SendEmail(ByVal strSubject As String, ByVal strMessage As String)
        ' An empty EmailServer makes the routine do nothing, so no mail goes out until a server is
        ' configured.
        If Len(EmailServer) > 0 Then
            Dim SmtpMail As New SmtpClient()
            Dim MyMail As New MailMessage()
            SmtpMail.UseDefaultCredentials = False
            ' Credentials are attached only when a password is present. Otherwise the client sends
            ' without any, since default credentials are turned off.
            If Len(EmailPassword) > 0 Then
                SmtpMail.Credentials = New System.Net.NetworkCredential(EmailUsername, EmailPassword)
            End If
            ' Val reads the leading number in EmailPort, and a non-numeric value gives 0.
            SmtpMail.Port = Val(EmailPort)
            SmtpMail.EnableSsl = EmailSSL
            SmtpMail.Host = EmailServer
            MyMail = New MailMessage()
            ' The sender address passes through UPdateValues, while EmailTo is used exactly as
            ' given.
            MyMail.From = New MailAddress(UPdateValues(EmailFrom))            ' Who is sending this message
            MyMail.To.Add(EmailTo)                              ' Send message to
            MyMail.Subject = strSubject                         ' Put all messages about the same topic in the same "thread"
            MyMail.IsBodyHtml = True                            ' Allows us to make the email message contain HTML code
            MyMail.Body = strMessage                            ' Place the message contents here
            ' Send failures are not caught here and reach the caller.
            SmtpMail.Send(MyMail)                               ' Try sending the email
            On Error GoTo 0
        End If
    End Sub

    Function FormatFileSize(ByVal lngFileSize As Long) As String
        Dim lngCount As Integer
        Dim strType As String
        Dim sngSize As Single

        lngCount = 0
        strType = ""
        sngSize = lngFileSize

        ' The value is divided by 1024 while its whole part is 1000 or more, so it never shows
        ' four digits of a unit. Example: 1500 bytes becomes 1.4648 after one step, rounds to 1.46
        ' and prints "1.46 KB". 1000 bytes prints "0.98 KB".
        Do While Int(sngSize) >= 1000
            lngCount = lngCount + 1
            sngSize = sngSize / 1024
        Loop
        sngSize = Math.Round(sngSize, 2)

        ' lngCount holds the number of divisions, so it picks the unit counting up from Bytes.
        Select Case lngCount
            Case 0
                strType = "Bytes"
            Case 1
                strType = "KB"
            Case 2
                strType = "MB"
            Case 3
                strType = "GB"
            Case 4
                strType = "TB"
            Case 5
                strType = "PB"
            Case 6
                strType = "EB"
            Case 7
                strType = "ZB"
            Case 8
                strType = "YB"
            Case Else
                strType = "Too big to compute :)"
        End Select

        FormatFileSize = Format(sngSize, "#,##0.00") & " " & strType

    End Function

    Function GetFileOwner(ByVal fileName As String) As String
        Dim fs As System.IO.FileInfo
        Dim fSecurity As FileSecurity
        Dim fOwner As NTAccount

        Try
            fs = New System.IO.FileInfo(fileName)
            ' Any failure returns an empty string. This covers a missing file, missing permission
            ' to read its security, and an owner SID that cannot be mapped to an account.
            fSecurity = fs.GetAccessControl()
            fOwner = fSecurity.GetOwner(GetType(NTAccount))
            GetFileOwner = fOwner.ToString()
        Catch ex As Exception
            'The file was not found, or no owner info available
            GetFileOwner = ""
        End Try
    End Function

    Function GetDirOwner(ByVal fileName As String) As String
        Dim fs As System.IO.DirectoryInfo
        Dim fSecurity As DirectorySecurity
        Dim fOwner As NTAccount

        Try
            fs = New System.IO.DirectoryInfo(fileName)
            ' Does the same lookup for a directory, with the same empty-string result on any
            ' failure.
            fSecurity = fs.GetAccessControl()
            fOwner = fSecurity.GetOwner(GetType(NTAccount))
            GetDirOwner = fOwner.ToString()
        Catch ex As Exception
            'The file was not found, or no owner info available
            GetDirOwner = ""
        End Try
    End Function

    Private Sub roundCorners(ByVal obj As Form) 'round the corners of a form
        ' The border is removed so the clipped outline shows no frame. The path traces a 4-pixel
        ' arc at each corner joined by straight edges. Assigning it as the Region leaves pixels
        ' outside it undrawn and unclickable. The region is built from the current size, so it
        ' must be applied again after a resize.
        obj.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Dim r As New System.Drawing.Drawing2D.GraphicsPath()
        r.StartFigure()
        r.AddArc(New Rectangle(0, 0, 4, 4), 180, 90)
        r.AddLine(4, 0, obj.Width - 4, 0)
        r.AddArc(New Rectangle(obj.Width - 4, 0, 4, 4), 270, 90)
        r.AddLine(obj.Width, 4, obj.Width, obj.Height - 4)
        r.AddArc(New Rectangle(obj.Width - 4, obj.Height - 4, 4, 4), 0, 90)
        r.AddLine(obj.Width - 4, obj.Height, 4, obj.Height)
        r.AddArc(New Rectangle(0, obj.Height - 4, 4, 4), 90, 90)
        r.CloseFigure()
        obj.Region = New Region(r)
    End Sub

    Function StripFromString(ByVal strstring As String, ByVal strstrip As String)
        ' strip some characters from a string
        ' apply changes,strings,variables to add to string. line end results.
        Dim strTmp As String
        Dim strTmparry() As String
        Dim lngcount As Integer
        Dim lngTotalcount As Integer

        strTmp = strstring

        ' An empty input skips the work and is returned unchanged.
        If Len(strstring) > 0 Then

            ' strstrip is a comma-separated list, and each entry is removed from the whole text in
            ' list order. Because comma is the separator, a comma itself can never be stripped.
            ' Example: "a-b_c" with "-,_" gives "abc".
            strTmparry = Split(strstrip, ",")
            lngTotalcount = UBound(strTmparry) + 1

            lngcount = 1
            Do While lngcount <= lngTotalcount
                strTmp = Replace(strTmp, strTmparry(lngcount - 1), "")
                lngcount = lngcount + 1
            Loop

        End If

        StripFromString = strTmp
    End Function

    Private Function AllDigits(txt As String) As Boolean
        ' check all variables within. return true or false.
        Dim i As Integer
        Dim ch As String
        ' The result starts true and flips on the first character outside 0 to 9. So an empty
        ' string counts as all digits, while signs, spaces and decimal points make it false.
        AllDigits = True
        For i = 1 To Len(txt)
            ch = Mid$(txt, i, 1)
            If ch < "0" Or ch > "9" Then
                AllDigits = False
                Exit Function
            End If
        Next i
    End Function

    Function CreateShortCut(ByVal TargetName As String, ByVal ShortCutPath As String, ByVal ShortCutName As String) As Boolean
        ' Shortcut creating on demand
        ' shortcutname needs to include the shortcut name.lnk
        Dim ReturnValue As Boolean
        ReturnValue = False
        If My.Computer.FileSystem.DirectoryExists(ShortCutPath) = True Then
            ' The target is checked with DirectoryExists, so only folders can be targets; a file
            ' path is logged as not found.
            If My.Computer.FileSystem.DirectoryExists(TargetName) = True Then
                Try
                    Dim osShell As Object
                    Dim osShortcut As Object
                    osShell = CreateObject("WScript.Shell")
                    ' ".lnk" is appended to ShortCutName here.
                    osShortcut = osShell.CreateShortcut(ShortCutPath & "\" & ShortCutName & ".lnk")
                    osShortcut.TargetPath = TargetName
                    osShortcut.WindowStyle = 1
                    osShortcut.Save()
                    ' The return value is true only when Save finished without an exception. The
                    ' OK log line below depends separately on the file existing afterwards.
                    ReturnValue = True
                Catch ex As Exception
                    AddDebug(" CREATE Shortcut '" & ShortCutPath & "\" & ShortCutName & ".lnk' - FAILED", True)
                End Try
                If My.Computer.FileSystem.FileExists(ShortCutPath & "\" & ShortCutName & ".lnk") = True Then
                    AddDebug(" CREATE Shortcut '" & ShortCutPath & "\" & ShortCutName & ".lnk' - OK", True)
                End If
            Else
                AddDebug(" INFO - Shortcut TargetPath '" & TargetName & "' Not Found.", True)
            End If
        Else
            AddDebug(" INFO - Shortcut ShortcutPath '" & ShortCutPath & "' Not Found.", True)
        End If
        CreateShortCut = ReturnValue
    End Function

    Function GetDirectorySize(path As String, ExcludeExtension As String, Optional recurse As Boolean = False) As Long
        path = Prune(path, Chr(34))
        Dim size As Long = 0
        Dim files As String() = IO.Directory.GetFiles(path)

        ' Files in this folder are measured in parallel, and Interlocked.Add keeps the shared
        ' total correct when several threads add at once. Extension matching includes the leading
        ' dot and is case-sensitive, so ".tmp" excludes a.tmp but not a.TMP. An empty
        ' ExcludeExtension counts every file.
        Parallel.For(0, files.Length, Sub(index As Integer)
                                          Dim fi As New IO.FileInfo(files(index))
                                          Dim size2 As Long = fi.Length
                                          If Len(ExcludeExtension) = 0 Or fi.Extension <> ExcludeExtension Then Interlocked.Add(size, size2)
                                      End Sub)
        ' With recurse on, each subfolder is sized by a recursive call, also in parallel, and the
        ' subtotal is added once at the end. An error inside a subfolder surfaces from
        ' Parallel.For as an AggregateException.
        If recurse Then
            Dim dirs As String() = IO.Directory.GetDirectories(path)
            Dim dirsize As Long = 0
            Parallel.For(0, dirs.Length, Sub(index As Integer)
                                             Dim dirsize2 = GetDirectorySize(dirs(index), ExcludeExtension, True)
                                             Interlocked.Add(dirsize, dirsize2)
                                         End Sub)
            Interlocked.Add(size, dirsize)
        End If
        Return size
    End Function

    Public Function FormatToHumanReadableFileSize(ByVal value As Object) As String
        Try
            Dim suffixes As String() = {"Bytes", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB"}
            Dim counter As Integer = 0
            Dim number As Decimal = 0D
            ' Text that does not parse leaves number at 0, giving "0 Bytes". A Nothing value, or
            ' one large enough to pass YB, throws and the catch returns an empty string.
            Decimal.TryParse(value.ToString(), number)
            ' Math.Round moves the value up a unit once it reaches about half of the next unit.
            ' Example: 1536 becomes 1.5 and prints "1.5 KB". 600 gives 0.586, rounds to 1 and
            ' prints "0.6 KB". 512 gives 0.5, which Decimal rounding takes to 0, so it stays "512
            ' Bytes".
            While Math.Round(number / 1024D) >= 1D
                number = number / 1024D
                counter += 1
            End While
            If number = 0D Then Return String.Format("{0} {1}", number, suffixes(counter))
            Return String.Format("{0:n1} {1}", number, suffixes(counter))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function TryRenameFolder(ByVal strRootDirectory As String, ByVal strFolderName As String, ByVal newFolder As String) As Boolean
        ' Rename folder with possibility of checking if worked
        Err.Clear()
        Dim ReturnValue As Boolean
        ReturnValue = False
        Dim lngTmp As Integer
        lngTmp = 0
        ' A trailing backslash is added so folder names can be appended directly.
        If Mid(strRootDirectory, Len(strRootDirectory), 1) <> "\" Then strRootDirectory = strRootDirectory & "\"
        If My.Computer.FileSystem.DirectoryExists(strRootDirectory & strFolderName) = True Then
            If My.Computer.FileSystem.DirectoryExists(strRootDirectory & newFolder) = False Then
                On Error Resume Next
                Do
                    ' newFolder is a bare name, since RenameDirectory renames in place within the
                    ' same parent. On Error Resume Next swallows errors, so the loop retries once
                    ' a second until the new folder exists or TimeOut attempts have run. Err keeps
                    ' the last failure for the log. Example: with TimeOut 5 and the folder held
                    ' open, five attempts take about five seconds before the timeout message.
                    My.Computer.FileSystem.RenameDirectory(strRootDirectory & strFolderName, newFolder)
                    Application.DoEvents()            ' Wait 1 second
                    System.Threading.Thread.Sleep(1000)
                    Application.DoEvents()            ' Wait 1 second
                    lngTmp = lngTmp + 1
                Loop Until My.Computer.FileSystem.DirectoryExists(strRootDirectory & newFolder) = True Or lngTmp >= TimeOut
                ' Reaching TimeOut still counts as success if the folder appeared on the last
                ' attempt; the inner check decides between OK and FAILED.
                If lngTmp < TimeOut Or My.Computer.FileSystem.DirectoryExists(strRootDirectory & newFolder) = True Then
                    If My.Computer.FileSystem.DirectoryExists(strRootDirectory & newFolder) = True Then
                        AddDebug(" RENAME Directory FROM '" & strRootDirectory & strFolderName & "' TO '" & strRootDirectory & newFolder & "' - OK", True)
                        ReturnValue = True
                    Else
                        AddDebug(" RENAME Directory FROM '" & strRootDirectory & strFolderName & "' TO '" & strRootDirectory & newFolder & "' - FAILED", True)
                        If Err.Number > 0 Then AddDebug("                       " & Err.Description, True)
                    End If
                Else
                    AddDebug(" RENAME Directory FROM '" & strRootDirectory & strFolderName & "' TO '" & strRootDirectory & newFolder & "' - FAILED - Timeout Occured", True)
                    If Err.Number > 0 Then AddDebug("                       " & Err.Description, True)
                End If
                On Error GoTo 0
            Else
                AddDebug(" INFO - RENAME Directory '" & strRootDirectory & newFolder & "' : The NEW Folder Already Exists.", True)
            End If
        Else
            AddDebug(" INFO - RENAME Directory '" & strRootDirectory & strFolderName & "' : The FROM Folder Does Not Exist.", True)
        End If
        TryRenameFolder = ReturnValue
    End Function

    Function TryRenameFile(ByVal existingFile As String, ByVal newFile As String) As Boolean
        ' old filename, new file name 
        Dim ReturnValue As Boolean
        ReturnValue = False
        Dim lngtmp As Integer
        lngtmp = 0
        Dim strDir As String
        strDir = ""
        On Error Resume Next
        Application.DoEvents()
        ' The new name is resolved in the existing file's folder, so newFile must be a name
        ' without a path.
        strDir = System.IO.Path.GetDirectoryName(existingFile)
        If Mid(strDir, Len(strDir), 1) <> "\" Then strDir = strDir & "\"
        If My.Computer.FileSystem.FileExists(existingFile) = True Then
            If My.Computer.FileSystem.FileExists(strDir & newFile) = False Then
                ' Uses the same retry pattern as the folder rename: one attempt per second up to
                ' TimeOut, with errors held in Err rather than thrown.
                Do
                    My.Computer.FileSystem.RenameFile(existingFile, newFile)
                    ' test file is done error checks are on to handle failures
                    Application.DoEvents()            ' Wait 1 second
                    System.Threading.Thread.Sleep(1000)
                    Application.DoEvents()            ' Wait 1 second
                    lngtmp = lngtmp + 1
                Loop Until My.Computer.FileSystem.FileExists(strDir & newFile) = True Or lngtmp >= TimeOut
                If lngtmp < TimeOut Or My.Computer.FileSystem.FileExists(strDir & newFile) = True Then
                    If My.Computer.FileSystem.FileExists(strDir & newFile) = True Then
                        AddDebug(" RENAME File FROM '" & existingFile & "' TO '" & strDir & newFile & "' - OK", True)
                    Else
                        AddDebug(" RENAME File FROM '" & existingFile & "' TO '" & strDir & newFile & "' - FAILED", True)
                        If Err.Number > 0 Then AddDebug("                  " & Err.Description, True)
                    End If
                Else
                    AddDebug(" RENAME File FROM '" & existingFile & "' TO '" & strDir & newFile & "' - FAILED - Timeout Occured", True)
                    If Err.Number > 0 Then AddDebug("                  " & Err.Description, True)
                End If
            Else
                AddDebug(" INFO - RENAME File TO '" & strDir & newFile & "' Already Exists!", True)
            End If
            ' True only when the file now goes by the new name.
            If My.Computer.FileSystem.FileExists(strDir & newFile) And Not My.Computer.FileSystem.FileExists(existingFile) Then ReturnValue = True
        Else
            AddDebug(" INFO - RENAME File FROM '" & existingFile & "' : File Does Not Exist!", True)
        End If
        On Error GoTo 0
        TryRenameFile = ReturnValue
    End Function

    Sub CreateNewTextFile(strfilename As String, strText As String)
        ' create a new text file with text in it
        If My.Computer.FileSystem.FileExists(strfilename) = True Then DeleteFile(strfilename)
        Dim objWriter As Object
        Dim lngtmp As Integer
        lngtmp = 0
        Err.Clear()
        If My.Computer.FileSystem.FileExists(strfilename) = False Then
            ' False makes the writer overwrite. The text is written in one call and the writer is
            ' closed before the existence check.
            objWriter = New System.IO.StreamWriter(strfilename, False)
            objWriter.Write(strText)
            objWriter.Close()
            System.Windows.Forms.Application.DoEvents()
            If Err.Number = 0 Then
                ' Polls every 200 ms, up to 400 times or about 80 seconds, until the file is
                ' visible, then logs OK or TIMED OUT.
                Do
                    lngtmp = lngtmp + 1
                    System.Threading.Thread.Sleep(200)
                    System.Windows.Forms.Application.DoEvents()
                Loop Until My.Computer.FileSystem.FileExists(strfilename) = True Or lngtmp > 399
                If lngtmp < 399 Then
                    AddDebug(" CREATE File '" & strfilename & "' - OK", True)
                Else
                    AddDebug(" CREATE File '" & strfilename & "' - FAILED - TIMED OUT", True)
                End If
            End If
        End If
        On Error GoTo 0
    End Sub

    Sub AppendToTextFile(strfilename As String, strText As String)
        ' add text to a file
        Dim objWriter As Object
        On Error Resume Next
        ' Text is appended only to an existing file; a missing file is logged, not created. Errors
        ' while writing are swallowed and logged as FAILED.
        If My.Computer.FileSystem.FileExists(strfilename) = True Then
            ' We create a new Streamwriter instance and pass it as parameters
            ' to the name which stores the output in UTF-8 format
            ' to the True which says append to the file
            objWriter = New System.IO.StreamWriter(strfilename, True)
            objWriter.Write(strText)
            objWriter.Close()
            System.Windows.Forms.Application.DoEvents()
            If Err.Number <> 0 Then
                AddDebug(" APPEND Text to File '" & strfilename & "' - FAILED", True)
            End If
        Else
            AddDebug(" APPEND Text to File '" & strfilename & "' - FAILED - Can't Find File", True)
        End If
        On Error GoTo 0
    End Sub

    Public Shared Function CreateDirectoryMd5(srcPath As String) As String
        ' Paths are sorted so the tree feeds the hash in a fixed order. Each file adds its full
        ' path bytes and then its contents, so the same tree at another location, or a renamed
        ' file, gives a different hash. An empty folder yields the hash of no input.
        Dim files As String() = IO.Directory.GetFiles(srcPath, "*", IO.SearchOption.AllDirectories)
        Dim orderedFiles As String() = files.OrderBy(Function(p) p).ToArray()

        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            For Each filePath In orderedFiles
                ' hash path
                Dim pathBytes As Byte() = Encoding.UTF8.GetBytes(filePath)
                md5.TransformBlock(pathBytes, 0, pathBytes.Length, pathBytes, 0)

                ' hash contents
                Dim contentBytes As Byte() = IO.File.ReadAllBytes(filePath)
                md5.TransformBlock(contentBytes, 0, contentBytes.Length, contentBytes, 0)
            Next

            ' The empty final block closes the hash so md5.Hash can be read. The result is
            ' lowercase hex with no dashes.
            md5.TransformFinalBlock(New Byte() {}, 0, 0)
            CreateDirectoryMd5 = BitConverter.ToString(md5.Hash).Replace("-", "").ToLower()
        End Using
    End Function

    Function GetMD5Hash(ByVal strfilename As String) As String
        ' Delegates to CreateMD5Sum, so both give the same result for a file.
        GetMD5Hash = CreateMD5Sum(strfilename)
    End Function

    Function CreateMD5Sum(ByVal filename As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Using fs As IO.FileStream = IO.File.OpenRead(filename)
                ' The file is streamed through the hash instead of being loaded whole. The hex is
                ' uppercase with dashes removed, unlike the lowercase directory hash.
                CreateMD5Sum = BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", String.Empty)
            End Using
        End Using
    End Function

End Class
