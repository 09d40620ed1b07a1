''' <summary>
''' Runs tifwmgr.exe under mono in a fresh temporary folder and checks its exit code, its output and
''' the Interop.NetFwTypeLib.dll it leaves there. Each test makes a folder with NewFolder, calls
''' Start one or more times, asserts, then deletes the folder.
''' </summary>
Public Class FirewallTests
    ' The build's outputs, as the README's start command names them.
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' From a Bin of tests/bin/Debug/net48/, the four ".." steps reach the folder holding tests,
    ''' then descend into stubs/bin/Debug/net48.
    ''' </summary>
    Private Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(Bin, "../../../../stubs/bin/Debug/net48"))

    ' Starts tifwmgr.exe in the folder under mono with the README's settings; checks its exit code
    ' and returns its output.
    Private Shared Function Start(ByVal folder As String, Optional ByVal exitCode As Integer = 0) As String
        Dim info As New ProcessStartInfo("mono", "tifwmgr.exe")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Mono looks up assemblies on MONO_PATH, and native libraries on LD_LIBRARY_PATH, both
        ' pointed at the stubs build.
        info.EnvironmentVariables("MONO_PATH") = Stubs
        info.EnvironmentVariables("LD_LIBRARY_PATH") = Stubs
        Using p As Process = Process.Start(info)
            ' Read all output before waiting, so a full redirected pipe cannot block the child
            ' while WaitForExit waits on it.
            Start = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(exitCode, p.ExitCode)
        End Using
    End Function

    Private Shared Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(NewFolder)
        ' Only the executable is copied, so the interop must come from the program itself.
        File.Copy(Path.Combine(Bin, "tifwmgr.exe"), Path.Combine(NewFolder, "tifwmgr.exe"))
    End Function

    Private Shared Sub AssertAllFour(ByVal output As String, ByVal folder As String)
        ' Paths are joined with a backslash, as the program prints them.
        Assert.Contains("authorized application: TekIVR Service, " & folder & "\TekIVR.exe", output)
        Assert.Contains("authorized application: TekIVR Manager, " & folder & "\TIManager.exe", output)
        Assert.Contains("open port: 5070 UDP, TekIVR SIP Signalling (UDP)", output)
        Assert.Contains("open port: 5070 TCP, TekIVR SIP Signalling (TCP)", output)
    End Sub

    <Fact>
    Public Sub StartWritesTheInteropAndOpensTheFirewall()
        Dim folder As String = NewFolder()
        Dim output As String = Start(folder)
        Assert.Equal(File.ReadAllBytes(Path.Combine(Stubs, "Interop.NetFwTypeLib.dll")), File.ReadAllBytes(Path.Combine(folder, "Interop.NetFwTypeLib.dll")))
        AssertAllFour(output, folder)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub StartAgainLeavesTheInteropItFinds()
        Dim folder As String = NewFolder()
        Start(folder)
        Dim interop As String = Path.Combine(folder, "Interop.NetFwTypeLib.dll")
        ' If the second run rewrote the file, its write time would no longer equal this.
        Dim written As New DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        File.SetLastWriteTimeUtc(interop, written)
        Dim output As String = Start(folder)
        Assert.Equal(written, File.GetLastWriteTimeUtc(interop))
        AssertAllFour(output, folder)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub StartThatCannotWriteTheInteropFails()
        Dim folder As String = NewFolder()
        ' A directory at the interop's path makes writing the file fail, so the run must exit with
        ' 1 and print nothing.
        Directory.CreateDirectory(Path.Combine(folder, "Interop.NetFwTypeLib.dll"))
        Assert.Equal("", Start(folder, 1))
        Directory.Delete(folder, True)
    End Sub
End Class
