''' <summary>
''' Drives the plug-in as the host does, through CheckEvents and the stand-in's raise calls, in one
''' fresh working directory; the tests run one at a time, since they share that directory, the
''' console and the registry string 342.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Created in the shared constructor; every test raises host commands through this one
    ''' instance, so state such as the last requested file carries from test to test.
    ''' </summary>
    Private Shared ReadOnly events As CheckEvents
    ''' <summary>
    ''' The process id names both the instance marker and the open&lt;id&gt;.txt request that this
    ''' instance handles.
    ''' </summary>
    Private Shared ReadOnly id As Integer = Process.GetCurrentProcess().Id
    Private Shared ReadOnly mdm As String = "C:\Temp\Edgecam\MDM"
    Private Shared ReadOnly marker As String = "C:\Temp\Edgecam\Instances\instance" & id & ".txt"
    ''' <summary>
    ''' Request ID 7 is the one SaveReportsTheLastRequestedFile sends, so its report is named
    ''' report7.txt.
    ''' </summary>
    Private Shared ReadOnly report As String = "C:\Temp\Edgecam\Reports\report7.txt"
    Private Shared ReadOnly output As New StringWriter

    ''' <summary>
    ''' The order of steps matters: the fresh working directory receives relative files such as
    ''' request.tmp, the registry value must be CIMCO before any command acts, and console output is
    ''' captured before anything can print.
    ''' </summary>
    Shared Sub New()
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Directory.SetCurrentDirectory(dir)
        Environment.SetEnvironmentVariable("EDGECAM_REGISTRY_342", "CIMCO")
        Console.SetOut(output)
        ' Menu command 1684 starts Watcher, which is started once per host process.
        events = New CheckEvents
        Assert.True(events.RaiseMenuCommand(1684))
    End Sub

    ''' <summary>
    ''' Returns everything printed since the last call and empties the buffer, so a test calls it
    ''' first to drop earlier output.
    ''' </summary>
    Private Shared Function Printed() As String
        Dim text = output.ToString()
        output.GetStringBuilder().Clear()
        Return text
    End Function

    ''' <summary>Writes a request elsewhere, moves it into the MDM folder and waits until it is gone.</summary>
    Private Shared Sub Request(text As String, Optional processID As Integer = 0)
        ' A processID of 0 targets this process; any other value writes a request addressed to a
        ' different instance.
        Dim name = Path.Combine(mdm, "open" & If(processID = 0, id, processID) & ".txt")
        ' The request is written outside the MDM folder and then moved in, so it appears there
        ' only once complete and under its .txt name.
        File.WriteAllText("request.tmp", text)
        File.Move("request.tmp", name)
        ' Requests for another instance are not waited on, because this instance leaves them in
        ' place.
        If processID <> 0 Then Return
        Dim waited = Stopwatch.StartNew()
        ' The request counts as handled once its file is deleted; polling every 50 ms, the test
        ' fails after 20 seconds.
        While File.Exists(name)
            Assert.True(waited.Elapsed.TotalSeconds < 20, "request not handled: " & name)
            Threading.Thread.Sleep(50)
        End While
    End Sub

    <Fact>
    Public Sub RegisterLeavesMarkerAndExitRemovesIt()
        ' The marker was left by command 1684 in the shared constructor; command 57665 removes it.
        Assert.True(File.Exists(marker))
        Assert.True(events.RaiseMenuCommand(57665))
        Assert.False(File.Exists(marker))
    End Sub

    <Fact>
    Public Sub IgesRequestIsImportedAndSavedAsPpf()
        Printed()
        Request("7|" & Path.GetFullPath("part.igs"))
        ' For example, part.igs is imported with command 3,14 and then saved through 19,3 under
        ' the same name with .ppf.
        Assert.Equal(String.Join(Environment.NewLine, {
            "PCI Response 1", "PCI ErrorLevel 0", "PCI ExecCommand 9,0 339=<Yes>",
            "PCI ExecCommand 3,14 14=" & Path.GetFullPath("part.igs") & " 121=<No> 135=<Yes> 136=<Yes> 137=0.002",
            "PCI ExecCommand 19,3 14=" & Path.GetFullPath("part.ppf"),
            "PCI Response 0", "PCI ErrorLevel 1", ""}), Printed())
    End Sub

    <Fact>
    Public Sub PpfRequestIsOpenedAndOtherInstancesRequestIsLeft()
        Printed()
        Request("8|other.ppf", id + 1)
        ' A temporary copy left from an earlier run is replaced.
        File.WriteAllText(Path.Combine(mdm, "open" & id & ".temp"), "8|other.ppf")
        ' The upper-case .PPF extension is still opened directly with 3,3, and no save through
        ' 19,3 follows.
        Request("9|job.PPF")
        Assert.True(File.Exists(Path.Combine(mdm, "open" & (id + 1) & ".txt")))
        Dim text = Printed()
        Assert.Contains("PCI ExecCommand 3,3 14=job.PPF" & Environment.NewLine, text)
        Assert.DoesNotContain("19,3", text)
        Assert.DoesNotContain("other.ppf", text)
    End Sub

    <Fact>
    Public Sub RequestOfAnotherTypeOnlyPromptsToSave()
        Printed()
        ' A .doc request gets only the save prompt, 9,0, and no open.
        Request("10|notes.doc")
        Assert.Equal(String.Join(Environment.NewLine, {
            "PCI Response 1", "PCI ErrorLevel 0", "PCI ExecCommand 9,0 339=<Yes>",
            "PCI Response 0", "PCI ErrorLevel 1", ""}), Printed())
    End Sub

    <Fact>
    Public Sub SaveReportsTheLastRequestedFile()
        Request("7|part.dxf")
        Assert.Contains("PCI ExecCommand 3,24 14=part.dxf", Printed())
        ' Both menu command 57604 and pre-command 19,3 write the report for the last request, ID
        ' 7, with this process id; the report is deleted before each one, so each pass checks a
        ' fresh write.
        For Each save As Func(Of Boolean) In {Function() events.RaiseMenuCommand(57604), Function() events.RaisePreCommand(19, 3)}
            File.Delete(report)
            Assert.True(save())
            Assert.Equal({"7|" & id}, File.ReadAllLines(report))
        Next
        File.Delete(report)
        ' Neither pre-command 19,4 nor menu command 1 writes a report.
        Assert.True(events.RaisePreCommand(19, 4))
        Assert.True(events.RaiseMenuCommand(1))
        Assert.False(File.Exists(report))
    End Sub

    <Fact>
    Public Sub WithoutCimcoInRegistryEveryHandlerDoesNothingAndReturnsTrue()
        Dim dir = Directory.GetCurrentDirectory()
        ' An empty subdirectory is used so that any file a handler created would appear in the
        ' check below.
        Directory.SetCurrentDirectory(Directory.CreateDirectory("unset").FullName)
        Environment.SetEnvironmentVariable("EDGECAM_REGISTRY_342", Nothing)
        Try
            Assert.True(events.RaiseMenuCommand(1684))
            Assert.True(events.RaiseMenuCommand(57604))
            Assert.True(events.RaisePreCommand(19, 3))
            Assert.True(events.RaisePostCommand(19, 3))
            Assert.Empty(Directory.GetFileSystemEntries("."))
        Finally
            ' Restoring the value and the directory keeps the later tests working as before.
            Environment.SetEnvironmentVariable("EDGECAM_REGISTRY_342", "CIMCO")
            Directory.SetCurrentDirectory(dir)
        End Try
    End Sub

    <Fact>
    Public Sub OpenFileRunsSavePromptThenOpenThroughPciAndPdi()
        Printed()
        ' Called directly, as the example program does; the PDI commands repeat the PCI ones, but
        ' with Yes written without angle brackets, and the path is passed unchanged.
        Dim functions As New EC_Functions
        functions.OpenFilePCI("dir/job.ppf")
        functions.OpenFilePDI("dir/job.ppf")
        Assert.Equal(String.Join(Environment.NewLine, {
            "PCI ExecCommand 9,0 339=<Yes>", "PCI SetPackage 1", "PCI ExecCommand 3,3 14=dir/job.ppf",
            "PDI Execute_PAMS_Command 9,0 339=Yes", "PDI Execute_PAMS_Command 3,3 14=dir/job.ppf", ""}),
            Printed())
    End Sub
End Class
