Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Returns a hash for the asset folder of aDirname under CheckFolder, or "" when the folder or
	''' its DataSmith file is not found. It also sets dsmithFile, files and filecount, which are not
	''' declared here, so they keep this call's values after it returns.
	''' </summary>
	Public Function CheckForAssets(aDirname As Object) As String
		CheckForAssets = ""
		' The DataSmith file name drops "_Assets" and adds DataSmithFileExtension, so
		' "Job1_Assets" looks for "Job1" plus that extension.
		dsmithFile = Replace(aDirname, "_Assets", "") & DataSmithFileExtension
		Dim hashValue As String = ""
		Dim subFolder As String = ""
		Dim nestedFolder As String = ""
		Dim assetFolder As String = ""
		' Clearing first means the Err.Number checks below only see errors raised inside this
		' call.
		Err.Clear()
		' Errors do not throw here; the Err.Number checks below stand in for exception handling.
		On Error Resume Next
		' These paths join the UPdateValues(CheckFolder) result and aDirname with no separator
		' between them, so the separator has to come from that result.
		If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + aDirname) Then
			If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + aDirname + "\" + aDirname) Then
				' With no nested folder of the same name, assetFolder stays "", and the probes and
				' listing below work one level higher.
				assetFolder = aDirname + "\"
				subFolder = assetFolder
			End If
			' The deeper nesting check runs last, so the deepest existing aDirname level wins.
			If My.Computer.FileSystem.DirectoryExists(UPdateValues(CheckFolder) + aDirname + "\" + aDirname + "\" + aDirname) Then
				assetFolder = aDirname + "\" + aDirname + "\"
				nestedFolder = assetFolder
			End If
			' With no nesting, assetFolder, subFolder and nestedFolder are all "", so all four
			' probes test the same path directly under CheckFolder.
			If My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + assetFolder + dsmithFile) Or My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + subFolder + dsmithFile) Or My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + nestedFolder + dsmithFile) Or My.Computer.FileSystem.FileExists(UPdateValues(CheckFolder) + dsmithFile) Then
				' Files are listed under aDirname plus assetFolder, one level below the paths
				' probed above.
				files = Directory.GetFiles(UPdateValues(CheckFolder) + aDirname + "\" + assetFolder, "*" & DataSmithAssetFileExtension)
				filecount = files.length
				' The hash is only made when the asset count exceeds MaxFileCount and no error has
				' occurred, otherwise an empty string is returned.
				If filecount > MaxFileCount And Err.Number = 0 Then
					' CreateDirectoryMd5 is given the same folder whose asset files were just
					' counted.
					hashValue = CreateDirectoryMd5(UPdateValues(CheckFolder) + aDirname + "\" + assetFolder)
					AddDebug(" INFO - '" + UPdateValues(CheckFolder) + aDirname + "\" + assetFolder + "' HashValue = '" + hashValue + "'", True)
				End If
				' An error from the listing also blocks the hash, because the check above tests
				' Err.Number before hashing.
				If Err.Number <> 0 Then
					AddDebug(" INFO - " & Err.Number & " Error : " & Err.Description, True)
				End If
			End If
		End If
		On Error GoTo 0
		CheckForAssets = hashValue
	End Function

	''' <summary>
	''' Checks whether the current Windows identity is in the built-in Administrators role, and any
	''' exception counts as not an administrator. Under UAC, a process that is not elevated gets
	''' False even for an administrator account.
	''' </summary>
	Public Function AdminUser() As Boolean
		Dim isAdmin As Boolean
		Try
			Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
			Dim principal As New WindowsPrincipal(identity)
			isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator)
		Catch ex As UnauthorizedAccessException
			isAdmin = False
		Catch ex As Exception
			isAdmin = False
		End Try
		Return isAdmin
	End Function

	''' <summary>
	''' Averages arr(1) to arr(count) while skipping zero samples, so arr needs at least count + 1
	''' elements. A count of 0 or less skips the loop and reaches the guard below.
	''' </summary>
	Public Function CalcAverage(arr() As Long, count As Integer) As Integer
		' Counts above 5000 collapse to 1, so only arr(1) is averaged.
		If count > 5000 Then count = 1
		Dim total As Integer = 0
		Dim index As Integer = 0
		Dim zeroCount As Integer = 0
		' The array is read from index 1; index 0 is ignored.
		For index = 1 To count
			' Zero entries are left out of both sum and divisor: {10,0,20,0} with count 4 gives
			' 30/2 = 15.
			If arr(index) <> 0 Then
				' total is an Integer, so a running sum beyond the Integer range makes CInt throw
				' OverflowException.
				total = CInt(total + arr(index))
			Else
				zeroCount += 1
			End If
		Next
		' With every sample zero, as in {0,0} with count 2, the divisor is 2 - 2 = 0, and 0 is
		' returned instead of dividing by zero.
		If count - zeroCount = 0 Then Return 0
		' CInt rounds half to even: {3,2} gives 2.5, which becomes 2.
		Return CInt(total / (count - zeroCount))
	End Function

	''' <summary>
	''' Runs the KillSCRIPT script on each process named KillProcess that has run longer than
	''' MaxProcessTime seconds. Nothing happens unless KillSCRIPT and KillProcess are set and
	''' MaxProcessTime is positive.
	''' </summary>
	Public Sub KillProcesses()
		On Error Resume Next
		Dim processId As String = ""
		If Len(KillSCRIPT) > 0 Then
			If Len(KillProcess) > 0 And MaxProcessTime > 0 Then
				For Each proc As Process In Process.GetProcesses()
					' The names are compared in lower case, so "Render" matches "render".
					' ProcessName has no ".exe" extension, so the setting must not include one.
					If LCase(proc.ProcessName) = LCase(KillProcess) Then
						' PrevKillFailed latches: after one kill leaves its process running, this
						' method never clears it, so no further kill runs here until other code
						' resets it.
						If GetSeconds(proc.StartTime) > MaxProcessTime And Not PrevKillFailed Then
							' The process id is the whole argument string handed to the kill
							' script.
							processId = CStr(proc.Id)
							AddDebug("KILLING Process " & proc.ProcessName & " " & processId & " Forced (" & MaxProcessTime & ") Secs", True)
							RunFileResult(UPdateValues(KillSCRIPT), processId, True)
							Application.DoEvents()
							' Exit is judged right after the kill script call and one DoEvents,
							' with no further wait.
							If Not proc.HasExited Then
								PrevKillFailed = True
							Else
								PrevKillFailed = False
							End If
						End If
					End If
				Next
			End If
		End If
		Application.DoEvents()
		On Error GoTo 0
	End Sub

	''' <summary>
	''' During CleanHour, removes old OutJobFolder subfolders, every FailedFolder subfolder and old
	''' top-level .log files in SavedFolder, each part switched on by its own settings. Only the
	''' first call within that hour does this work.
	''' </summary>
	Public Sub CleanFiles()
		Dim created As DateTime = Now
		Dim today As DateTime = Now
		Dim removedFolders As Integer = 0
		Dim removedFiles As Integer = 0
		' The hour is on a 0-23 clock, so CleanHour 0 covers 00:00 to 00:59 and a value above 23
		' never matches.
		Dim currentHour As Integer = today.Hour
		Dim amPm As String = "AM"
		' CleanHour is compared on a 0-23 clock, so hour 12 is logged as AM and 13 as PM.
		If currentHour > 12 Then amPm = "PM"
		' CleanLastRun makes cleanup run once, on the first call within CleanHour; leaving that
		' hour re-arms it for the next day.
		If currentHour = CleanHour Then
			If Not CleanLastRun Then
				AddDebug("Removing OLD Log Files and Folders. " & CleanHour & " " & amPm, True)
				' A CleanDays of 0 turns off removal by age rather than removing every folder.
				If CleanCompletedFolders And CleanDays > 0 And Len(UPdateValues(OutJobFolder)) > 0 Then
					removedFolders = 0
					If My.Computer.FileSystem.DirectoryExists(UPdateValues(OutJobFolder)) Then
						For Each folder As String In My.Computer.FileSystem.GetDirectories(UPdateValues(OutJobFolder))
							' Age is measured from the creation time, so later writes to a folder
							' do not make it younger.
							created = Directory.GetCreationTime(folder)
							' DateDiff "d" counts midnights crossed, so with CleanDays 7 a folder
							' created eight calendar days earlier is removed, whatever its hour.
							If DateDiff("d", created, today) > CleanDays Then
								DeleteDirectory(folder)
								removedFolders += 1
							End If
						Next
						If removedFolders > 0 Then AddDebug(" REMOVE OLD FOLDERS - Removed " + CStr(removedFolders) + " Old Folders in '" + UPdateValues(OutJobFolder) + "'", True)
					End If
				End If
				If CleanFailed And Len(UPdateValues(FailedFolder)) > 0 Then
					If My.Computer.FileSystem.DirectoryExists(UPdateValues(FailedFolder)) Then
						removedFolders = 0
						' Every subfolder of FailedFolder is removed, regardless of age.
						For Each folder As String In My.Computer.FileSystem.GetDirectories(UPdateValues(FailedFolder))
							DeleteDirectory(folder)
							removedFolders += 1
						Next
						If removedFolders > 0 Then AddDebug(" REMOVE FAILED - Removed " + CStr(removedFolders) + " Folders in '" + UPdateValues(FailedFolder) + "'", True)
					End If
				End If
				If CleanLogFiles And CleanDays > 0 Then
					If Len(UPdateValues(SavedFolder)) > 0 And My.Computer.FileSystem.DirectoryExists(UPdateValues(SavedFolder)) Then
						' Only .log files directly in SavedFolder are checked, and subfolders are
						' not searched.
						For Each logFile As String In My.Computer.FileSystem.GetFiles(UPdateValues(SavedFolder), FileIO.SearchOption.SearchTopLevelOnly, "*.log")
							created = File.GetCreationTime(logFile)
							If DateDiff("d", created, today) > CleanDays Then
								DeleteFile(logFile)
								removedFiles += 1
							End If
						Next
						If removedFiles > 0 Then AddDebug(" REMOVE OLD FILES - Removed " + CStr(removedFiles) + " Old Files in '" + UPdateValues(SavedFolder) + "'", True)
					End If
				End If
				' This is set even when the settings skipped every cleanup branch, so the hour
				' counts as done either way.
				CleanLastRun = True
			End If
		Else
			CleanLastRun = False
		End If
		Application.DoEvents()
	End Sub

	''' <summary>
	''' Builds one banner line between star borders, padded to the width of LineStars.
	''' </summary>
	Public Function LineStarsText(strText As String) As Object
		Dim line As String = "* " & strText
		' Pads to Len(LineStars): with length 20 and "abc", "* abc" gets 13 spaces plus " *". A
		' negative count makes Space throw ArgumentException.
		Return line & Space(Len(LineStars) - 2 - Len(line)) & " *"
	End Function

	''' <summary>
	''' For each LogFileTime entry whose file exists, reads the file, takes its start and stop times
	''' with that entry's patterns, and logs the minutes between them through calcLogFile. It always
	''' returns Nothing.
	''' </summary>
	Public Function CheckLogFiles() As Object
		Dim index As Integer = 0
		Dim content As String
		' These are set once, before the loop. An entry whose pattern finds no match therefore
		' keeps the time found for an earlier entry, or the starting Now.
		Dim startTime As DateTime = Now
		Dim stopTime As DateTime = Now
		Dim found As String
		Dim pattern As Regex = Nothing
		If LogFileTimeCount > 0 Then
			For index = 1 To LogFileTimeCount
				If My.Computer.FileSystem.FileExists(LogFileTime(index)) Then
					content = ReadFile(LogFileTime(index))
					' LogFileTimeStart and LogFileTimeStop are patterns; their first matches in the
					' log are its start and stop times.
					If Len(LogFileTimeStart(index)) > 0 Then
						pattern = New Regex(LogFileTimeStart(index))
						found = pattern.Match(content).ToString()
						If Len(found) > 0 Then
							' CDate parses with the current culture, and matched text that is not
							' a date throws InvalidCastException, which nothing here catches.
							startTime = CDate(found)
						End If
					End If
					If Len(LogFileTimeStop(index)) > 0 Then
						pattern = New Regex(LogFileTimeStop(index))
						found = pattern.Match(content).ToString()
						If Len(found) > 0 Then
							stopTime = CDate(found)
						End If
					End If
					' DateDiff "n" counts minute boundaries crossed, so 10:00:59 to 10:01:00 gives
					' 1. A stop time before the start time gives a negative result.
					calcLogFile = DateDiff("n", startTime, stopTime)
					AddDebug(" Log File Time '" & LogFileTime(index) & "' : " & calcLogFile & " Mins.", True)
				End If
			Next
		End If
		Return Nothing
	End Function

	'Form 覆寫 Dispose 以清除元件清單。
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			' components holds the timers and the tooltip created in InitializeComponent, so
			' disposing it stops and releases them with the form.
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'注意: 以下為 Windows Form 設計工具所需的程序
	'可以使用 Windows Form 設計工具進行修改。
	'請不要使用程式碼編輯器進行修改。
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.Label1 = New System.Windows.Forms.Label()
		Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
		Me.Button1 = New System.Windows.Forms.Button()
		Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
		Me.labelGPU1 = New System.Windows.Forms.Label()
		Me.LabelGPU2 = New System.Windows.Forms.Label()
		Me.LabelGPU3 = New System.Windows.Forms.Label()
		Me.LabelGPU4 = New System.Windows.Forms.Label()
		Me.Timer4 = New System.Windows.Forms.Timer(Me.components)
		Me.LabelCPU = New System.Windows.Forms.Label()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.SuspendLayout()
		'
		'Timer1
		'
		Me.Timer1.Interval = 5000
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Cursor = System.Windows.Forms.Cursors.SizeAll
		Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.Color.White
		Me.Label1.Location = New System.Drawing.Point(4, 7)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(62, 16)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Initalizing"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.Label1.UseMnemonic = False
		'
		'Timer2
		'
		Me.Timer2.Interval = 36000
		'
		'Button1
		'
		Me.Button1.BackColor = System.Drawing.Color.DodgerBlue
		Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
		Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
		Me.Button1.FlatAppearance.BorderSize = 0
		Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.Button1.ForeColor = System.Drawing.Color.MediumBlue
		Me.Button1.Image = My.Resources.Resources.Close_red_16x
		Me.Button1.Location = New System.Drawing.Point(541, 5)
		Me.Button1.Name = "Button1"
		Me.Button1.Size = New System.Drawing.Size(24, 24)
		Me.Button1.TabIndex = 1
		Me.Button1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		Me.Button1.UseMnemonic = False
		Me.Button1.UseVisualStyleBackColor = False
		'
		'Timer3
		'
		Me.Timer3.Interval = 1000
		'
		'labelGPU1
		'
		Me.labelGPU1.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.labelGPU1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.labelGPU1.ForeColor = System.Drawing.Color.Black
		Me.labelGPU1.Location = New System.Drawing.Point(507, 9)
		Me.labelGPU1.MaximumSize = New System.Drawing.Size(30, 14)
		Me.labelGPU1.MinimumSize = New System.Drawing.Size(30, 14)
		Me.labelGPU1.Name = "labelGPU1"
		Me.labelGPU1.Size = New System.Drawing.Size(30, 14)
		Me.labelGPU1.TabIndex = 2
		Me.labelGPU1.Text = "100%"
		Me.labelGPU1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.labelGPU1.Visible = False
		'
		'LabelGPU2
		'
		Me.LabelGPU2.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.LabelGPU2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LabelGPU2.ForeColor = System.Drawing.Color.Black
		Me.LabelGPU2.Location = New System.Drawing.Point(473, 9)
		Me.LabelGPU2.MaximumSize = New System.Drawing.Size(30, 14)
		Me.LabelGPU2.MinimumSize = New System.Drawing.Size(30, 14)
		Me.LabelGPU2.Name = "LabelGPU2"
		Me.LabelGPU2.Size = New System.Drawing.Size(30, 14)
		Me.LabelGPU2.TabIndex = 3
		Me.LabelGPU2.Text = "100%"
		Me.LabelGPU2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.LabelGPU2.Visible = False
		'
		'LabelGPU3
		'
		Me.LabelGPU3.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.LabelGPU3.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LabelGPU3.ForeColor = System.Drawing.Color.Black
		Me.LabelGPU3.Location = New System.Drawing.Point(439, 9)
		Me.LabelGPU3.MaximumSize = New System.Drawing.Size(30, 14)
		Me.LabelGPU3.MinimumSize = New System.Drawing.Size(30, 14)
		Me.LabelGPU3.Name = "LabelGPU3"
		Me.LabelGPU3.Size = New System.Drawing.Size(30, 14)
		Me.LabelGPU3.TabIndex = 4
		Me.LabelGPU3.Text = "100%"
		Me.LabelGPU3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.LabelGPU3.Visible = False
		'
		'LabelGPU4
		'
		Me.LabelGPU4.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.LabelGPU4.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LabelGPU4.ForeColor = System.Drawing.Color.Black
		Me.LabelGPU4.Location = New System.Drawing.Point(405, 9)
		Me.LabelGPU4.MaximumSize = New System.Drawing.Size(30, 14)
		Me.LabelGPU4.MinimumSize = New System.Drawing.Size(30, 14)
		Me.LabelGPU4.Name = "LabelGPU4"
		Me.LabelGPU4.Size = New System.Drawing.Size(30, 14)
		Me.LabelGPU4.TabIndex = 5
		Me.LabelGPU4.Text = "100%"
		Me.LabelGPU4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.LabelGPU4.Visible = False
		'
		'Timer4
		'
		Me.Timer4.Interval = 4000
		'
		'LabelCPU
		'
		Me.LabelCPU.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.LabelCPU.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LabelCPU.ForeColor = System.Drawing.Color.White
		Me.LabelCPU.Location = New System.Drawing.Point(369, 9)
		Me.LabelCPU.MaximumSize = New System.Drawing.Size(30, 14)
		Me.LabelCPU.MinimumSize = New System.Drawing.Size(30, 14)
		Me.LabelCPU.Name = "LabelCPU"
		Me.LabelCPU.Size = New System.Drawing.Size(30, 14)
		Me.LabelCPU.TabIndex = 6
		Me.LabelCPU.Text = "100%"
		Me.LabelCPU.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'Form1
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.AutoSize = True
		Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.BackColor = System.Drawing.Color.DodgerBlue
		Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
		Me.ClientSize = New System.Drawing.Size(568, 30)
		Me.ControlBox = False
		Me.Controls.Add(Me.LabelCPU)
		Me.Controls.Add(Me.LabelGPU4)
		Me.Controls.Add(Me.LabelGPU3)
		Me.Controls.Add(Me.LabelGPU2)
		Me.Controls.Add(Me.labelGPU1)
		Me.Controls.Add(Me.Button1)
		Me.Controls.Add(Me.Label1)
		Me.Cursor = System.Windows.Forms.Cursors.SizeAll
		Me.DoubleBuffered = True
		Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "Form1"
		Me.ShowIcon = False
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

End Class
