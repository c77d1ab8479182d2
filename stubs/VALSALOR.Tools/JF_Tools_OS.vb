' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.

''' <summary>
''' Operating system helpers.
''' </summary>
Public Class JF_Tools_OS

    Public Class OsInfo
        Public Shared Function Is64BitOperatingSystem() As Boolean
            Return Environment.Is64BitOperatingSystem
        End Function
    End Class

End Class
