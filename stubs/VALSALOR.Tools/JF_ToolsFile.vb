' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.
Imports System.IO

''' <summary>
''' File helpers.
''' </summary>
Public Module JF_ToolsFile

    ''' <summary>
    ''' Full path of the first file named fileName_p (wildcards allowed) in folder_p, searched as
    ''' searchOption_p says; "" when there is none.
    ''' </summary>
    Public Function FileFindFirstFileInSubDir(folder_p As String, fileName_p As String, searchOption_p As SearchOption) As String
        Return If(Directory.EnumerateFiles(folder_p, fileName_p, searchOption_p).FirstOrDefault(), "")
    End Function

End Module
