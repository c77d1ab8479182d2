' Bundles one file's type, full path, bare name, local and UTC last-write times and its whole
' content as bytes, so a file can be passed around as one object and round-tripped through XML.
' Content is captured once, at construction, either read from disk through a FileInfo or taken
' from a caller's array. WriteXml and ReadXml share a fixed layout of one wrapper element per
' field, each holding a value written by its own XmlSerializer, and both must keep the same field
' order.
Option Explicit On
Option Strict On
Option Infer On

Imports VALSALOR.Tools

Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization


Namespace ClientCommunication
''' <summary>
''' The XML form comes only from the IXmlSerializable members below, so a new field has to be added
''' to ReadXml, WriteXml and Equals together.
''' </summary>
<Serializable()>
Public Class FileInformation_cls
    Implements IXmlSerializable

    ''' <summary>
    ''' defines the type of the file
    ''' </summary>
    ''' <remarks></remarks>
    Private FileType_lp As FileType


    ''' <summary>
    ''' defines the file DPNE "C:/temp/file1.txt"
    ''' </summary>
    ''' <remarks></remarks>
    Private file_DpneLp As String

    ''' <summary>
    ''' defines the file Name with extension "file1.txt"
    ''' </summary>
    ''' <remarks></remarks>
    Private file_NELp As String

    ''' <summary>
    ''' defines if and when the file was written 
    ''' </summary>
    ''' <remarks></remarks>
    Private FileLastWriteTime_lp As DateTime

    ''' <summary>
    ''' defines if and when the file was written in UTC format
    ''' </summary>
    ''' <remarks></remarks>
    Private FileLastWriteTimeUTC_lp As DateTime

    ''' <summary>
    ''' defines the content of the file
    ''' </summary>
    ''' <remarks></remarks>
    Private FileContent_lp As Byte()

#Region "New"
    ''' <summary>
    ''' Leaves every field at its default; XmlSerializer needs a public parameterless constructor to
    ''' create the instance before it calls ReadXml.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Takes names and times from the FileInfo but reads the bytes afresh with File.ReadAllBytes,
    ''' which throws if the file is missing or can't be opened; the whole file is held in memory.
    ''' </summary>
    Sub New(ByVal fileType As FileType, ByVal fileInfo As FileInfo)
        Me.FileType_lp = fileType
        Me.FileLastWriteTime_lp = fileInfo.LastWriteTime
        Me.FileLastWriteTimeUTC_lp = fileInfo.LastWriteTimeUtc
        Me.file_DpneLp = fileInfo.FullName
        Me.file_NELp = fileInfo.Name
        Me.FileContent_lp = File.ReadAllBytes(fileInfo.FullName)
    End Sub

    ''' <summary>
    ''' Keeps the caller's array as it is, so later changes to that array show through FileContent.
    ''' </summary>
    Sub New(ByVal fileType As FileType, ByVal contentBytes As Byte(), _
            ByVal file_DPNE As String, ByVal lastWriteTime As DateTime)
        Me.FileType_lp = fileType
        Me.FileLastWriteTime_lp = lastWriteTime
        ' ToUniversalTime treats a Local or Unspecified Kind as local time and returns a Utc Kind
        ' value unchanged.
        Me.FileLastWriteTimeUTC_lp = lastWriteTime.ToUniversalTime
        Me.file_DpneLp = file_DPNE
        ' Path.GetFileName keeps the part after the last separator, e.g. "C:/temp/file1.txt" gives
        ' "file1.txt"; a path ending in a separator gives an empty name.
        Me.file_NELp = Path.GetFileName(file_DPNE)
        Me.FileContent_lp = contentBytes
    End Sub
#End Region


    ''' <summary>
    ''' defines the type of the file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property FileType() As FileType
        Get
            Return FileType_lp
        End Get
    End Property

    ''' <summary>
    ''' defines the file DPNE "C:/temp/file1.txt"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property File_DPNE() As String
        Get
            Return file_DpneLp
        End Get
    End Property

    ''' <summary>
    ''' defines the file Name with extension "file1.txt"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property File_NE() As String
        Get
            Return file_NELp
        End Get
    End Property

    ''' <summary>
    ''' defines if and when the file was written 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property FileLastWriteTime() As DateTime
        Get
            Return FileLastWriteTime_lp
        End Get
    End Property


    ''' <summary>
    ''' defines if and when the file was written in UTC format 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property FileLastWriteTimeUTC() As DateTime
        Get
            Return FileLastWriteTimeUTC_lp
        End Get
    End Property


    ''' <summary>
    ''' defines the content of the file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property FileContent() As Byte()
        Get
            Return FileContent_lp
        End Get
    End Property

#Region "Equals / ToString"
    ''' <summary>
    ''' Null, identity and exact runtime type are checked first, so a subclass instance never equals
    ''' a base instance; the field tests then stop at the first difference.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        If Object.ReferenceEquals(obj, Me) Then
            Return True
        End If
        If Not Me.GetType Is obj.GetType Then
            Return False
        End If
        Dim toCompare As FileInformation_cls = CType(obj, FileInformation_cls)

        If Not JF_Tools.ObjectsAreEqual(Me.file_DpneLp, toCompare.file_DpneLp) Then
            Return False
        End If
        If Not JF_Tools.ObjectsAreEqual(Me.file_NELp, toCompare.file_NELp) Then
            Return False
        End If
        If Not JF_Tools.ObjectsAreEqual(Me.FileLastWriteTime_lp, toCompare.FileLastWriteTime_lp) Then
            Return False
        End If
        If Not JF_Tools.ObjectsAreEqual(Me.FileLastWriteTimeUTC_lp, toCompare.FileLastWriteTimeUTC_lp) Then
            Return False
        End If

        ' How the two content arrays are compared depends on JF_Tools.ObjectsAreEqual.
        If Not JF_Tools.ObjectsAreEqual(Me.FileContent_lp, toCompare.FileContent_lp) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Example: name "file1.txt" gives "FileType: &lt;enum member name&gt;, FileName: file1.txt".
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return String.Format("FileType: {0}, FileName: {1}", Me.FileType, Me.File_NE)
    End Function
#End Region

#Region "XML IO"

    Function GetSchema() As XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects the reader on this object's own element and leaves it just past that element's end
    ''' tag.
    ''' </summary>
    Sub ReadXml(ByVal reader As XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

        Dim XmlSerializerFileType As New XmlSerializer(GetType(FileType))
        Dim XmlSerializerDateTime As New XmlSerializer(GetType(DateTime))
        Dim XmlSerializerDateTimeUTC As New XmlSerializer(GetType(DateTime))
        Dim XmlSerializerString_file_DpneLp As New XmlSerializer(GetType(String))
        Dim XmlSerializerString_file_NELp As New XmlSerializer(GetType(String))
        Dim XmlSerializerByteArray As New XmlSerializer(GetType(Byte()))

        ' IsEmptyElement has to be read before Read moves past the start tag; an empty element has
        ' no end tag to consume, so the fields keep their defaults.
        Dim wasEmpty As Boolean = reader.IsEmptyElement

        reader.Read()

        If wasEmpty Then Exit Sub

        ' Reads the six field elements in the order WriteXml writes them; ReadStartElement throws
        ' an XmlException on an unexpected element name, so both methods must be changed together.
        While (reader.NodeType <> XmlNodeType.EndElement)
            reader.ReadStartElement("FileType_lp")
            FileType_lp = CType(XmlSerializerFileType.Deserialize(reader), FileType)
            reader.ReadEndElement()

            reader.ReadStartElement("FileLastWriteTime_lp")
            FileLastWriteTime_lp = CType(XmlSerializerDateTime.Deserialize(reader), DateTime)
            reader.ReadEndElement()

            reader.ReadStartElement("FileLastWriteTimeUTC_lp")
            FileLastWriteTimeUTC_lp = CType(XmlSerializerDateTimeUTC.Deserialize(reader), DateTime)
            reader.ReadEndElement()

            reader.ReadStartElement("file_DpneLp")
            file_DpneLp = CStr(XmlSerializerString_file_DpneLp.Deserialize(reader))
            reader.ReadEndElement()

            reader.ReadStartElement("file_NELp")
            file_NELp = CStr(XmlSerializerString_file_NELp.Deserialize(reader))
            reader.ReadEndElement()

            reader.ReadStartElement("FileContent_lp")
            FileContent_lp = CType(XmlSerializerByteArray.Deserialize(reader), Byte())
            reader.ReadEndElement()

        End While

        ' Read End Element to close Read method.
        reader.ReadEndElement()

    End Sub

    ''' <summary>
    ''' The caller writes the element that encloses this object; only the field elements are written
    ''' here.
    ''' </summary>
    Sub WriteXml(ByVal writer As XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml

        Dim XmlSerializerFileType As New XmlSerializer(GetType(FileType))
        Dim XmlSerializerDateTime As New XmlSerializer(GetType(DateTime))
        Dim XmlSerializerDateTimeUTC As New XmlSerializer(GetType(DateTime))
        Dim XmlSerializerString_file_DpneLp As New XmlSerializer(GetType(String))
        Dim XmlSerializerString_file_NELp As New XmlSerializer(GetType(String))
        Dim XmlSerializerByteArray As New XmlSerializer(GetType(Byte()))

        writer.WriteStartElement("FileType_lp")
        XmlSerializerFileType.Serialize(writer, Me.FileType_lp)
        writer.WriteEndElement()

        writer.WriteStartElement("FileLastWriteTime_lp")
        XmlSerializerDateTime.Serialize(writer, Me.FileLastWriteTime_lp)
        writer.WriteEndElement()

        writer.WriteStartElement("FileLastWriteTimeUTC_lp")
        XmlSerializerDateTimeUTC.Serialize(writer, Me.FileLastWriteTimeUTC_lp)
        writer.WriteEndElement()

        writer.WriteStartElement("file_DpneLp")
        XmlSerializerString_file_DpneLp.Serialize(writer, Me.file_DpneLp)
        writer.WriteEndElement()

        writer.WriteStartElement("file_NELp")
        XmlSerializerString_file_NELp.Serialize(writer, Me.file_NELp)
        writer.WriteEndElement()

        writer.WriteStartElement("FileContent_lp")
        XmlSerializerByteArray.Serialize(writer, Me.FileContent_lp)
        writer.WriteEndElement()

    End Sub
#End Region
End Class
End Namespace
