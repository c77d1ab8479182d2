' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.
Imports System.Runtime.CompilerServices

''' <summary>
''' String helpers, reachable unqualified through Imports VALSALOR.Tools.
''' </summary>
Public Module JF_ToolsString

    ''' <summary>
    ''' Replaces each %NAME% with the value of that environment variable; unknown names stay.
    ''' </summary>
    Public Function StringEnvironValuesGet(text_p As String) As String
        Return Environment.ExpandEnvironmentVariables(text_p)
    End Function

    ''' <summary>
    ''' Pads text_p with padChar_p to width_p and appends endText_p. Text longer than width_p is cut
    ''' to width_p, its last character replaced by cutChar_p.
    ''' Example: ("Job Client", 14, "."c, ":", "~"c) gives "Job Client....:".
    ''' </summary>
    Public Function StringPadRight(text_p As String, width_p As Integer, padChar_p As Char, endText_p As String, cutChar_p As Char) As String
        If text_p.Length > width_p Then
            Return text_p.Substring(0, width_p - 1) & cutChar_p & endText_p
        End If
        Return text_p.PadRight(width_p, padChar_p) & endText_p
    End Function

    ''' <summary>
    ''' Visual Basic Like: * any text, ? one character, # one digit, [list] one of the list.
    ''' </summary>
    <Extension()>
    Public Function IsLike(text_p As String, pattern_p As String) As Boolean
        Return text_p Like pattern_p
    End Function

End Module
