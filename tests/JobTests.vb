Imports System.IO.Compression

''' <summary>A folder drop, a zip drop and failed drops, through Form1's own passes.</summary>
Public Class JobTests

    ''' <summary>
    ''' Builds the INI's extra lines: a [scripts] section naming the build script with job number
    ''' and folder name as its arguments, then an [errors] section with the failure and OK texts,
    ''' then any extra lines after them. Extra lines can reopen a section, as the folder test does
    ''' with [scripts] to add PreRunScript. Rig.WriteIni writes its folder, log and [start] lines
    ''' before all of these.
    ''' </summary>
    Private Shared Function BuildIni(build As String, ParamArray extra() As String) As String()
        Return {"[scripts]", "RunScript=" & build, "Args=%jobnumber% %filefoldername%",
                "[errors]", "ErrorText=BUILD FAILED", "OKText=BUILD OK"}.Concat(extra).ToArray()
    End Function

    <Fact>
    Public Sub FolderDropsAreBuiltEachWithItsOwnArgumentsAndDelivered()
        Using rig As New Rig()
            Dim pre = rig.Script("pre.sh", "echo pre > pre.txt")
            ' The script appends its arguments to args.txt, giving one line per run, writes a
            ' package named after its first argument, and prints the OK text. With Args
            ' "%jobnumber% %filefoldername%", each line reads like "12345 Job_12345_House_Assets".
            Dim build = rig.Script("build.sh", "echo ""$@"" >> args.txt" & vbLf & "echo $1 > Package/package-$1.pak" & vbLf & "echo BUILD OK")
            rig.WriteIni(BuildIni(build, "[scripts]", "PreRunScript=" & pre, "[start]", "CreatePackageInfoFile=true",
                                  "[complete]", "MoveFolder=" & rig.Folder("Package"), "MoveToFolder=" & rig.Folder("Delivered")))
            rig.DropFolder("Job_12345_House")
            rig.DropFolder("Job_777_Barn")
            ' A drop with no assets, listed after the jobs, must hold neither of them.
            Dim empty = 0
            ' Empty drops are added until the last entry Directory.GetDirectories returns for
            ' Check is one of them. For example, if Job_88_Empty1 is listed before
            ' Job_777_Barn_Assets, Job_88_Empty2 is dropped next, and so on.
            Do
                empty += 1
                rig.DropFolder("Job_88_Empty" & empty, 0)
            Loop Until Path.GetFileName(Directory.GetDirectories(rig.PathOf("Check")).Last()).StartsWith("Job_88_Empty")
            rig.Start()
            ' Splitting on vbLf gives more than two pieces once two complete lines are in the
            ' daily log, one for each real job. The program's own log is the failure message.
            Assert.True(rig.RunUntil(Function() Split(rig.ReadText("Daily.log"), vbLf).Length > 2, 90), rig.Log)

            Dim daily = rig.ReadText("Daily.log")
            Assert.Contains(" , 12345 , OK , ", daily)
            Assert.Contains(" , 777 , OK , ", daily)
            Dim args = File.ReadAllLines(rig.PathOf("args.txt"))
            ' Sorting by length and reversing puts the longer 12345 line (28 characters) before
            ' the 777 line (23), whatever order the builds ran in. Exactly two lines also shows
            ' that no empty drop ran the build.
            Assert.Equal({"12345 Job_12345_House_Assets", "777 Job_777_Barn_Assets"}, args.OrderBy(Function(a) a.Length).Reverse())
            Assert.True(File.Exists(rig.PathOf("pre.txt")))
            ' Which job was built last is not fixed, so its job number is read from the last
            ' args.txt line and used for the package and Customer.txt checks.
            Dim last = Split(args.Last(), " ")(0)
            Assert.True(File.Exists(rig.PathOf("Delivered/package-" & last & ".pak")))
            Assert.Contains("JobNumber       : " & last, rig.ReadText("Delivered/Customer.txt"))
            Assert.True(Directory.Exists(rig.PathOf("Out/Job_12345_House_Assets")))
            Assert.True(Directory.Exists(rig.PathOf("Out/Job_777_Barn_Assets")))
            ' Only the empty drops may remain in Check, because both real jobs have been taken out
            ' of it.
            Assert.All(Directory.GetFileSystemEntries(rig.PathOf("Check")), Sub(entry) Assert.StartsWith("Job_88_Empty", Path.GetFileName(entry)))
        End Using
    End Sub

    <Fact>
    Public Sub ZipDropIsProbedUnpackedBuiltAndTheZipDelivered()
        Using rig As New Rig()
            Dim build = rig.Script("build.sh", "echo BUILD OK")
            rig.WriteIni(BuildIni(build))
            rig.DropFolder("Job_777_Barn")
            ' Check, holding the freshly dropped files, is moved aside and recreated empty, then
            ' zipped. The zip's root therefore holds Job_777_Barn.udatasmith and the
            ' Job_777_Barn_Assets folder.
            Dim staged = rig.PathOf("staged")
            Directory.Move(rig.PathOf("Check"), staged)
            Directory.CreateDirectory(rig.PathOf("Check"))
            ZipFile.CreateFromDirectory(staged, rig.PathOf("Check/Job_777_Barn_Assets.zip"))
            rig.Start()
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 777 , OK , "), 90), rig.Log)

            ' The log must show the zip renamed to .chk with OK, then an UNZIP entry. After that
            ' the zip belongs in the Out job folder, its meshes in Import, and nothing in Check.
            Assert.Contains("Job_777_Barn_Assets.zip.chk' - OK", rig.Log)
            Assert.Contains("UNZIP '", rig.Log)
            Assert.True(File.Exists(rig.PathOf("Out/Job_777_Barn_Assets/Job_777_Barn_Assets.zip")))
            Assert.True(File.Exists(rig.PathOf("Import/Job_777_Barn_Assets/m1.udsmesh")))
            Assert.Empty(Directory.GetFileSystemEntries(rig.PathOf("Check")))
        End Using
    End Sub

    <Fact>
    Public Sub AFolderThatGrowsAfterItIsMarkedIsBuiltOnceItsHashHolds()
        Using rig As New Rig()
            rig.WriteIni(BuildIni(rig.Script("build.sh", "echo BUILD OK")))
            rig.DropFolder("Job_12345_House")
            rig.Start()
            ' Waits for the .dir marker beside the folder, or for a finished job. Or, unlike
            ' OrElse, evaluates both sides.
            Assert.True(rig.RunUntil(Function() File.Exists(rig.PathOf("Check/Job_12345_House_Assets.dir")) Or rig.ReadText("Daily.log") <> "", 30), rig.Log)
            ' A fourth mesh added after the marker changes the folder's contents.
            File.WriteAllText(rig.PathOf("Check/Job_12345_House_Assets/m4.udsmesh"), "mesh 4")
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log") <> "", 60), rig.Log)

            Assert.Contains(" , 12345 , OK , ", rig.ReadText("Daily.log"))
            ' The daily line must end in 4, the mesh count after the added file. This shows the
            ' build waited for the grown folder.
            Assert.EndsWith(" , 4" & vbCrLf, rig.ReadText("Daily.log"))
        End Using
    End Sub

    <Fact>
    Public Sub DropsWithoutAJobNumberWithErrorTextOrWithoutTheirScriptAreFiledAsFailed()
        Using rig As New Rig()
            ' Every run of this script prints the error text, so any job that reaches the build
            ' fails by ErrorText.
            Dim build = rig.Script("build.sh", "echo building $1" & vbLf & "echo BUILD FAILED")
            rig.WriteIni(BuildIni(build))
            ' Cutting "Job_ABC_House" at "_" gives "ABC" as the job number, which has no digits.
            rig.DropFolder("Job_ABC_House")
            rig.DropFolder("Job_555_Shed")
            rig.Start()
            Assert.True(rig.RunUntil(Function() Split(rig.ReadText("Daily.log"), vbLf).Length > 2, 90), rig.Log)

            Dim daily = rig.ReadText("Daily.log")
            Assert.Contains(" , ABC , FAILED , ", daily)
            Assert.Contains(" , 555 , FAILED , ", daily)
            ' A failed drop is filed whole: its asset folder and .udatasmith both go under
            ' Failed/<name>_Assets, next to FAILED.txt.
            Assert.Contains("Missing a valid JobNumber 'ABC'", rig.ReadText("Failed/Job_ABC_House_Assets/FAILED.txt"))
            Assert.True(File.Exists(rig.PathOf("Failed/Job_ABC_House_Assets/Job_ABC_House_Assets/m1.udsmesh")))
            Assert.True(File.Exists(rig.PathOf("Failed/Job_ABC_House_Assets/Job_ABC_House.udatasmith")))
            Assert.Contains("ErrorText 'BUILD FAILED' Error was Found", rig.ReadText("Failed/Job_555_Shed_Assets/FAILED.txt"))
            ' The build never ran for ABC, and neither failed job got an Out folder.
            Assert.DoesNotContain("building ABC", rig.Log)
            Assert.Empty(Directory.GetDirectories(rig.PathOf("Out")))

            ' The INI is rewritten while the form runs, now naming a script path that does not
            ' exist.
            rig.WriteIni(BuildIni(rig.PathOf("missing.sh")))
            rig.DropFolder("Job_888_Hut")
            Assert.True(rig.RunUntil(Function() rig.ReadText("Daily.log").Contains(" , 888 , FAILED , "), 60), rig.Log)
            Assert.Contains("Missing RunScript '" & rig.PathOf("missing.sh") & "'", rig.ReadText("Failed/Job_888_Hut_Assets/FAILED.txt"))
            Assert.True(File.Exists(rig.PathOf("Failed/Job_888_Hut_Assets/Job_888_Hut_Assets/m1.udsmesh")))
            ' After the failures, nothing is left in Check or Build.
            Assert.Empty(Directory.GetFileSystemEntries(rig.PathOf("Check")))
            Assert.Empty(Directory.GetFileSystemEntries(rig.PathOf("Build")))
        End Using
    End Sub

End Class
