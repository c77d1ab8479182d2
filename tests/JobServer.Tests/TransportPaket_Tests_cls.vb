Imports System.IO
Imports System.Threading

Public Class TransportPaket_Tests_cls

    ''' <summary>
    ''' Each packet is round-tripped through both the synchronous and the asynchronous serializer,
    ''' so a difference between the two paths shows up as an inequality against the same original.
    ''' </summary>
    <Fact>
    Public Sub EveryPacketKindComesBackEqual()
        ' The kind is Utc so that the ToLocalTime values passed to ExecutingJobInfo_cls are
        ' derived from one fixed instant, and the UTC fields can be compared exactly after
        ' deserialization.
        Dim sentTime_lc = New DateTime(2026, 12, 15, 8, 0, 0, DateTimeKind.Utc)
        Dim job_lc As New JobToExecute_cls("Export", 3, "run.exe", "-x") With {.JobSentToJobClientTimestampUtc = sentTime_lc}
        Dim executed_lc As New ExecutingJobInfo_cls("Export", "id-1", "group", TimeSpan.FromSeconds(90), sentTime_lc.ToLocalTime, sentTime_lc,
                                                    sentTime_lc.AddMinutes(2).ToLocalTime, sentTime_lc.AddMinutes(2), TimeSpan.FromSeconds(2.5), 100, 200)
        ' The array mixes commands, payload objects, files, plain values and bare packet types;
        ' the later assertions reach into it by index, with 2 the job packet, 5 the executed-job
        ' packet, 0, 4 and 6 used for ToString.
        Dim packets_lc = {
            New TransportPaket_cls(Command.CMD_HostInfoRequest),
            New TransportPaket_cls(TestData.HostInfo()),
            New TransportPaket_cls(job_lc, TestData.TempFile("job.zip", {1, 2, 3})),
            New TransportPaket_cls("hello"),
            New TransportPaket_cls(TimeSpan.FromSeconds(90)),
            New TransportPaket_cls(executed_lc, TestData.TempFile("results.zip", {4, 5})),
            New TransportPaket_cls(New ErrorInformation_cls("disk full")),
            TransportPaket_cls.GetKeepAlivePacket(),
            New TransportPaket_cls(PaketTyp.ServerProvidedResources, FileType.ServerProvidedResources, {6, 7}, "/srv/resources.zip"),
            New TransportPaket_cls(PaketTyp.JobServerStoped)}

        For Each sent_lc In packets_lc
            Dim received_lc = TransportPaket_cls.FromByteArray(sent_lc.ToByteArray())
            ' Blocking on Result keeps this a synchronous Fact while still driving
            ' ToByteArrayAsync and FromByteArrayAsync.
            Dim receivedAsync_lc = TransportPaket_cls.FromByteArrayAsync(sent_lc.ToByteArrayAsync(CancellationToken.None).Result, CancellationToken.None).Result
            For Each copy_lc In {received_lc, receivedAsync_lc}
                ' Packet equality alone is not trusted to cover the nested job info, executed-job
                ' info, attached files and text form, so each is compared separately.
                Assert.Equal(sent_lc, copy_lc)
                Assert.Equal(sent_lc.JobToExecute, copy_lc.JobToExecute)
                Assert.Equal(sent_lc.ExecutedJobInfo, copy_lc.ExecutedJobInfo)
                Assert.Equal(sent_lc.GetAllFiles(), copy_lc.GetAllFiles())
                Assert.Equal(sent_lc.ToString(), copy_lc.ToString())
            Next
        Next

        ' The equality loop above does not pin individual timestamps, so generation and sent times
        ' of the job are read back and checked one by one.
        Dim job_received_lc = TransportPaket_cls.FromByteArray(packets_lc(2).ToByteArray()).JobToExecute
        Assert.Equal(job_lc.JobGenerationTimestampUtc, job_received_lc.JobGenerationTimestampUtc)
        Assert.Equal(sentTime_lc, job_received_lc.JobSentToJobClientTimestampUtc.Value.Value)
        Assert.Equal(sentTime_lc, TransportPaket_cls.FromByteArray(packets_lc(5).ToByteArray()).ExecutedJobInfo.StartTimeUTC.Value)
        ' These expected strings fix the ToString format exactly, including the trailing comma and
        ' space for the job packet.
        Assert.Equal("PaketType=Command: CMD_HostInfoRequest", packets_lc(0).ToString())
        Assert.Equal("PaketType=JobToExecute: Export:run.exe, ", packets_lc(2).ToString())
        Assert.Equal("PaketType=WaitTimeNew: 00:01:30", packets_lc(4).ToString())
        Assert.Equal("PaketType=ErrorInformation: disk full", packets_lc(6).ToString())

        ' Three arbitrary bytes must fail as a TransportPaketDeserializationException on both
        ' paths rather than surface as some other exception.
        Assert.Throws(Of TransportPaketDeserializationException)(Function() TransportPaket_cls.FromByteArray({1, 2, 3}))
        Assert.ThrowsAsync(Of TransportPaketDeserializationException)(Function() TransportPaket_cls.FromByteArrayAsync({1, 2, 3}, CancellationToken.None)).Wait()
    End Sub

    <Fact>
    Public Sub FilesAreReplacedPerTypeAndArriveWithNameTimesAndContent()
        Dim first_lc = TestData.TempFile("first.zip", {1})
        Dim second_lc = TestData.TempFile("second.zip", {2, 3})
        Dim packet_lc As New TransportPaket_cls(New JobToExecute_cls("Export", 1, "run.exe"), first_lc)
        ' A second JobZip replaces the one given to the constructor, while the same file under
        ' AdditionalFile1 is kept as a separate entry, so two files remain.
        packet_lc.AddFile(FileType.JobZip, second_lc)
        packet_lc.AddFile(FileType.AdditionalFile1, first_lc)
        Dim absent_lc As FileInformation_cls = Nothing
        ' A missing type returns False from TryGetFile and Nothing from GetFile instead of
        ' throwing.
        Assert.False(packet_lc.TryGetFile(FileType.JobResults, absent_lc))
        Assert.Null(packet_lc.GetFile(FileType.JobResults))

        Dim received_lc = TransportPaket_cls.FromByteArray(packet_lc.ToByteArray())
        Dim zip_lc As FileInformation_cls = Nothing
        Assert.True(received_lc.TryGetFile(FileType.JobZip, zip_lc))
        Assert.Equal("second.zip", zip_lc.File_NE)
        ' Besides the content, the full path and both local and UTC write times travel with the
        ' file.
        Assert.Equal(second_lc.FullName, zip_lc.File_DPNE)
        Assert.Equal(second_lc.LastWriteTime, zip_lc.FileLastWriteTime)
        Assert.Equal(second_lc.LastWriteTimeUtc, zip_lc.FileLastWriteTimeUTC)
        Assert.Equal(New Byte() {2, 3}, zip_lc.FileContent)
        Assert.True(received_lc.ContainsFile(FileType.AdditionalFile1))
        Assert.Equal(2, received_lc.GetAllFiles().Count())
    End Sub

    <Fact>
    Public Async Function PreparedBytesAreWhatIsSent() As Task
        Dim packet_lc As New TransportPaket_cls(PaketTyp.JobResults, FileType.JobResults, {1}, "/tmp/results.zip")
        ' Preparing freezes the serialized bytes: ToByteArray then returns that same array
        ' instance, and a file added afterwards is not part of what gets sent.
        packet_lc.PrepareSerializedByteArray()
        Dim prepared_lc = packet_lc.ToByteArray()
        packet_lc.AddFile(FileType.AdditionalFile1, TestData.TempFile("late.txt", {9}))
        Assert.Same(prepared_lc, packet_lc.ToByteArray())
        Assert.False(TransportPaket_cls.FromByteArray(prepared_lc).ContainsFile(FileType.AdditionalFile1))

        Dim asyncPacket_lc As New TransportPaket_cls(PaketTyp.JobResults, FileType.JobResults, {1}, "/tmp/results.zip")
        ' The asynchronous preparation must freeze the bytes in the same way, checked here by
        ' decoding what ToByteArrayAsync returns.
        Await asyncPacket_lc.PrepareSerializedByteArrayAsync(CancellationToken.None)
        asyncPacket_lc.AddFile(FileType.AdditionalFile1, TestData.TempFile("late.txt", {9}))
        Dim sent_lc = Await asyncPacket_lc.ToByteArrayAsync(CancellationToken.None)
        Assert.False(TransportPaket_cls.FromByteArray(sent_lc).ContainsFile(FileType.AdditionalFile1))
    End Function

    <Fact>
    Public Sub ProgressOfTransfersPast21MB()
        ' Both counts are above 21 million and stand in a 2:1 ratio, so the expected result is
        ' exactly 50 percent.
        Assert.Equal(50.0F, New SendAndReceiveProgress(60000000, 30000000).PercentCompleted)
    End Sub

End Class
