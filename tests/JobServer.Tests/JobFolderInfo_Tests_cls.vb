Imports System.IO

''' <summary>
''' Checks that job execution and process info are written into job folders and read back, and how
''' unprocessed status rules are collected from process info files.
''' </summary>
Public Class JobFolderInfo_Tests_cls

    <Fact>
    Public Sub ExecutingJobInfoIsWrittenToAndLoadedFromTheJobFolder()
        Dim folder_lc = TestData.NewTempFolder()
        Dim start_lc = New DateTime(2026, 12, 15, 8, 0, 0, DateTimeKind.Utc)
        Dim info_lc As New ExecutingJobInfo_cls("Export", "id-1", "group", TimeSpan.FromSeconds(90), start_lc.ToLocalTime, start_lc,
                                                start_lc.AddMinutes(2).ToLocalTime, start_lc.AddMinutes(2), TimeSpan.FromSeconds(2.5), 100, 200)
        info_lc.JobInfoReceivedByJobServerTimestampUtc = start_lc.AddMinutes(3)
        ' Writes zzJobExecutionInfo.xml into the folder; the path built below relies on that name.
        info_lc.WriteToFile(folder_lc)

        Dim file_lc = Path.Combine(folder_lc.FullName, "zzJobExecutionInfo.xml")
        ' Run time and CPU time are stored as TimeSpan text: 90 seconds as 00:01:30, and 2.5
        ' seconds with seven fraction digits.
        Assert.Contains("<RunTime>00:01:30</RunTime>", File.ReadAllText(file_lc))
        Assert.Contains("<CpuTime>00:00:02.5000000</CpuTime>", File.ReadAllText(file_lc))
        Dim loaded_lc = ExecutingJobInfo_cls.LoadFromFile(folder_lc)
        Assert.Equal(info_lc, loaded_lc)
        Assert.Equal("id-1", loaded_lc.JobIdentification)
        Assert.Equal(start_lc, loaded_lc.StartTimeUTC.Value)
        Assert.Equal(start_lc.AddMinutes(2), loaded_lc.EndTimeUTC.Value)
        ' The received timestamp is optional, hence the double Value: first the value that was
        ' set, then its UTC time.
        Assert.Equal(start_lc.AddMinutes(3), loaded_lc.JobInfoReceivedByJobServerTimestampUtc.Value.Value)

        ' A folder without the file and a file holding broken XML both give Nothing instead of an
        ' exception.
        Assert.Null(ExecutingJobInfo_cls.LoadFromFile(TestData.NewTempFolder()))
        File.WriteAllText(file_lc, "<ExecutingJobInfo_cls><RunTime>broken")
        Assert.Null(ExecutingJobInfo_cls.LoadFromFile(folder_lc))
    End Sub

    <Fact>
    Public Sub JobProcessInfoFilesAreScannedForNonProcessedRules()
        Dim info_lc As JobProcessInfo
        ' UseShellExecute False starts sleep directly, so the Process object carries its Id. It
        ' needs a sleep program on the PATH.
        Using process_lc = Process.Start(New ProcessStartInfo("sleep", "5") With {.UseShellExecute = False})
            info_lc = New JobProcessInfo(process_lc, "Export")
            Assert.Equal(process_lc.Id, info_lc.ProcessID)
            process_lc.Kill()
        End Using
        ' The process name survives the kill, so it is taken when JobProcessInfo is built. The
        ' client id is that of the test process itself.
        Assert.Equal("sleep", info_lc.ProcessName)
        Assert.Equal(Process.GetCurrentProcess.Id, info_lc.JobClientProcessID)
        info_lc.JobProcessActivStatusList.Add(New JobProcessActivStatusRule_cls(New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.JobRule, "Export*", JobMgrActivStatusEnum.Inactiv, "stop")))
        ' The second rule is already marked processed, so each written file holds exactly one
        ' unprocessed rule.
        info_lc.JobProcessActivStatusList.Add(New JobProcessActivStatusRule_cls(New JobMgrActivStatusRule_cls()) With {.Prossed = True})

        Dim root_lc = TestData.NewTempFolder()
        Dim deeper_lc = root_lc.CreateSubdirectory("job1").CreateSubdirectory("deeper")
        For Each folder_lc In {root_lc, deeper_lc.Parent, deeper_lc}
            info_lc.WriteToFile(folder_lc)
        Next
        Dim loaded_lc = JobProcessInfo.LoadFromFile(root_lc)
        Assert.Equal(info_lc.ProcessStartTime, loaded_lc.ProcessStartTime)
        Assert.Equal("Export", loaded_lc.JobPacketName)

        ' Only two of the three files are found; the deeper one is not scanned, as its rule is
        ' still unprocessed below. Passing True marks the found rules processed, so the second
        ' scan finds nothing.
        Dim found_lc = JobProcessInfo.NonProcessedJobMgrActiveStatusListFromJobProcessInfoFilesGet(root_lc.FullName, True)
        Assert.Equal(2, found_lc.Count)
        Assert.All(found_lc, Sub(rule_lc) Assert.Equal("Export*", rule_lc.JobMgrActivStatusRule_Obj.Name))
        Assert.Empty(JobProcessInfo.NonProcessedJobMgrActiveStatusListFromJobProcessInfoFilesGet(root_lc.FullName, True))

        Dim deeperFile_lc = Path.Combine(deeper_lc.FullName, JobProcessInfo.JobProcessInfo_NE)
        ' False reads without marking, so the rule is found again. True returns it and marks it,
        ' leaving none.
        Assert.Single(JobProcessInfo.LoadNonProcessedJobProcessActivStatusListFromFile(deeperFile_lc, False))
        Assert.Single(JobProcessInfo.LoadNonProcessedJobProcessActivStatusListFromFile(deeperFile_lc, True))
        Assert.Empty(JobProcessInfo.LoadNonProcessedJobProcessActivStatusListFromFile(deeperFile_lc, False))
    End Sub

End Class
