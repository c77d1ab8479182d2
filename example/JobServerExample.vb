Imports System.IO
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

''' <summary>
''' Packs the file named on the command line as a job, as a job server does, turns the packet into
''' bytes and back, and prints what arrived.
''' </summary>
Module JobServerExample

    Function Main(ByVal args_p As String()) As Integer
        If args_p.Length <> 1 OrElse Not File.Exists(args_p(0)) Then
            Console.Error.WriteLine("usage: mono JobServerExample.exe <existing job file>")
            Return 1
        End If

        Dim sent_lc As New TransportPaket_cls(New JobToExecute_cls("ExamplePackage", 1, "run.exe"), New FileInfo(args_p(0)))
        Dim bytes_lc = sent_lc.ToByteArray()
        Dim received_lc = TransportPaket_cls.FromByteArray(bytes_lc)
        Dim jobZip_lc = received_lc.GetFile(FileType.JobZip)

        Console.WriteLine("sent {0} bytes", bytes_lc.Length)
        Console.WriteLine("received {0}", received_lc)
        Console.WriteLine("job zip {0}, {1} bytes", jobZip_lc.File_NE, jobZip_lc.FileContent.Length)
        Return 0
    End Function

End Module
