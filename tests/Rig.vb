''' <summary>
''' One test's folders, its CheckFolder.ini (written where Form1_Load reads it) and its Form1,
''' created and shown as the program's start shows it.
''' </summary>
Friend Class Rig
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "cf-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    Public ReadOnly IniFile As String = Path.Combine(CheckFolder.My.MyProject.Application.Info.DirectoryPath, "CheckFolder.ini")
    Public Form As Form1

    Public Sub New()
        For Each name In {"Check", "Build", "Import", "Package", "Out", "Failed", "Logs"}
            Directory.CreateDirectory(Path.Combine(Root, name))
        Next
        File.WriteAllText(Path.Combine(Root, "Daily.log"), "")
    End Sub

    ''' <summary>A folder as the INI names it: a full path ending in "\".</summary>
    Public Function Folder(name As String) As String
        Return Root & "/" & name & "\"
    End Function

    Public Function PathOf(name As String) As String
        Return Path.Combine(Root, name.Replace("\", "/"))
    End Function

    Public ReadOnly Property Log As String
        Get
            Return ReadText("CheckFolder.log")
        End Get
    End Property

    Public Function ReadText(name As String) As String
        Return If(File.Exists(PathOf(name)), File.ReadAllText(PathOf(name)), "")
    End Function

    ''' <summary>Writes the INI: the folders, the log and the given extra lines, CRLF ended.</summary>
    Public Sub WriteIni(ParamArray extra() As String)
        Dim lines As New List(Of String) From {
            "[folders]", "CheckFolder=" & Folder("Check"), "BuildFolder=" & Folder("Build"),
            "ImportFolder=" & Folder("Import"), "PreCleanFolder=" & Folder("Package"),
            "CompletedFolder=" & Folder("Package"), "OutJobFolder=" & Folder("Out"),
            "FailedFolder=" & Folder("Failed"),
            "[logs]", "LogFile=" & PathOf("CheckFolder.log"), "AppendDailyLogFile=" & PathOf("Daily.log"),
            "[start]", "FileCount=2", "JobNumber=%filefoldername%", "JobNumberREGEX=_", "JobNumberREGEXPos=2"}
        lines.AddRange(extra)
        File.WriteAllText(IniFile, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ''' <summary>Drops a folder job: Check/name.udatasmith (holding the asset paths) and Check/name_Assets.</summary>
    Public Sub DropFolder(name As String, Optional assets As Integer = 3)
        Directory.CreateDirectory(PathOf("Check/" & name & "_Assets"))
        Dim paths As New List(Of String)
        For i = 1 To assets
            File.WriteAllText(PathOf("Check/" & name & "_Assets/m" & i & ".udsmesh"), "mesh " & i)
            paths.Add(name & "_Assets/m" & i & ".udsmesh")
        Next
        File.WriteAllText(PathOf("Check/" & name & ".udatasmith"), String.Join(vbLf, paths))
    End Sub

    ''' <summary>Writes an executable shell script into the root and gives its path.</summary>
    Public Function Script(name As String, body As String) As String
        Dim file = PathOf(name)
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & "cd " & Root & vbLf & body & vbLf)
        Process.Start("chmod", "+x " & file).WaitForExit()
        Return file
    End Function

    ''' <summary>Creates and shows Form1, which reads the INI in its Load event.</summary>
    Public Function Start() As Form1
        Form = New Form1()
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    ''' <summary>Lets the form's timers run until the condition holds or the time is up.</summary>
    Public Function RunUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do
            If condition() Then Return True
            Application.DoEvents()
            Thread.Sleep(25)
        Loop While DateTime.Now < deadline
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then
            For Each t In {Form.Timer1, Form.Timer2, Form.Timer3, Form.Timer4}
                t.Enabled = False
            Next
            Form.Dispose()
        End If
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class
