' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.

''' <summary>
''' Turns an object into XML text and back.
''' </summary>
Public Class JF_ObjectSerialization_cls

    ''' <summary>
    ''' XmlSerializer text of obj for its own type, indented when Indent_p is True.
    ''' </summary>
    Public Function toStringConvert(obj_p As Object, Indent_p As Boolean) As String
        Return XmlTextWrite(obj_p.GetType(), obj_p, Indent_p)
    End Function

    ''' <summary>
    ''' Reads back what toStringConvert wrote.
    ''' </summary>
    Public Function ReadFromXMLString(Of T)(xml_p As String) As T
        Return CType(XmlTextRead(GetType(T), xml_p), T)
    End Function

End Class
