' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' XML text and equality helpers.
''' </summary>
Public Module JF_Tools

    ''' <summary>
    ''' Writes obj as XmlSerializer text for the type T.
    ''' </summary>
    Public Function ObjectToXml(Of T)(obj_p As T) As String
        Return XmlTextWrite(GetType(T), obj_p, True)
    End Function

    ''' <summary>
    ''' Reads back what ObjectToXml wrote.
    ''' </summary>
    Public Function ObjectFromXml(Of T)(xml_p As String) As T
        Return CType(XmlTextRead(GetType(T), xml_p), T)
    End Function

    ''' <summary>
    ''' True for two Nothing, False for one. Arrays and other sequences (strings aside) are compared
    ''' element by element, everything else through Equals.
    ''' </summary>
    Public Function ObjectsAreEqual(a_p As Object, b_p As Object) As Boolean
        If a_p Is Nothing AndAlso b_p Is Nothing Then Return True
        If a_p Is Nothing OrElse b_p Is Nothing Then Return False
        If TypeOf a_p Is IEnumerable AndAlso TypeOf b_p Is IEnumerable AndAlso Not TypeOf a_p Is String Then
            Dim a_lc = DirectCast(a_p, IEnumerable).GetEnumerator()
            Dim b_lc = DirectCast(b_p, IEnumerable).GetEnumerator()
            Do
                Dim aNext_lc = a_lc.MoveNext()
                If aNext_lc <> b_lc.MoveNext() Then Return False
                If Not aNext_lc Then Return True
                If Not ObjectsAreEqual(a_lc.Current, b_lc.Current) Then Return False
            Loop
        End If
        Return a_p.Equals(b_p)
    End Function

    Friend Function XmlTextWrite(type_p As Type, obj_p As Object, indent_p As Boolean) As String
        Using text_lc As New StringWriter()
            Using writer_lc = XmlWriter.Create(text_lc, New XmlWriterSettings With {.Indent = indent_p})
                Dim serializer_lc As New XmlSerializer(type_p)
                serializer_lc.Serialize(writer_lc, obj_p)
            End Using
            Return text_lc.ToString()
        End Using
    End Function

    Friend Function XmlTextRead(type_p As Type, xml_p As String) As Object
        Using text_lc As New StringReader(xml_p)
            Return New XmlSerializer(type_p).Deserialize(text_lc)
        End Using
    End Function

End Module
