Namespace HostSystemUsage

    Public Enum HostMemoryUsageResultEnum
        OK
        WRN
        ERR
    End Enum

    ''' <summary>
    ''' Free memory limits in MB: above MemoryUsageCheckOK is OK, down to MemoryUsageCheckERR is
    ''' WRN, below it ERR.
    ''' </summary>
    <Serializable()>
    Public Class HostMemoryUsageSettings_cls
        Public Property MemoryUsageCheckOK As Integer
        Public Property MemoryUsageCheckERR As Integer
    End Class

    ''' <summary>
    ''' Rated memory usage of a host, in per cent used.
    ''' </summary>
    <Serializable()>
    Public Class HostMemoryUsageResult_cls
        Public Property MemoryUsageAverage_Current As Integer
        Public Property MemoryUsageAverage_Last1Min As Integer
        Public Property MemoryUsageAverage_Last5Min As Integer
        Public Property MemoryUsageAverage_Last15Min As Integer
        Public Property Status As HostMemoryUsageResultEnum
        Public Property Message_Result As String
        Public Property Message_Usage As String
    End Class

End Namespace
