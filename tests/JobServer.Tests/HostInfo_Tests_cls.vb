Imports System.IO
Imports JobManagerCSLib.HostSystemUsage
Imports Microsoft.Win32

''' <summary>
''' Checks how HostInfo_cls rates CPU and memory load, describes and compares itself, survives
''' transport, detects a pending reboot and builds the shutdown command.
''' </summary>
Public Class HostInfo_Tests_cls

    <Fact>
    Public Sub CpuUtilizationIsRatedBySettingsAndRuntime()
        ' With OK=50 and ERR=80, the value 49 is below 50 and so OK. 80 still falls in the WRN
        ' band because only values above 80 are ERR, and 81 is ERR.
        Dim settings_lc As New HostCPUUtilizationSettings_cls With {.CpuUtilizationCheckOK = 50, .CpuUtilizationCheckERR = 80}
        ' Given only one value, the usage text shows just that value, with no period labels.
        Dim ok_lc = HostInfo_cls.CPUUtilizationResultCompute(settings_lc, 49)
        Assert.Equal({"OK", "49% Utilization, Result:OK:<50%", "49%"}, {ok_lc.Status.ToString, ok_lc.Message_Result, ok_lc.Message_Usage})
        ' The runtime of 10 minutes is shorter than 15, so the 15-minute value 60 is shown as "~".
        ' The 1- and 5-minute values still appear.
        Dim wrn_lc = HostInfo_cls.CPUUtilizationResultCompute(settings_lc, 80, 70, 60, TimeSpan.FromMinutes(10))
        Assert.Equal({"WRN", "80% Utilization, Result:WRN:betw 50%-80%", "80%(1m) 70%(5m)  ~%(15m)"}, {wrn_lc.Status.ToString, wrn_lc.Message_Result, wrn_lc.Message_Usage})
        Dim err_lc = HostInfo_cls.CPUUtilizationResultCompute(settings_lc, 81)
        Assert.Equal({"ERR", "81% Utilization, Result:ERR:>80%"}, {err_lc.Status.ToString, err_lc.Message_Result})

        ' The test host's 60-second CPU average of 30 is the one rated, not the 10-second 20. With
        ' 20 minutes of runtime, all three periods are shown: 30, 40 and 45.
        Dim host_lc = TestData.HostInfo().CPUUtilizationResultGet(settings_lc)
        Assert.Equal({"OK", "30%(1m) 40%(5m) 45%(15m)"}, {host_lc.Status.ToString, host_lc.Message_Usage})
    End Sub

    <Fact>
    Public Sub MemoryUsageIsRatedByMegabytesFree()
        Dim settings_lc As New HostMemoryUsageSettings_cls With {.MemoryUsageCheckOK = 4000, .MemoryUsageCheckERR = 1000}
        ' Rating uses the 60-second free-RAM average of 8192 MB, which is above 4000 and so OK.
        ' Usage is per cent used of 16384 MB: 4096 MB currently free gives 75%, and 8192 MB free
        ' gives 50%.
        Dim ok_lc = TestData.HostInfo().MemoryUsageResultGet(settings_lc)
        Assert.Equal({"OK", "8192mb free memory, Result:OK:>4000mb", "75%(curr) 50%(1m) 75%(5m) 75%(15m)"}, {ok_lc.Status.ToString, ok_lc.Message_Result, ok_lc.Message_Usage})

        Dim host_lc = TestData.HostInfo()
        host_lc.SystemLoadTotalLast60Seconds.FreeRamMB.Average = 2000
        Dim wrn_lc = host_lc.MemoryUsageResultGet(settings_lc)
        ' 2000 MB free lies between ERR 1000 and OK 4000, so the result is WRN.
        Assert.Equal({"WRN", "2000mb free memory, Result:WRN:betw 4000mb-1000mb"}, {wrn_lc.Status.ToString, wrn_lc.Message_Result})

        ' An invalid 1-minute average leaves the current sample to be rated.
        host_lc = TestData.HostInfo()
        ' 500 MB free of 16384 is 96.95% used, shown as 97%. The zero average shows as -1%, and 2
        ' minutes of runtime hide the 5- and 15-minute values as "~".
        host_lc.freeRamMB = 500
        host_lc.SystemLoadTotalLast60Seconds.FreeRamMB.Average = 0
        host_lc.JobClientRuntimeDuration = TimeSpan.FromMinutes(2)
        Dim err_lc = host_lc.MemoryUsageResultGet(settings_lc)
        Assert.Equal({"ERR", "500mb free memory, Result:ERR:<1000mb", "97%(curr) -1%(1m)  ~%(5m)  ~%(15m)"}, {err_lc.Status.ToString, err_lc.Message_Result, err_lc.Message_Usage})
    End Sub

    <Fact>
    Public Sub HostInfoDescribesItselfAndTravelsEqual()
        Dim host_lc = TestData.HostInfo()
        ' ToString writes name=value pairs, each ending in ";", and gives the executing jobs as
        ' count/name.
        Assert.StartsWith("HostName=plm-host-01;ClientMode=Automatic;DateTimeLocal=", host_lc.ToString())
        Assert.EndsWith(";CurrentExecutingJobs=1/Export;CpuCureCount=8;RamSizeMB=16384;", host_lc.ToString())
        ' Two separately built hosts compare equal, so Equals compares values. Changing only a
        ' nested 60-second CPU average is enough to make them differ.
        Assert.Equal(TestData.HostInfo(), host_lc)
        Dim other_lc = TestData.HostInfo()
        other_lc.SystemLoadTotalLast60Seconds.CPU.Average = 99
        Assert.NotEqual(other_lc, host_lc)

        ' A host packed into a TransportPaket_cls, turned into bytes and read back must still
        ' equal the original, including the custom time zone, runtime and job count.
        Dim received_lc = TransportPaket_cls.FromByteArray(New TransportPaket_cls(host_lc).ToByteArray()).HostInfo
        Assert.Equal(host_lc, received_lc)
        Assert.Equal("Test/Zone", received_lc.JobClientTimeZoneInfo.Id)
        Assert.Equal(TimeSpan.FromHours(1), received_lc.JobClientTimeZoneInfo.BaseUtcOffset)
        Assert.Equal(TimeSpan.FromMinutes(20), received_lc.JobClientRuntimeDuration)
        Assert.Equal(1, received_lc.ExecutingJobsCurrentN)
        ' A host with no executing jobs set reports 0.
        Assert.Equal(0, New HostInfo_cls().ExecutingJobsCurrentN)
    End Sub

    <Fact>
    Public Sub RebootRequiredIsReadFromTheRegistry()
        Const AutoUpdate_lc As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update"
        ' Finds the shortest prefix of the key path that does not exist yet, so the Finally
        ' deletes only keys this test made. It is Nothing when the whole path already exists.
        Dim parts_lc = AutoUpdate_lc.Split("\"c)
        Dim made_lc = Enumerable.Range(1, parts_lc.Length).Select(Function(n_lc) String.Join("\", parts_lc.Take(n_lc))).
            FirstOrDefault(Function(key_lc) Registry.LocalMachine.OpenSubKey(key_lc) Is Nothing)
        Try
            Using key_lc = Registry.LocalMachine.CreateSubKey(AutoUpdate_lc)
                ' The RebootRequired subkey under this key is what turns the answer to True. Close
                ' releases the handle of the new subkey.
                Assert.False(HostInfo_cls.CheckIfRebootIsRequired())
                key_lc.CreateSubKey("RebootRequired").Close()
                Assert.True(HostInfo_cls.CheckIfRebootIsRequired())
                key_lc.DeleteSubKey("RebootRequired")
            End Using
        Finally
            If made_lc IsNot Nothing Then Registry.LocalMachine.DeleteSubKeyTree(made_lc)
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the shutdown.exe stand-in to write its line, then takes it out of the log.
    ''' </summary>
    Private Shared Function ShutdownArguments(log_p As String) As String
        Dim stopwatch_lc = Stopwatch.StartNew()
        ' Waits until the log exists and ends in a line feed, so a half-written line is not read.
        ' After 20 seconds the loop gives up, and the read below fails if no file appeared.
        While Not (File.Exists(log_p) AndAlso File.ReadAllText(log_p).EndsWith(vbLf)) AndAlso stopwatch_lc.Elapsed < TimeSpan.FromSeconds(20)
            Threading.Thread.Sleep(50)
        End While
        Dim arguments_lc = File.ReadAllText(log_p)
        ' Deleting the log makes the next call wait for a fresh line instead of returning the
        ' previous one.
        File.Delete(log_p)
        Return arguments_lc.TrimEnd(ChrW(10))
    End Function

    <Fact>
    Public Sub RebootAndCancelStartShutdownWithTheirArguments()
        Dim log_lc = Path.Combine(TestData.NewTempFolder().FullName, "shutdown.log")
        Dim path_lc = Environment.GetEnvironmentVariable("PATH")
        ' The stubs folder sits five levels above the test output folder and goes first on PATH.
        ' The shutdown command that HostInfo_cls starts is then found there, and it writes its
        ' arguments to SHUTDOWN_STUB_LOG.
        Dim stubs_lc = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        ' This comment text is shared by both roles; only the closing instruction depends on the
        ' HostRoleType.
        Dim comment_lc = $"Reboot of current Computer [{Environment.MachineName}] {Environment.NewLine}will be done in 30 [sec] {Environment.NewLine}to cancel reboot {Environment.NewLine}"
        Environment.SetEnvironmentVariable("SHUTDOWN_STUB_LOG", log_lc)
        Environment.SetEnvironmentVariable("PATH", stubs_lc & Path.PathSeparator & path_lc)
        Try
            ' The 30-second TimeSpan becomes "/t 30", following "/r /f", and the comment follows
            ' "/c".
            HostInfo_cls.RebootComputer(TimeSpan.FromSeconds(30), HostRoleType.JobServer)
            Assert.Equal($"/r /f /t 30 /c {comment_lc}please click on 'Cancel Reboot' Button in the JobServer->JobControl", ShutdownArguments(log_lc))
            HostInfo_cls.RebootComputer(TimeSpan.FromSeconds(30), HostRoleType.JobClient)
            Assert.Equal($"/r /f /t 30 /c {comment_lc}please activate JobClient CMD Window and press c Button", ShutdownArguments(log_lc))
            ' Cancelling passes only "/a".
            HostInfo_cls.RebootComputerCancel()
            Assert.Equal("/a", ShutdownArguments(log_lc))
        Finally
            ' PATH and the log variable are restored even when an assertion fails, because other
            ' tests read the environment.
            Environment.SetEnvironmentVariable("PATH", path_lc)
            Environment.SetEnvironmentVariable("SHUTDOWN_STUB_LOG", Nothing)
        End Try
    End Sub

End Class
