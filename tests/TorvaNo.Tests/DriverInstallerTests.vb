Imports System.IO
Imports Xunit

Public Class DriverInstallerTests

    ''' <summary>
    ''' Runs a command to completion and returns its standard output. The output is read to the end
    ''' before WaitForExit, because waiting first could stall once the child fills the pipe.
    ''' </summary>
    Private Shared Function Run(ByVal file As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Runs installutil on TorvaNo.dll under the X display, closing each message box with
    ''' a key press as a user would, and returns the lines the driver program logged.</summary>
    Private Shared Function Install(ByVal uninstall As Boolean, ByVal message As String) As String()
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "needs an X display (./test.sh starts Xvfb)")
        ' A fresh folder per call keeps the install and uninstall logs apart, so each call reads
        ' only its own driver runs.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim log As String = Path.Combine(dir, "driver.log")
        Dim driver As String = Path.Combine(dir, "driver.sh")
        ' The driver logs its pid and arguments, then keeps running so TIMEOUTMS must kill it.
        File.WriteAllText(driver, "#!/bin/sh" & vbLf & "echo ""$$ $*"" >> " & log & vbLf & "exec sleep 60" & vbLf)
        Run("chmod", "+x " & driver)
        ' With uninstall the arguments begin with "/u ". The quotes keep "one two" inside one
        ' /ARGUMENTS value, which the driver then sees as its two arguments.
        Dim args As String = String.Format("{0}/MESSAGE={1} /DRIVERPATH={2} ""/ARGUMENTS=one two"" /TIMEOUTMS=300 TorvaNo.dll", If(uninstall, "/u ", ""), message, driver)
        Using installer As Process = Process.Start(New ProcessStartInfo("mono", "installutil.exe " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Both pipes are drained in the background, so installutil cannot block on a full
            ' buffer while the loop below polls.
            Dim output As Threading.Tasks.Task(Of String) = installer.StandardOutput.ReadToEndAsync()
            Dim errors As Threading.Tasks.Task(Of String) = installer.StandardError.ReadToEndAsync()
            Dim deadline As Date = Now.AddSeconds(60)
            ' Every 300 ms, until installutil exits or 60 s pass, each window whose name matches
            ' the message gets a Return key press. xdotool prints one window id per line.
            Do Until installer.WaitForExit(300) OrElse Now > deadline
                For Each window As String In Run("xdotool", "search --name " & message).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Run("xdotool", "key --window " & window & " Return")
                Next
            Loop
            ' If the deadline ended the loop, installutil is still running and this assertion
            ' fails.
            Assert.True(installer.HasExited)
            Assert.True(installer.ExitCode = 0, output.Result & errors.Result)
        End Using
        Return File.ReadAllLines(log)
    End Function

    Private Shared Sub AssertKilled(ByVal line As String)
        ' The first field of a logged line is the driver's pid.
        Dim status As String = "/proc/" & line.Split(" "c)(0) & "/status"
        ' Being gone from /proc or left as a zombie both mean the process has ended.
        Assert.True(Not File.Exists(status) OrElse File.ReadAllText(status).Contains("(zombie)"), "driver still running: " & line)
    End Sub

    <Fact>
    Public Sub InstallAndUninstall_StartTheDriverAndKillItAfterTheTimeout()
        Dim installed As String() = Install(False, "DriverSetupMessage")
        Assert.Equal(2, installed.Length) ' Install and Commit
        For Each line As String In installed
            Assert.EndsWith(" one two", line)
            AssertKilled(line)
        Next
        Dim removed As String() = Install(True, "DriverRemovalMessage")
        ' Single fails unless uninstall ran the driver exactly once.
        Assert.EndsWith(" one two", removed.Single())
        AssertKilled(removed(0))
    End Sub
End Class
