Namespace HostDrive

    ''' <summary>
    ''' The local drives of a host; HostInfo_cls creates it and sends it along in its XML.
    ''' </summary>
    <Serializable()>
    Public Class HostDrivesInfo_cls
    End Class

End Namespace
