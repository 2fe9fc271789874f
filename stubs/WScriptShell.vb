Imports System.Runtime.InteropServices

''' <summary>
''' Stand-in for the Windows Script Host shell object (ProgId "WScript.Shell"), which this machine
''' does not have. CreateShortCut makes it with CreateObject and uses only CreateShortcut; the
''' shortcut's Save writes a small text file at the shortcut's path that names its target, in
''' place of a Windows .lnk file.
''' </summary>
<ComVisible(True), ProgId("WScript.Shell")>
Public Class WScriptShell

    Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
        Return New WshShortcut(PathLink)
    End Function

End Class

''' <summary>
''' The shortcut WScriptShell.CreateShortcut hands back: TargetPath and WindowStyle are set, then
''' Save writes them to the shortcut's path.
''' </summary>
Public Class WshShortcut

    Private ReadOnly FullName As String
    Public Property TargetPath As String = ""
    Public Property WindowStyle As Integer = 1

    Public Sub New(ByVal PathLink As String)
        FullName = PathLink
    End Sub

    Public Sub Save()
        System.IO.File.WriteAllText(FullName, "TargetPath=" & TargetPath & vbCrLf & "WindowStyle=" & WindowStyle & vbCrLf)
    End Sub

End Class
