' Each test runs the built TRxExec.exe under mono, as its users do, from a fresh temporary folder:
' the program deletes every *.log and PLST.csv below its working folder.
Public Class TRxExecTests
    Implements IDisposable

    Private Shared ReadOnly strRoot As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Each test gets a fresh folder with a random name, so leftover files from one test never
    ''' reach the next, and the program's deletions stay inside it.
    ''' </summary>
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "TRxExec-" & Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(strFolder)
        ' The copy lets Run start TRxExec.exe by its bare name, resolved against the working
        ' folder, as its users start it.
        File.Copy(Path.Combine(strRoot, "src", "bin", "Debug", "net48", "TRxExec.exe"), Path.Combine(strFolder, "TRxExec.exe"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes every subfolder and file that Lay, WritePLU and the
        ' program left behind.
        Directory.Delete(strFolder, True)
    End Sub

    Private Function Run(strArguments As String, ByRef strOutput As String) As Integer
        ' Trim drops the trailing space when the arguments are empty, so the usage case passes
        ' only the program name.
        Dim info As New ProcessStartInfo("mono", ("TRxExec.exe " & strArguments).Trim()) With {
            .WorkingDirectory = strFolder, .RedirectStandardOutput = True}
        ' Mono's IOMAP setting makes path lookups ignore letter case and Windows separators.
        info.Environment("MONO_IOMAP") = "all"
        Using myProcess As Process = Process.Start(info)
            ' Standard output is read to its end before waiting, so a full output pipe cannot
            ' block the child process while the test waits for it.
            strOutput = myProcess.StandardOutput.ReadToEnd()
            myProcess.WaitForExit()
            Return myProcess.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Forward slashes in the names make subfolders, which are created first. Each file holds one
    ''' "stale" line, so any overwrite is detectable.
    ''' </summary>
    Private Sub Lay(ParamArray strFiles As String())
        For Each strFile As String In strFiles
            Dim strPath As String = Path.Combine(strFolder, strFile)
            Directory.CreateDirectory(Path.GetDirectoryName(strPath))
            File.WriteAllText(strPath, "stale" & Environment.NewLine)
        Next
    End Sub

    Private Sub WritePLU(strName As String, ParamArray strLines As String())
        File.WriteAllLines(Path.Combine(strFolder, strName), strLines)
    End Sub

    ''' <summary>
    ''' An empty argument string prints the same usage text, and both cases exit with 0.
    ''' </summary>
    <Theory>
    <InlineData("/?")>
    <InlineData("")>
    Public Sub PrintsUsage(strArguments As String)
        Dim strOutput As String = Nothing
        Assert.Equal(0, Run(strArguments, strOutput))
        Assert.Contains("TRxExec     version 1.0.0.0", strOutput)
        Assert.Contains("Usage: trxexec.exe /plufile /option", strOutput)
    End Sub

    ''' <summary>
    ''' The quoted case arrives as one argument holding two spaces and is refused as an invalid
    ''' switch.
    ''' </summary>
    <Theory>
    <InlineData("/prices.txt /x", "Invalid switch")>
    <InlineData("/prices.txt", "Invalid switch")>
    <InlineData("""/prices.txt  /y""", "Invalid switch")>
    <InlineData("/missing.txt /y", "PLU File not found")>
    Public Sub RefusesMistakes(strArguments As String, strMessage As String)
        Lay("a/keep.txt")
        WritePLU("prices.txt", "CODE,PRICE", "1,2.50")
        Dim strOutput As String = Nothing
        ' A refusal exits with 1, distributes nothing into the subfolder and leaves the price file
        ' in place.
        Assert.Equal(1, Run(strArguments, strOutput))
        Assert.Equal(strMessage, strOutput.Trim())
        Assert.False(File.Exists(Path.Combine(strFolder, "a", "PLST.csv")))
        Assert.True(File.Exists(Path.Combine(strFolder, "prices.txt")))
    End Sub

    <Fact>
    Public Sub DistributesPLUTwiceInARow()
        Lay("a/PLST.csv", "a/b/x.log", "c/keep.txt")
        Dim strOutput As String = Nothing
        WritePLU("prices.txt", "CODE,PRICE", "1,2.50", "2,3.00")
        Assert.Equal(0, Run("/prices.txt /y", strOutput))
        For Each strSub As String In {"a", "a/b", "c"}
            ' Under /y, three written lines become two in PLST.csv, because the CODE,PRICE header
            ' is dropped. Folder c, which held no PLST.csv before, gets one too.
            Assert.Equal({"1,2.50", "2,3.00"}, File.ReadAllLines(Path.Combine(strFolder, strSub, "PLST.csv")))
        Next
        Assert.False(File.Exists(Path.Combine(strFolder, "a", "b", "x.log")))
        ' After a successful run, the price file is gone and no PLST.csv is written in the working
        ' folder itself.
        Assert.False(File.Exists(Path.Combine(strFolder, "prices.txt")))
        Assert.False(File.Exists(Path.Combine(strFolder, "PLST.csv")))

        WritePLU("prices2.txt", "CODE,PRICE", "9,1.00")
        Assert.Equal(0, Run("/prices2.txt /n", strOutput))
        For Each strSub As String In {"a", "a/b", "c"}
            ' Under /n, the header is kept, and the second run replaces every copy from the first.
            Assert.Equal({"CODE,PRICE", "9,1.00"}, File.ReadAllLines(Path.Combine(strFolder, strSub, "PLST.csv")))
        Next
        Assert.False(File.Exists(Path.Combine(strFolder, "prices2.txt")))
    End Sub

    <Fact>
    Public Sub StartsEachTerminalInItsFolder()
        Dim strConsole As String = Path.Combine(strRoot, "stubs", "TRxConsole", "bin", "Debug", "net48", "TRxConsole.exe")
        Dim strTerminals As String() = {Path.Combine(strFolder, "t1"), Path.Combine(strFolder, "shop", "t2")}
        For Each strTerminal As String In strTerminals
            Directory.CreateDirectory(strTerminal)
            File.Copy(strConsole, Path.Combine(strTerminal, "TRxConsole.exe"))
        Next
        WritePLU("prices.txt", "CODE,PRICE", "1,2.50", "2,3.00")
        Dim strOutput As String = Nothing
        Assert.Equal(0, Run("/prices.txt /y", strOutput))
        For Each strTerminal As String In strTerminals
            Dim strLog As String = Path.Combine(strTerminal, "TRxConsole.log")
            ' Each log is polled for up to 30 seconds, because the consoles may still be running
            ' when TRxExec exits.
            Dim dtEnd As Date = Date.Now.AddSeconds(30)
            Do Until (File.Exists(strLog) AndAlso New FileInfo(strLog).Length > 0) OrElse Date.Now > dtEnd
                Threading.Thread.Sleep(100)
            Loop
            ' Each console reads the two lines that /y left, from its own folder, which shows it
            ' started there.
            Assert.Equal("Read 2 lines of PLST.csv in " & strTerminal, File.ReadAllText(strLog).Trim())
        Next
    End Sub

End Class
