Namespace HostSystemUsage

    Public Enum HostCPUUtilizationResultEnum
        OK
        WRN
        ERR
    End Enum

    ''' <summary>
    ''' CPU utilization limits in per cent: below CpuUtilizationCheckOK is OK, up to
    ''' CpuUtilizationCheckERR is WRN, above it ERR.
    ''' </summary>
    <Serializable()>
    Public Class HostCPUUtilizationSettings_cls
        Public Property CpuUtilizationCheckOK As Integer
        Public Property CpuUtilizationCheckERR As Integer
    End Class

    ''' <summary>
    ''' Rated CPU utilization of a host, in per cent.
    ''' </summary>
    <Serializable()>
    Public Class HostCPUUtilizationResult_cls
        Public Property CPUUtilizationAverage_Last1Min As Integer
        Public Property CPUUtilizationAverage_Last5Min As Integer
        Public Property CPUUtilizationAverage_Last15Min As Integer
        Public Property Status As HostCPUUtilizationResultEnum
        Public Property Message_Result As String
        Public Property Message_Usage As String
    End Class

End Namespace
