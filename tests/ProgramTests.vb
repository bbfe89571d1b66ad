Imports System.IO
Imports System.Threading
Imports Xunit

' Each test runs the built executable as a user does, against the stand-in in stubs/OPOS and a
' fresh folder of devices.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' AppContext.BaseDirectory is tests/bin/&lt;configuration&gt;/net10.0/, so climbing four
    ''' levels (net10.0, configuration, bin, tests) reaches the repository root.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ' bin/<configuration>/net10.0, the same for every project here.
    Private Shared ReadOnly Output As String = Path.GetRelativePath(Path.Combine(Root, "tests"), AppContext.BaseDirectory)
    ''' <summary>
    ''' The program is found under src at the same output path as this project; its file name,
    ''' CashDrawer1, is the device name it opens.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Path.Combine(Root, "src", Output, "CashDrawer1")
    Private Shared ReadOnly StandIn As String = Path.Combine(Root, "stubs", "OPOS", Output, "OPOS.dll")
    ''' <summary>
    ''' Each test gets its own empty folder of devices, which Dispose deletes with everything in it.
    ''' </summary>
    Private ReadOnly devices As String = Directory.CreateTempSubdirectory().FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(devices, True)
    End Sub

    ''' <summary>
    ''' Writes the device file only when a state is given; either way it returns the path, so it
    ''' also serves to read, delete or name a file that is never created, such as missing.dll.
    ''' </summary>
    Private Function Device(name As String, Optional state As String = Nothing) As String
        If state IsNot Nothing Then File.WriteAllText(Path.Combine(devices, name), state)
        Return Path.Combine(devices, name)
    End Function

    Private Function StartInfo(file As String, ParamArray args As String()) As ProcessStartInfo
        Dim start As New ProcessStartInfo(file, args) With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.Environment("OPOS_STANDIN") = StandIn
        start.Environment("OPOS_DEVICES") = devices
        Return start
    End Function

    Private Function RunAs(standInPath As String, file As String, ParamArray args As String()) As String
        Dim start As ProcessStartInfo = StartInfo(file, args)
        start.Environment("OPOS_STANDIN") = standInPath
        Using p As Process = Process.Start(start)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Function Run(ParamArray args As String()) As String
        Return RunAs(StandIn, Exe, args)
    End Function

    <Fact>
    Public Sub LookupFailuresAreReported()
        Assert.Equal("[ERROR] OPOS.CashDrawer not found. Is OPOS_CCOs installed?" & vbLf, RunAs(Nothing, Exe))
        Assert.Equal("ERROR" & vbLf, RunAs(Nothing, Exe, "--status"))
        ' A stand-in path that holds no assembly ends in the code's own handling.
        Assert.StartsWith("[ERROR] Exception: ", RunAs(Device("missing.dll"), Exe))
        Assert.Equal("ERROR" & vbLf, RunAs(Device("missing.dll"), Exe, "--status"))
    End Sub

    <Fact>
    Public Sub PlainRunOpensTheDrawer()
        Device("CashDrawer1", "CLOSED")
        Assert.Equal("[OK] Drawer opened successfully." & vbLf, Run())
        Assert.Equal("OPEN", File.ReadAllText(Device("CashDrawer1")))
    End Sub

    <Fact>
    Public Sub StatusPrintsOneWordAndNeverOpens()
        Device("CashDrawer1", "CLOSED")
        Assert.Equal("CLOSED" & vbLf, Run("--status"))
        Assert.Equal("CLOSED" & vbLf, Run("--status", "--debug"))
        ' Both status runs left the drawer CLOSED, so --status only reads the state.
        Assert.Equal("CLOSED", File.ReadAllText(Device("CashDrawer1")))
        Run()
        Assert.Equal("OPEN" & vbLf, Run("--status"))
        ' With the device file gone, Open fails and status reports ERROR rather than a state.
        File.Delete(Device("CashDrawer1"))
        Assert.Equal("ERROR" & vbLf, Run("--status"))
    End Sub

    <Fact>
    Public Sub DebugLogsEveryCallAndWaitsForAKey()
        Device("CashDrawer1", "CLOSED")
        ' Console.ReadKey needs a terminal: script gives the program one.
        Using p As Process = Process.Start(StartInfo("script", "-qec", $"'{Exe}' --debug", "/dev/null"))
            Dim log As String = ""
            Do Until log.Contains("Press any key to exit...")
                Dim line As String = p.StandardOutput.ReadLine()
                ' A null line means output ended before the prompt, so the program exited without
                ' waiting.
                Assert.NotNull(line)
                log &= line & vbLf
            Loop
            ' Half a second after the prompt the program must still be running, waiting for the
            ' key.
            Thread.Sleep(500)
            Assert.False(p.HasExited)
            p.StandardInput.Write("x")
            p.StandardInput.Flush()
            Assert.True(p.WaitForExit(10000))
            For Each logged As String In {"Device name from filename: CashDrawer1", "Open returned: 0", "ClaimDevice returned: 0",
                                          "DeviceEnabled is now: True", "OpenDrawer returned: 0", "DrawerOpened status: True", "Done."}
                Assert.Contains("[DEBUG] " & logged, log)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DeviceNameComesFromTheExecutableName()
        ' A copy named CashDrawer2 opens the device of that name, which is not configured yet, so
        ' Open returns 109.
        Dim copy As String = Path.Combine(Path.GetDirectoryName(Exe), "CashDrawer2")
        File.Copy(Exe, copy, True)
        Assert.Equal("[ERROR] Open failed with code 109. Is the device configured in SetupOPOS?" & vbLf, RunAs(StandIn, copy))
        Device("CashDrawer1", "CLOSED")
        Device("CashDrawer2", "CLOSED")
        Assert.Equal("[OK] Drawer opened successfully." & vbLf, RunAs(StandIn, copy))
        Assert.Equal("OPEN", File.ReadAllText(Device("CashDrawer2")))
        ' Only the copy's own drawer was opened.
        Assert.Equal("CLOSED", File.ReadAllText(Device("CashDrawer1")))
    End Sub

    <Fact>
    Public Sub ClaimFailsWhileAnotherProcessHoldsTheDrawer()
        ' The test holds the file with FileShare.None, so every claim attempt fails until the
        ' timeout and returns 112.
        Using held As New FileStream(Device("CashDrawer1", "CLOSED"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Equal("[ERROR] Claim failed with code 112. Is another app using the drawer?" & vbLf, Run())
        End Using
        Assert.Equal("CLOSED", File.ReadAllText(Device("CashDrawer1")))
    End Sub
End Class
