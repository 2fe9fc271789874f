' Runs a script or executable as a hidden child process and returns its cleaned standard output,
' with small string helpers alongside. RunFileResult picks an interpreter from the file extension,
' wraps the path with Prune, and logs each step through AddDebug when anyOutput is set. It also
' records the run time in LastScriptCalcTime, which is shared form state. AddDebug appends
' time-stamped lines to LogFile only when that field is non-empty, and getREGEXvalue picks one
' piece out of a regex split.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO.Compression

Partial Public Class Form1
   Inherits Form
   ''' <summary>
   ''' Returns the non-blank output lines joined with vbCrLf, or an empty string. Error text is only
   ''' logged, never returned.
   ''' </summary>
   Public Function RunFileResult(ByVal FileName As String, ByVal Arguments As String, ByVal anyOutput As Boolean) As Object
      Dim outstring As Object
      Dim CallerArguments As String
      ' Reset first so a run that throws before the timing step leaves 0 rather than the previous
      ' run's minutes.
      LastScriptCalcTime = 0
      outstring = ""
      CallerArguments = Arguments
      ' The length guard keeps the Substring calls from running past the start of the name. A name
      ' of five or more characters makes even the five-character checks valid.
      If FileName.Length > 4 Then
         ' The script path becomes the first argument to the interpreter, and the caller's
         ' arguments follow it. A name that already names cscript.exe is left to run as given.
         If (FileName.Substring(FileName.Length - 4) = ".vbs" Or FileName.Substring(FileName.Length - 4) = ".wsf") And Not InStr(LCase(FileName), "cscript.exe") <> 0 Then
            Arguments = FileName
            If My.Computer.FileSystem.FileExists(System.Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe") Then
               FileName = System.Environment.GetEnvironmentVariable("windir") & "\system32\cscript.exe "
            Else
               FileName = "cscript.exe"
            End If
            If InStr(LCase(Arguments), "//NoLogo") = 0 Then
               Arguments = "//NoLogo " & """" & Prune(Arguments, """") & """" & " " & CallerArguments
            End If
         ElseIf (FileName.Substring(FileName.Length - 4) = ".bat" Or FileName.Substring(FileName.Length - 4) = ".cmd") And Not InStr(LCase(FileName), "cmd.exe") <> 0 Then
            Arguments = FileName
            If My.Computer.FileSystem.FileExists(System.Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
               FileName = System.Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe "
            Else
               FileName = "cmd.exe"
            End If
            Arguments = Prune(Arguments, """")
            Arguments = "/C " & """" & Arguments & """" & " " & CallerArguments
         ElseIf (FileName.Substring(FileName.Length - 4) = ".ps1" Or FileName.Substring(FileName.Length - 5) = ".psm1" Or FileName.Substring(FileName.Length - 5) = ".psd1") And Not InStr(LCase(FileName), "powershell.exe") <> 0 Then
            Arguments = FileName
            If My.Computer.FileSystem.FileExists(System.Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe") Then
               FileName = System.Environment.GetEnvironmentVariable("windir") & "\system32\WindowsPowerShell\v1.0\powershell.exe "
            ElseIf My.Computer.FileSystem.FileExists(System.Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe") Then
               FileName = System.Environment.GetEnvironmentVariable("windir") & "\SysWOW64\WindowsPowerShell\v1.0\powershell.exe "
            Else
               FileName = "powershell.exe"
            End If
            Arguments = Prune(Arguments, """")
            Arguments = "-file " & """" & Arguments & """" & " " & CallerArguments
         ElseIf Not InStr(LCase(FileName), ".exe") = 0 Then
            Arguments = FileName
            If My.Computer.FileSystem.FileExists(System.Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe") Then
               FileName = System.Environment.GetEnvironmentVariable("windir") & "\system32\cmd.exe "
            Else
               FileName = "cmd.exe"
            End If
            Arguments = Prune(Arguments, """")
            Arguments = "/C " & """" & Arguments & """" & " " & CallerArguments
         End If
      End If
      ' Blank arguments become Nothing, so the Arg debug line is skipped and the process gets no
      ' argument string.
      If Len(Trim(Arguments)) = 0 Then
         Arguments = Nothing
      End If
      If Not Nothing Is FileName Then
         If anyOutput Then
            AddDebug(" Run ->" & FileName, True)
         End If
      End If
      If Not Nothing Is Arguments Then
         If anyOutput Then
            AddDebug(" Arg ->" & Arguments, True)
         End If
      End If
      Dim dtCheckStart As Date
      dtCheckStart = DateTime.Now
      Dim dtCheckEnd As Date
      Dim error_output As String
      Dim standard_output As String
      error_output = ""
      standard_output = ""
      ' Standard output must be redirected with UseShellExecute off for StandardOutput to be
      ' readable. Standard error is not redirected.
      Dim oneCheckProcessInfo As New ProcessStartInfo()
      oneCheckProcessInfo.FileName = FileName
      oneCheckProcessInfo.Arguments = Arguments
      oneCheckProcessInfo.RedirectStandardOutput = True
      oneCheckProcessInfo.WindowStyle = ProcessWindowStyle.Hidden
      oneCheckProcessInfo.UseShellExecute = False
      oneCheckProcessInfo.CreateNoWindow = True
      Dim oneCheckProcessStart As Process = Process.Start(oneCheckProcessInfo)
      ' ReadToEnd drains the stream, so this loop normally runs once. Any exception text is kept
      ' in error_output and only logged.
      While (Not oneCheckProcessStart.StandardOutput.EndOfStream)
         Try
            standard_output = oneCheckProcessStart.StandardOutput.ReadToEnd()
            ' Waits at most 300000 ms, five minutes, for the process to exit after its output
            ' closes.
            oneCheckProcessStart.WaitForExit(300000)
         Catch ex As Exception
            error_output = ex.ToString
         End Try
      End While
      oneCheckProcessStart.Close()
      Application.DoEvents()
      dtCheckEnd = DateTime.Now
      ' DateDiff with "n" counts minute boundaries crossed, so a 50-second run from 10:00:30 to
      ' 10:01:20 gives 1.
      LastScriptCalcTime = DateDiff("n", dtCheckStart, dtCheckEnd)
      If Not Nothing Is standard_output Then
         Dim Splits() As String
         Splits = Split(standard_output, Environment.NewLine)
         For Each ASplit As String In Splits
            If anyOutput Then
               AddDebug(" Out ->" & ASplit, True)
            End If
            If Len(Trim(ASplit)) > 0 Then
               ' Drops interpreter banner lines and blank lines from the returned text. The debug
               ' log still records every line.
               If InStr(ASplit, "Windows Script Host Version") = 0 And InStr(ASplit, "Microsoft Corporation") = 0 Then
                  If Len(outstring) > 0 Then
                     outstring = outstring & vbCrLf
                  End If
                  outstring = outstring & ASplit
               End If
            End If
         Next
      End If
      If Not Nothing Is error_output Then
         Dim Splits() As String
         Splits = Split(error_output, Environment.NewLine)
         For Each ASplit As String In Splits
            If anyOutput Then
               AddDebug(" Err ->" & ASplit, True)
            End If
         Next
      End If
      Return outstring
   End Function
   ''' <summary>
   ''' Append True adds to LogFile, and False overwrites it. On Error Resume Next means a failed
   ''' open or write is silently ignored.
   ''' </summary>
   Sub AddDebug(ByVal TextStr As String, ByVal Append As Boolean)
      'This sub is for debug logging
      If Len(LogFile) > 0 Then
         On Error Resume Next
         Dim strTime As String
         strTime = DateTime.Now.ToString("HH:mm:ss")
         ' The log path is passed through UPdateValues before opening, so LogFile itself is not
         ' used directly as the path.
         Dim LogStream As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(UPdateValues(LogFile), Append)
         Application.DoEvents()
         ' A whitespace-only message writes a single space with no time stamp.
         If Trim(TextStr) <> "" Then
            LogStream.WriteLine(strTime & " " & TextStr)
         Else
            LogStream.WriteLine(" ")
         End If
         LogStream.Close()
         Application.DoEvents()
         On Error GoTo 0
      End If
   End Sub
   ''' <summary>
   ''' Strips one matching pair per character in achar, only when that character is both first and
   ''' last. For example, "C:\a b" with its quotes becomes C:\a b, and a two-character "" becomes
   ''' empty. A single character is left as is.
   ''' </summary>
   Private Function Prune(ByVal strValue As String, ByVal achar As String) As String
      Dim i As Integer
      Dim S As String
      Prune = strValue
      If Len(achar) > 0 Then
         For i = 1 To Len(achar)
            S = Mid(achar, i, 1)
            If Len(Prune) > 1 Then
               If Mid(Prune, 1, 1) = S And Mid(Prune, Len(Prune), 1) = S Then
                  If Len(Prune) > 2 Then
                     Prune = Mid(Prune, 2, Len(Prune))
                     Prune = Mid(Prune, 1, Len(Prune) - 1)
                  Else
                     Prune = ""
                  End If
               End If
            End If
         Next i
      End If
   End Function
   ''' <summary>
   ''' Unlike Prune, the leading and trailing characters are removed independently. For example,
   ''' "abc with a leading quote only becomes abc.
   ''' </summary>
   Private Function PruneEither(ByVal strValue As String, ByVal achar As String) As String
      Dim i As Integer
      Dim S As String
      PruneEither = strValue
      If Len(achar) > 0 Then
         For i = 1 To Len(achar)
            S = Mid(achar, i, 1)
            If Len(PruneEither) > 1 Then
               If Mid(PruneEither, 1, 1) = S Then
                  If Len(PruneEither) > 2 Then
                     PruneEither = Mid(PruneEither, 2, Len(PruneEither))
                  Else
                     PruneEither = Mid(PruneEither, 2, 1)
                  End If
               End If
               If Mid(PruneEither, Len(PruneEither), 1) = S Then
                  PruneEither = Mid(PruneEither, 1, Len(PruneEither) - 1)
               End If
            End If
         Next i
      End If
   End Function
   ''' <summary>
   ''' Removes every occurrence of each character in achar. Because of the length test, a
   ''' one-character string is returned unchanged.
   ''' </summary>
   Private Function Strip(ByVal strValue As String, ByVal achar As String) As String
      Dim i As Integer
      Dim S As String
      Strip = strValue
      If Len(achar) > 0 Then
         For i = 1 To Len(achar)
            S = Mid(achar, i, 1)
            If Len(Strip) > 1 Then
               Strip = Strip.Replace(S, "")
            End If
         Next i
      End If
   End Function
   ''' <summary>
   ''' Splits strObject by the regex, skips pieces equal to strExclude, and returns the
   ''' intReturnObject-th remaining piece, counting from 1. For example, "a,,b,c" split on "," with
   ''' exclude "" and 2 gives "b".
   ''' </summary>
   Function getREGEXvalue(ByVal strObject As String, ByVal strREGEX As String, ByVal strExclude As String, ByVal intReturnObject As Integer) As String
      Dim objectStrings() As String
      Dim ValueStrings(50) As String
      Dim n As Integer
      Dim valueX As Integer
      Dim strGetREGEXvalue As String
      strGetREGEXvalue = ""
      n = -1
      objectStrings = System.Text.RegularExpressions.Regex.Split(strObject, strREGEX)
      For valueX = 0 To objectStrings.Length - 1
         If objectStrings(valueX) <> strExclude Then
            n = n + 1
            ValueStrings(n) = objectStrings(valueX)
            ' The search stops at the requested piece or at the 21st kept piece, index 20. Slots
            ' above 20 in ValueStrings are never filled.
            If n = intReturnObject - 1 Or n = 20 Then Exit For
         End If
      Next valueX
      ' Reaching index 20 or keeping no pieces returns "". If fewer pieces exist than requested,
      ' the last kept piece is returned.
      If n <> -1 And n <> 20 Then
         strGetREGEXvalue = ValueStrings(n)
      End If
      getREGEXvalue = strGetREGEXvalue
   End Function
End Class
