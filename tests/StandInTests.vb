Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>Shortcuts, mail, the GPU readings and scripts run through cmd.exe and cscript, through the stand-ins in stubs/ and a served SMTP server.</summary>
Public Class StandInTests

    <Fact>
    Public Sub AGoodBuildLeavesShortcutsToTheDatasmithFilesAndThePackage()
        Using rig As New Rig()
            ' The script creates Package/package.ok. MoveSuccessCheck looks for it under
            ' Delivered, so the check passes only once the package has reached Delivered.
            Dim build = rig.Script("build.sh", "touch Package/package.ok; echo BUILD OK")
            rig.WriteIni("[scripts]", "RunScript=" & build, "[complete]", "MoveFolder=" & rig.Folder("Package"),
                         "MoveToFolder=" & rig.Folder("Delivered"), "MoveDataSmithToFolder=" & rig.Folder("Datasmith"),
                         "MoveSuccessCheck=" & rig.PathOf("Delivered/package.ok"))
            rig.DropFolder("Job_12345_House")
            rig.Start()
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 12345 , OK , "), 30), rig.Log)

            Assert.True(File.Exists(rig.PathOf("Datasmith/Job_12345_House_Assets/m3.udsmesh")))
            Assert.True(File.Exists(rig.PathOf("Datasmith/Job_12345_House.udatasmith")))
            ' Shortcut files here are the plain text that WshShortcut.Save writes, so their
            ' TargetPath line can be read back.
            Assert.Contains("TargetPath=" & rig.Folder("Datasmith"), rig.ReadText("Out/Job_12345_House_Assets/DATASMITH 12345.lnk"))
            Assert.Contains("TargetPath=" & rig.Folder("Delivered"), rig.ReadText("Out/Job_12345_House_Assets/INK 12345.lnk"))
        End Using
    End Sub

    <Fact>
    Public Sub LowDiskSpaceASoftErrorAndAVirusWarningEachSendAMail()
        ' Binding to port 0 lets the OS pick a free port. The port is read and then released for
        ' the SMTP server to use.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim received As New StringBuilder()
        Dim server As New Process()
        ' Python's smtpd DebuggingServer prints each message it receives, headed by a "MESSAGE
        ' FOLLOWS" banner. -u turns off output buffering, so lines arrive as soon as they are
        ' printed.
        server.StartInfo = New ProcessStartInfo("python3", "-u -m smtpd -n -c DebuggingServer 127.0.0.1:" & port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Output arrives on another thread, so appends and the mail reader below share a lock on
        ' the same builder.
        AddHandler server.OutputDataReceived, Sub(s, e)
                                                  SyncLock received
                                                      received.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
        server.Start()
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        Try
            Using rig As New Rig()
                ' The form starts only after the server accepts connections.
                Assert.True(rig.RunUntil(Function() Listening(port), 20))
                ' The build log gets the soft error text, and virus.txt lacks the VirusOK text.
                ' Together with the low disk check, each of the three should send one mail.
                Dim build = rig.Script("build.sh", "echo 'Draw agent missing' > build.log; echo '1 threat found' > virus.txt; echo BUILD OK")
                rig.WriteIni("[scripts]", "RunScript=" & build, "[errors]", "SoftError=Draw agent missing",
                             "[logs]", "BuildLogFile=" & rig.PathOf("build.log"), "[check]", "DriveSpace=/", "MinSpace=" & Long.MaxValue,
                             "[complete]", "VirusFile=" & rig.PathOf("virus.txt"), "VirusOK=No threats",
                             "[email]", "EmailServer=localhost", "EmailPort=" & port, "EmailFrom=checkfolder@localhost", "EmailTo=ops@localhost")
                rig.DropFolder("Job_12345_House")
                rig.Start()
                Dim mail = Function()
                               SyncLock received
                                   Return received.ToString()
                               End SyncLock
                           End Function
                ' More than three pieces means at least three "MESSAGE FOLLOWS" banners, one for
                ' each mail.
                Assert.True(rig.RunUntil(Function() Split(mail(), "MESSAGE FOLLOWS").Length > 3, 40), rig.Log & mail())

                Assert.Contains("Subject: WARNING - Low Disk Space", mail())
                Assert.Contains("Subject: ERROR - SoftError Detected in Unreal Server " & Environment.MachineName & " Package Build JobID 12345", mail())
                Assert.Contains("Subject: URGENT - Possible Virus Found in Unreal Package Created on " & Environment.MachineName, mail())
                Assert.Contains("ops@localhost", mail())
            End Using
        Finally
            ' The server is killed in Finally, so it ends even when an assertion fails.
            server.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a TCP connect succeeds; a refused connection raises SocketException and
    ''' gives False.
    ''' </summary>
    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub WithTheGpuToolEachGpuGetsALabelShowingItsEncoderUse()
        ' Child processes inherit these variables, and the test expects two GPUs showing encoder
        ' use of 17 and 42.
        Environment.SetEnvironmentVariable("GPU_STUB_COUNT", "2")
        Environment.SetEnvironmentVariable("GPU_STUB_ENCODER", "17 42")
        Try
            Using rig As New Rig()
                rig.WriteIni("[extra]", "nvidia=" & Path.Combine(Rig.Stubs, "nvidia-smi"))
                Dim form = rig.Start()
                Assert.Contains("Found 2 GPU's", rig.Log)
                Assert.True(form.labelGPU1.Visible And form.LabelGPU2.Visible)
                Assert.False(form.LabelGPU3.Visible)
                Assert.True(rig.RunUntil(Function() form.labelGPU1.Text = "17%" And form.LabelGPU2.Text = "42%", 10), form.labelGPU1.Text)
            End Using
        Finally
            ' The variables are cleared in Finally so later tests start without them.
            Environment.SetEnvironmentVariable("GPU_STUB_COUNT", Nothing)
            Environment.SetEnvironmentVariable("GPU_STUB_ENCODER", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ABatRunScriptRunsThroughCmdExeAndItsOutputIsChecked()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        ' The stubs folder goes first on PATH, with ":" as the Unix separator. The log must then
        ' show the .bat run through cmd.exe, with its output and OK text checked.
        Environment.SetEnvironmentVariable("PATH", Rig.Stubs & ":" & path)
        Try
            Using rig As New Rig()
                Dim build = rig.Script("build.bat", "echo built $1; echo BUILD OK")
                rig.WriteIni("[scripts]", "RunScript=" & build, "Args=%jobnumber%", "[errors]", "ErrorText=BUILD FAILED", "OKText=BUILD OK")
                rig.DropFolder("Job_12345_House")
                rig.Start()
                Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 12345 , OK , "), 30), rig.Log)

                Assert.Contains(" Run ->cmd.exe", rig.Log)
                Assert.Contains(" Out ->built 12345", rig.Log)
                Assert.Contains(" CHECK TextOK 'BUILD OK' was Found", rig.Log)
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
    End Sub

    <Fact>
    Public Sub AVbsScriptRunsThroughCscriptWithItsQuotedPathAndArguments()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Using rig As New Rig()
            ' PATH is set inside the Using block so rig.Root exists. It is restored in Finally,
            ' before the rig is disposed.
            Environment.SetEnvironmentVariable("PATH", rig.Root & ":" & path)
            Try
                ' The test's own cscript.exe prints the arguments it gets, one a line.
                rig.Script("cscript.exe", "printf '%s\n' ""$@""")
                ' The space in the file name shows whether the path is passed as one argument.
                Dim vbs = rig.PathOf("my build.vbs")
                File.WriteAllText(vbs, "")
                Using form As New Form1()
                    ' Expected arguments are //NoLogo, the whole .vbs path, then each script
                    ' argument, CRLF-joined.
                    Assert.Equal(String.Join(vbCrLf, {"//NoLogo", vbs, "12345", "House"}), form.RunFileResult(vbs, "12345 House", False))
                End Using
            Finally
                Environment.SetEnvironmentVariable("PATH", path)
            End Try
        End Using
    End Sub

End Class
