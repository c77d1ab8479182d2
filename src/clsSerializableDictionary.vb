' Provides XML helpers. XML_Serialization wraps XmlSerializer over a MemoryStream.
' SerializableDictionary lets XmlSerializer handle a Dictionary, which it cannot do for the base
' type, by writing each entry as an item element holding a key element and a value element.
Imports System.Xml.Serialization


#Region "Serialize"
Friend Class XML_Serialization
  Public Function serialize(ByVal obj As Object) As System.IO.MemoryStream
    Dim ms = New System.IO.MemoryStream()
    Dim mySerializer As New XmlSerializer(obj.GetType)
    mySerializer.Serialize(ms, obj)
    ' The stream comes back positioned at its end, so Position must be reset to 0 before it is
    ' read.
    Return ms
  End Function

  Public Function deserialize(ByVal xmlStream As System.IO.MemoryStream, ByVal objectType As Type) As Object
    Dim mySerializer As New XmlSerializer(objectType)
    Dim sr As New System.IO.StreamReader(xmlStream)
    Dim obj As Object = mySerializer.Deserialize(sr)
    ' Closing the reader also closes the passed stream, so it cannot be reused afterwards.
    sr.Close()
    Return obj
  End Function
End Class

Public Class SerializableDictionary(Of TKey, TValue)
  Inherits Dictionary(Of TKey, TValue)
  Implements IXmlSerializable

  #Region "IXmlSerializable Members"
  Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
    Return Nothing
  End Function

  Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
    Dim keySerializer As New XmlSerializer(GetType(TKey))
    Dim valueSerializer As New XmlSerializer(GetType(TValue))

    Dim wasEmpty As Boolean = reader.IsEmptyElement
    reader.Read()

    ' An empty element, such as a dictionary with no entries, has no end tag. Read has already
    ' moved past it, so returning here avoids consuming the next sibling's end tag.
    If wasEmpty Then Return

    While reader.NodeType <> Xml.XmlNodeType.EndElement
      reader.ReadStartElement("item")

      reader.ReadStartElement("key")
      Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
      reader.ReadEndElement()

      reader.ReadStartElement("value")
      Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
      reader.ReadEndElement()

      ' Add throws on a duplicate key, so a document repeating a key fails to load.
      Me.Add(key, value)

      reader.ReadEndElement()
      reader.MoveToContent()
    End While
    reader.ReadEndElement()
  End Sub

  ''' <summary>
  ''' Only the items are written, because the enclosing element comes from the caller's serializer,
  ''' which matches the final ReadEndElement in ReadXml.
  ''' </summary>
  Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
    Dim keySerializer As New XmlSerializer(GetType(TKey))
    Dim valueSerializer As New XmlSerializer(GetType(TValue))

    For Each key As TKey In Me.Keys
      writer.WriteStartElement("item")

      writer.WriteStartElement("key")
      keySerializer.Serialize(writer, key)
      writer.WriteEndElement()

      writer.WriteStartElement("value")
      Dim value As TValue = Me(key)
      valueSerializer.Serialize(writer, value)
      writer.WriteEndElement()

      writer.WriteEndElement()
    Next
  End Sub
  #End Region
End Class

#End Region
