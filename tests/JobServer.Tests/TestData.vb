Imports System.IO

' Some tests set environment variables, which is not safe while another thread reads them (as
' WinForms does when it opens the display), so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Temporary files and a filled host info for the tests.
''' </summary>
Friend Module TestData

    Friend Function NewTempFolder() As DirectoryInfo
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "JobServerTests", Guid.NewGuid.ToString))
    End Function

    Friend Function TempFile(name_p As String, content_p As Byte()) As FileInfo
        Dim file_lc = Path.Combine(NewTempFolder().FullName, name_p)
        File.WriteAllBytes(file_lc, content_p)
        Return New FileInfo(file_lc)
    End Function

    Friend Function Load(cpu_p As Single, freeRamMB_p As Single) As HostInfo_cls.SystemLoad_cls
        Return New HostInfo_cls.SystemLoad_cls(New HostInfo_cls.SystemLoad_cls.MinMaxAvg_cls(0, 100, cpu_p),
                                               New HostInfo_cls.SystemLoad_cls.MinMaxAvg_cls(0, 16384, freeRamMB_p))
    End Function

    ''' <summary>
    ''' A job client host with one executing job, 16384 MB RAM and 20 minutes of runtime.
    ''' </summary>
    Friend Function HostInfo() As HostInfo_cls
        Dim host_lc As New HostInfo_cls With {
            .HostName = "plm-host-01",
            .JobClientMode = HostInfo_cls.ClientMode.Automatic,
            .DateTimeLocal = New DateTime(2026, 12, 15, 9, 30, 0),
            .DateTimeUTC = New DateTime(2026, 12, 15, 8, 30, 0, DateTimeKind.Utc),
            .JobClientInstanceNumber = 2,
            .ExecutingJobsCurrent = {New ExecutingJobInfo_cls With {.Name = "Export"}},
            .CpuCoreCountAll = 8,
            .RamSizeMB = 16384,
            .freeRamMB = 4096,
            .SystemLoadTotalLast10Seconds = Load(20, 8192),
            .SystemLoadTotalLast60Seconds = Load(30, 8192),
            .SystemLoadTotalLast5Minutes = Load(40, 4096),
            .SystemLoadTotalLast10Minutes = Load(45, 4096),
            .SystemLoadTotalLast15Minutes = Load(45, 4096),
            .JobClientRuntimeDuration = TimeSpan.FromMinutes(20),
            .JobClientTimeZoneInfo = TimeZoneInfo.CreateCustomTimeZone("Test/Zone", TimeSpan.FromHours(1), "Test Zone", "Test Zone")}
        host_lc.JobControlActivStatusList.Add(New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.JobComputer, "plm-host-01", JobMgrActivStatusEnum.Inactiv, "maintenance"))
        Return host_lc
    End Function

End Module
