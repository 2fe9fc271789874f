Imports System
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports System.IO.Compression
Imports System.Threading.Tasks
Imports System.EventArgs
Imports System.Object
Imports Microsoft.VisualBasic.ApplicationServices

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' ***************************************************************
    ''' Form1 contains all the global variables, the main entry load procedure
    ''' also the main entry folder / file check timer1_tick proceeudre
    ''' Also contains all the folder and file disk access procedures
    ''' ***************************************************************

    ''' *************************** WARNING ***************************
    ''' THIS IS VERY SENSITIVE PARSING CODE. ANY CHANGES MADE COULD RESULT
    ''' IN THE PROGRAM NOT PARSING AND MANAGING THE FILES AND FOLDERS IT NEEDS TO
    ''' CLEARLY EXPLAIN in any changes what you have changed and WHY!!!!!!
    ''' *************************** WARNING ***************************


    ''' Define Global variables for all functions
    ''' These variables are Global variables are stored in CheckFolder.ini file
    Public Const WM_NCLBUTTONDOWN As Integer = &HA1
    ''' <summary>
    ''' HT_CAPTION is the hit-test code for the title bar. Sent with WM_NCLBUTTONDOWN, it makes a
    ''' click on the client area act like a press on the caption.
    ''' </summary>
    Public Const HT_CAPTION As Integer = &H2


    Dim nVIDIA As String = "C:\Program Files\NVIDIA Corporation\NVSMI\nvidia-smi.exe"

    ''' <summary>
    ''' Created with no category, counter or instance set; these must be assigned before a value is
    ''' read.
    ''' </summary>
    Private cpuCounter As New System.Diagnostics.PerformanceCounter()

    ''' <summary>
    ''' Read once when the form is created; a later rename of the machine is not picked up.
    ''' </summary>
    Dim ServerName As String = Environment.MachineName

    Dim ProcessFile As String = ""
    Dim FullProcessFile As String = ""
    Dim CheckFolder As String = ""
    Dim BuildFolder As String = ""
    Dim ImportFolder As String = ""
    Dim OutJobFolder As String = ""
    Dim OutJobFile As String = ""
    Dim ProjectName As String = ""
    Dim Project As String = ""
    Dim RunScript As String = ""
    Dim CompletedFolder As String = ""
    Dim PreCleanFolder As String = ""
    Dim ErrorText As String = ""
    Dim ScriptArgs As String = ""
    Dim MoveFile As String = ""
    Dim MoveFileCheck As String = ""
    Dim MoveFolder As String = ""
    Dim MoveToFolder As String = ""
    Dim MoveToCheck As String = ""
    Dim MoveSuccessCheck As String = ""
    Dim ErrorFile As String = ""
    Dim OKText As String = ""
    Dim Unzip As Boolean = False
    Dim IsFolder As Boolean = False
    Dim FailedFolder As String = ""
    Dim UnZippedFolder As String = ""
    Dim ZippedFilename As String = ""
    Dim LogFile As String = ""
    Dim PreRunScript As String = ""
    Dim CreatePackageInfoFile As String = ""
    Dim TerminateScript As String = ""
    Dim MoveDataSmithtoFolder As String = ""
    Dim CleanImport As String = ""
    Dim StripFromFolderName As String = ""
    Dim RenameCompletedFolder As Boolean = False
    Dim WaitForFile As String = ""
    Dim CleanUpScript As String = ""
    Dim BuildFolderName As String = ""
    Dim FoundAssetFile As Boolean = False
    Dim FoundAssetFolder As Boolean = False
    Dim FoundDsmith As Boolean = False
    Dim RenameImport As String = ""
    Dim RenameOldAsset As String = ""
    Dim RenameOldDsmith As String = ""
    Dim dSmithText As String = ""
    Dim Design As String = ""
    Dim DesignREGEX As String = ""
    Dim DesignRegexValue As String = ""
    Dim JobNumber As String = ""
    Dim JobNumberREGEX As String = ""
    Dim JobNumberRegexValue As String = ""
    Dim Address As String = ""
    Dim AddressREGEX As String = ""
    Dim AddressRegexValue As String = ""
    Dim FoundJobNumber As Boolean = False
    Dim FoundAddress As Boolean = False
    Dim FoundDesign As Boolean = False
    Dim FoundCustomer As Boolean = False
    Dim Customer As String = ""
    Dim CustomerREGEX As String = ""
    Dim CustomerRegexValue As String = ""
    Dim OrigCustomer As String = ""
    Dim OrigAddress As String = ""
    Dim OrigDesign As String = ""
    Dim OrigJobNumber As String = ""
    Dim PauseProcessingFile As String = ""
    Dim PreviousPause As Boolean = False
    Dim DataSmithFileExtension As String = ".udatasmith"
    Dim DataSmithAssetFileExtension As String = ".udsmesh"
    Dim FileName As String = ""
    Dim FileFolderName As String = ""
    Dim FoundTheFile As Boolean = False
    Dim AdditionalFileName As String = ""
    Dim RenameProject As String = ""
    Dim ScriptWaitMins As Integer = 20
    Dim txtmsg As String = ""



    Private lpSectionName As String
    Private lpKeyName As String
    Private lpValue As String
    Private lpFilename As String
    Private lpReturnedString As String
    Private nSize As Long

    Private FolderSize As Long
    Private AssetFolderSize As Long

    Dim SaveCompleted As Boolean = False
    Private aFileNAme As String = ""
    Private TimeOut As Long = 30
    Private MaxFileCount As Integer = 200
    Private ErrorWarnings As Integer = 0
    Private ErrorErrors As Integer = 0
    Private ErrorImports As Integer = 0
    Private ErrorImportsRegex As String = ""
    ''' <summary>
    ''' Matches the single word character directly before " error(s)", so "3 error(s)" yields "3".
    ''' The lookahead keeps " error(s)" itself out of the match.
    ''' </summary>
    Private ErrorErrorsRegex As String = "\w(?=[ ]error\(s\))"
    ''' <summary>
    ''' Same pattern as ErrorErrorsRegex, but for " warning(s)".
    ''' </summary>
    Private ErrorWarningRegex As String = "\w(?=[ ]warning\(s\))"

    ' Global Variables for the Output log files 
    Dim LightingLogFile As String = ""
    Dim PackageLogFile As String = ""
    Dim ImportLogFile As String = ""
    Dim BuildLogFile As String = ""
    Dim ReSaveLogFile As String = ""
    ''' <summary>
    ''' VB array bounds are upper indices, so this holds 51 entries (0 to 50). The same applies to
    ''' every array declared here, e.g. JobTime(5000) has 5001 slots.
    ''' </summary>
    Dim NotifyFile(50) As String
    Dim NotifyFileCount As Integer = 0
    Dim NotifyStartFile As String = ""
    Dim NotifyImportFile As String = ""
    Dim NotifyLightingFile As String = ""
    Dim NotifyBuildFile As String = ""
    Dim NotifyPackageFile As String = ""
    Dim OldTxt As String = ""
    Dim CurrentTxtFile As String = ""
    Dim Message As String = ""
    Dim MessagePoints As Integer = 0

    ' For Nvidia cards might need some screen drivers for others
    Dim GPUStats As Boolean = False
    Dim GPU1 As String = "XXX"
    Dim GPU2 As String = "XXX"
    Dim GPU3 As String = "XXX"
    Dim GPU4 As String = "XXX"
    Dim MaxGPU As Integer = 0

    ' Global variables for email functions
    Dim EmailServer As String = ""
    Dim EmailFrom As String = ""
    Dim EmailTo As String = ""
    ''' <summary>
    ''' Kept as text, so it must be converted to a number before it is given to an SMTP client. 25
    ''' is the standard SMTP port.
    ''' </summary>
    Dim EmailPort As String = "25"
    Dim EmailUsername As String = ""
    Dim EmailPassword As String = ""
    Dim EmailSSL As Boolean = False
    Dim DriveSpace As String = ""
    Dim MinSpace As String = ""
    Dim NotifyEmailSent = False

    ' Global variables for Datasmith updates
    Dim dSmith As String = ""
    Dim dsmithFile As String = ""
    Dim AppendDailyLog As String = ""
    Dim AppendDailyMoveLog As String = ""
    Dim KeepLogs As Boolean = False

    ' Global Variables for Datasmith Reporting
    Dim Errorinlog(100) As String
    Dim MaxErr As Integer = 0
    Dim SoftErrorinlog(100) As String
    Dim MaxSoftErr As Integer = 0

    Private StartTime As Date
    Private StopTime As Date

    Dim calctime As String = ""
    Dim HashValue As String = ""
    Dim FolderHash As String = ""
    Dim DirName As String = ""
    Dim filecount As Integer
    Dim files
    Dim DirFolder As String = ""
    Dim DirSubFolder As String = ""
    Dim DirAssetSubFolder As String = ""
    Dim IniHashValue As String = ""

    Dim MaxRetry As Integer = 3

    ' Global Variables for moving files and folders only
    Dim LineStars As String = "*********************************************************************************************************************************************"
    Dim JobCount As Integer = 0
    ''' <summary>
    ''' Per-job timings sized to 5001 entries. JobCount, MoveCount and TotalCount index these arrays
    ''' and are not limited to that size by this declaration.
    ''' </summary>
    Dim JobTime(5000) As Long
    Dim AvgTime As Long = 0
    Dim LastMoveCalcTime As Long = 0 ' to hold the last spotted time for the last move 
    Dim MoveCount As Integer = 0
    Dim MoveTime(5000) As Long
    Dim AvgMove As Long = 0
    Dim LogFileTimeCount As Long = 0
    Dim LogFileTime(50) As String
    Dim LogFileTimeAvg(50) As Long
    Dim LogFileTimeStart(50) As String
    Dim LogFileTimeStop(50) As String
    Dim calcLogFile As Long = 0

    ' Global variables for Special Functions
    Dim specialfunctions(50) As String ' Name of special function column
    Dim specialfunctionsrun(50) As String ' To get any thing run as Special Function
    Dim specialfunctionnotify(50) As String ' to get any thing to Notify special functions
    Dim specialcount As Integer ' Count the number of special function files

    ' Global Variables for Virus Checking
    Dim VirusFile As String = ""
    Dim VirusOK As String = ""
    Dim SavedFolder As String = ""

    ' Global Variables for storing and finding out the AVERAGE TOTAL TIME taken for a single job ie. a single Zip file
    Dim LastScriptCalcTime As Long
    Dim TotalTime(5000) As Long
    Dim TotalStartTime As DateTime
    Dim TotalStopTime As DateTime
    Dim TotalCount As Integer
    Dim AvgTotal As Long = 0

    ' Global Variables for Killing processes when Killfile is not removed
    Dim KillProcess As String = ""
    Dim MaxProcessTime As Integer = 0
    Dim PrevKillFailed As Boolean = False
    Dim KillSCRIPT As String = ""

    ' Global Variables for deleting all failed folders over 30 days or Deleting all Log files over 30 Days
    Dim CleanLogFiles As Boolean = False
    Dim CleanFailed As Boolean = False
    Dim CleanCompletedFolders As Boolean = False
    Dim CleanDays As Long = 31
    Dim CleanHour As Integer = 3
    Dim CleanLastRun As Boolean = False


    ''' <summary>
    ''' InitializeComponent must run before any control or timer is used, because it creates them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Async Waits for process with time out and performs event driven by finishing the monitoring process
    ''' </summary>
    ''' <param name="process"></param>
    ''' <param name="timeout"></param>
    ''' <returns></returns>
    Private Function WaitForExitAsync(ByVal process As Process, ByVal timeout As Integer) As Task(Of Boolean)
        ' WaitForExit blocks, so it runs on a thread-pool thread to keep the UI thread free.
        ' Timeout is in milliseconds and -1 waits forever. False means the process was still
        ' running at the timeout; the process is not killed here.
        Return Task.Run(Function() process.WaitForExit(timeout))


    End Function

    Private Function GetSeconds(ByVal timestamp As DateTime) As Integer
        Dim span = Now - timestamp
        ' Whole seconds since timestamp, with milliseconds dropped. Example: 1 day 2 h 3 min 4 s
        ' gives ((24 + 2) * 60 + 3) * 60 + 4 = 93784. A future timestamp gives a negative value,
        ' and spans beyond about 68 years overflow Integer.
        Return ((span.Days * 24 + span.Hours) * 60 + span.Minutes) * 60 + span.Seconds
    End Function


#Region "Components"

    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Button1 As Button
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents labelGPU1 As Label
    Friend WithEvents LabelGPU2 As Label
    Friend WithEvents LabelGPU3 As Label
    Friend WithEvents LabelGPU4 As Label
    Friend WithEvents Timer4 As System.Windows.Forms.Timer
    Friend WithEvents LabelCPU As Label
    Friend WithEvents ToolTip1 As ToolTip

    ''' <summary>
    ''' Native user32 calls used only for dragging the window by its body.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Only the left button starts a drag, so right-clicks still reach context menus and other
        ' handlers.
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            ' Capture is released first so the form no longer holds the mouse; Windows then takes
            ' the faked caption press as a window drag and moves the form until the button is let
            ' go.
            SendMessage(Me.Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If

    End Sub
#End Region



End Class
