' Wraps one unit of client communication in a packet: a command, host info, job to execute, job
' results, message, wait time, error or keep-alive. PaketTyp tells the receiver which payload
' field is filled, and a dictionary keyed by FileType carries any attached files. Senders build a
' packet with the constructor matching its payload, optionally pre-serialize it, and call
' ToByteArray or ToByteArrayAsync, which serialize it with XML_Serialization and gzip-compress the
' result. Receivers pass the bytes to FromByteArray or FromByteArrayAsync, which decompress them,
' rebuild the packet and wrap any failure in TransportPaketDeserializationException. WriteXml and
' ReadXml implement IXmlSerializable and must agree on element names and order.
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.IO
Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Text
Imports System.Threading


Namespace ClientCommunication

  ''' <summary>
  ''' Class defines an Transport-package for jobs, that can be transmitted via Marshal or stream.
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()>
  Public Class TransportPaket_cls
    Implements IXmlSerializable


#Region "TransportPackage contains..."

    ''' <summary>
    ''' Selects which payload field is meaningful; ToString switches on it, and every constructor
    ''' except the parameterless and obsolete ones sets it.
    ''' </summary>
    Private PaketType_lp As PaketTyp

    Private Command_lp As Command

    Private HostInfo_lp As HostInfo_cls

    Private JobToExecute_lp As JobToExecute_cls

    Private Message_lp As String

    ''' <summary>
    ''' Time, the agent should wait at least until the next job is received
    ''' </summary>
    ''' <remarks></remarks>
    <XmlIgnore()>
    Private WaitTimeNew_lp As TimeSpan

    Private ExecutedJobInfo_lp As ExecutingJobInfo_cls

    ''' <summary>
    ''' Attached files keyed by FileType, so a packet holds at most one file per type; ReadXml
    ''' replaces this instance wholesale when a Files element is present.
    ''' </summary>
    Private Files As SerializableDictionary(Of FileType, FileInformation_cls) = New SerializableDictionary(Of FileType, FileInformation_cls)

    Private ErrorInformation_lp As ErrorInformation_cls

#End Region


#Region "Constructor"

    ''' <summary>
    ''' Called from deserialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    Public Sub New(ByVal Command As Command)
      Me.PaketType_lp = PaketTyp.Command
      Me.Command_lp = Command
    End Sub

    Public Sub New(ByVal HostInfo As HostInfo_cls)
      Me.PaketType_lp = PaketTyp.HostInfo
      Me.HostInfo_lp = HostInfo
    End Sub

    ''' <summary>
    ''' The chained constructor sets the type and adds the job zip under FileType.JobZip before the
    ''' job description is stored.
    ''' </summary>
    Public Sub New(ByVal JobToExecute As JobToExecute_cls, ByVal JobFileInfo As FileInfo)
      Me.New(PaketTyp.JobToExecute, FileType.JobZip, JobFileInfo)
      Me.JobToExecute_lp = JobToExecute
    End Sub

    Public Sub New(ByVal Message As String)
      Me.PaketType_lp = PaketTyp.Message
      Me.Message_lp = Message
    End Sub

    Public Sub New(ByVal WaitTimeNew As TimeSpan)
      Me.PaketType_lp = PaketTyp.WaitTimeNew
      Me.WaitTimeNew_lp = WaitTimeNew
    End Sub

    ''' <summary>
    ''' Results packets follow the same pattern, storing the file under FileType.JobResults.
    ''' </summary>
    Public Sub New(ByVal ExecutedJobInfo As ExecutingJobInfo_cls, ByVal JobFileInfo As FileInfo)
      Me.New(PaketTyp.JobResults, FileType.JobResults, JobFileInfo)
      Me.ExecutedJobInfo_lp = ExecutedJobInfo
    End Sub

    ''' <summary>
    ''' Mitgabe einer Datei
    ''' </summary>
    ''' <param name="FileInfo"></param>
    ''' <remarks></remarks>
    <System.Obsolete("Use instead: New(PaketTyp, FileType, FileInfo)", True)>
    Public Sub New(ByVal FileInfo As FileInfo)
      ' The Obsolete attribute has its error flag set, so any call site fails to compile; the file
      ' goes in through AddFile under JobZip.
      Me.AddFile(FileType.JobZip, FileInfo)
    End Sub

    ''' <summary>
    ''' Files is freshly created here, so this Add cannot meet a duplicate key.
    ''' </summary>
    Public Sub New(paketTyp As PaketTyp, fileType As FileType, fileInfo As FileInfo)
      Me.PaketType_lp = paketTyp

      Dim fileInformation As New FileInformation_cls(fileType, fileInfo)
      Files.Add(fileType, fileInformation)

    End Sub

    Public Sub New(paketTyp As PaketTyp, fileType As FileType, data As Byte(), file_DPNE As String)
      Me.PaketType_lp = paketTyp

      ' In-memory variant: the given bytes and name are stored with the current local time passed
      ' as the fourth argument.
      Dim fileInformation As New FileInformation_cls(fileType, data, file_DPNE, DateTime.Now)
      Files.Add(fileType, fileInformation)

    End Sub

    Public Sub New(ByVal ErrorInformation As ErrorInformation_cls)
      Me.PaketType_lp = PaketTyp.ErrorInformation
      Me.ErrorInformation_lp = ErrorInformation
    End Sub

    ''' <summary>
    ''' Bare packet carrying only a type, for packet kinds that need no payload field.
    ''' </summary>
    Public Sub New(ByVal PaketType_p As PaketTyp)
      Me.PaketType_lp = PaketType_p
    End Sub

    Public Shared Function GetKeepAlivePacket(Optional message As String = Nothing) As TransportPaket_cls
      Dim keepAlivePacket As New TransportPaket_cls

      keepAlivePacket.PaketType_lp = PaketTyp.KeepAlive
      ' Keep-alive packets always get a non-null message: Nothing and "" both become String.Empty,
      ' so WriteXml emits a Message_lp element for them.
      If Not String.IsNullOrEmpty(message) Then
        keepAlivePacket.Message_lp = message
      Else
        keepAlivePacket.Message_lp = String.Empty
      End If

      Return keepAlivePacket

    End Function

#End Region


#Region "Properties"

    Public ReadOnly Property PaketType As PaketTyp
      Get
        Return PaketType_lp
      End Get
    End Property

    Public ReadOnly Property Command As Command
      Get
        Return Command_lp
      End Get
    End Property

    Public ReadOnly Property HostInfo As HostInfo_cls
      Get
        Return HostInfo_lp
      End Get
    End Property

    Public ReadOnly Property JobToExecute As JobToExecute_cls
      Get
        Return JobToExecute_lp
      End Get
    End Property

    Public ReadOnly Property Message As String
      Get
        Return Message_lp
      End Get
    End Property

    Public ReadOnly Property WaitTimeNew As TimeSpan
      Get
        Return WaitTimeNew_lp
      End Get
    End Property
    ''' <summary>
    ''' XML bridge for the TimeSpan field. The getter yields TimeSpan.ToString text, so 1 h 2 min 3
    ''' s gives "01:02:03", and the setter parses it back with TimeSpan.Parse, which throws on
    ''' unreadable text; WriteXml and ReadXml both go through this property.
    ''' </summary>
    <XmlElement(DataType:="duration", ElementName:="WaitTimeNew_lp")>
    Public Property WaitTimeNew_lpXML() As String
      Get
        Return WaitTimeNew_lp.ToString
      End Get
      Set(ByVal value As String)
        WaitTimeNew_lp = TimeSpan.Parse(value)
      End Set
    End Property

    Public ReadOnly Property ExecutedJobInfo As ExecutingJobInfo_cls
      Get
        Return ExecutedJobInfo_lp
      End Get
    End Property

    Public Sub AddFile(fileType As FileType, fileInfo As FileInfo)

      Dim fileInformation As New FileInformation_cls(fileType, fileInfo)

      ' Unlike the constructors' Files.Add, a second file of the same type overwrites the first
      ' instead of throwing.
      If Me.ContainsFile(fileType) Then
        'Replace existing file information
        Me.Files(fileType) = fileInformation
        Return
      End If

      Me.Files.Add(fileType, fileInformation)

    End Sub

    ''' <summary>
    ''' Enumerates all attached files; callers needing one type should use GetFile or TryGetFile.
    ''' </summary>
    Public Function GetAllFiles() As IEnumerable(Of FileInformation_cls)
      Return Files.Values
    End Function

    ''' <summary>
    ''' On a miss, fileInformation keeps whatever value the caller passed in and False is returned.
    ''' </summary>
    Public Function TryGetFile(fileType As FileType, ByRef fileInformation As FileInformation_cls) As Boolean
      If Me.ContainsFile(fileType) Then
        fileInformation = Me.GetFile(fileType)
        Return True
      End If
      Return False
    End Function

    Public Function GetFile(fileType As FileType) As FileInformation_cls

      ' An absent type yields Nothing, so callers must check the result or use TryGetFile.
      If Me.ContainsFile(fileType) Then
        Return Me.Files(fileType)
      Else
        Return Nothing
      End If

    End Function

    Public Function ContainsFile(fileType As FileType) As Boolean
      Return Me.Files.ContainsKey(fileType)
    End Function

    Public ReadOnly Property ErrorInformation As ErrorInformation_cls
      Get
        Return ErrorInformation_lp
      End Get
    End Property

    Private Shared Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    ' As the serialization is very time-consuming, there is an option to pre-serialze and save the byte array.
    ' Note that this consumes about twice the memory of the packet size as it caches the serialized version.
    ' This is first used by the JobDistributorServer_V2 class where the transport package is serialzed when the job is dispatched but an agent is only available later.
    ' So we serialize immediately and can then check agent availability and send the package as soon as possible as dispatching takes place in a tight concurrent loop.
    Private preparedSerializedByteArray As Byte() = Nothing

    ''' <summary>
    ''' Caches the serialized bytes so later ToByteArray calls skip serialization. The packet must
    ''' be complete first, because nothing clears the cache and later changes such as AddFile do not
    ''' reach the bytes sent. With useAsync False no await runs, so the task is already finished and
    ''' .Result does not block.
    ''' </summary>
    Public Sub PrepareSerializedByteArray()
      Log.Debug("Preparing serialized byte array...")
      Me.preparedSerializedByteArray = Me.ToByteArrayImpl(CancellationToken.None, False).Result
      Log.Debug("Serialized byte array with length of {0} computed and cached.", Me.preparedSerializedByteArray.Length)
    End Sub

    ''' <summary>
    ''' Same caching with awaited stream operations; the field is assigned on whichever thread pool
    ''' thread resumes, so callers should await this before sending.
    ''' </summary>
    Public Async Function PrepareSerializedByteArrayAsync(cancellationToken As CancellationToken) As Task
      Log.Debug("Preparing serialized byte array...")
      Me.preparedSerializedByteArray = Await Me.ToByteArrayImpl(cancellationToken, True).ConfigureAwait(False)
      Log.Debug("Serialized byte array with length of {0} computed and cached.", Me.preparedSerializedByteArray.Length)
    End Function

#End Region


#Region "Serialization Methods"

    ''' <summary>
    ''' Serializes the current transport package to a memory stream.
    ''' Note that this uses synchronous stream operations, see the async version ToByteArrayAsync()
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ToByteArray() As Byte()
      ' Since useAsync is False the task is already complete, so .Result returns at once; failures
      ' surface wrapped in an AggregateException, unlike FromByteArray.
      Return Me.ToByteArrayImpl(CancellationToken.None, False).Result
    End Function

    ''' <summary>
    ''' Serializes the current transport package to a memory stream.
    ''' Note that this calls the methods of the used streams in an async way with ConfigureAwait(False) so awaits may completet on some random threadpool thread.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ToByteArrayAsync(cancellationToken As CancellationToken) As Task(Of Byte())
      Return Me.ToByteArrayImpl(cancellationToken, True)
    End Function

    ''' <summary>
    ''' Returns the cached bytes if prepared; otherwise serializes to XML, rewinds, copies the XML
    ''' in chunks through a GZipStream into a MemoryStream and returns the compressed array.
    ''' useAsync only chooses between Read/Write and their awaited counterparts, and the token is
    ''' observed only on the async path.
    ''' </summary>
    Private Async Function ToByteArrayImpl(
        cancellationToken As CancellationToken,
        useAsync As Boolean
        ) As Task(Of Byte())

      ' The cached array itself is returned, not a copy, so callers must not modify it if the
      ' packet may be sent again.
      If Me.preparedSerializedByteArray IsNot Nothing Then
        Log.Debug("Returning previously prepared serialized byte array of size {0}.", Me.preparedSerializedByteArray.Length)
        Return Me.preparedSerializedByteArray
      End If

      ' serialisieren
      Dim xmlSerializer As New XML_Serialization

      Log.Trace("XML Serializing transport package to memory stream...")
      Using xmlStream = xmlSerializer.serialize(Me)
        Log.Trace("Transport package serialized to memory stream containing XML data with length of {0} bytes.", xmlStream.Length)

        ' Rewinds to the start so the copy loop reads the whole XML regardless of where
        ' serialization left the position.
        xmlStream.Seek(0, SeekOrigin.Begin)

        Log.Trace("Creating zipStream for compressing data...")
        Using zipStream As New MemoryStream

          ' The default GZipStream constructor also closes zipStream on dispose;
          ' MemoryStream.ToArray still works on a closed stream, which the code below relies on.
          Using gzStream As New GZipStream(zipStream, CompressionMode.Compress)
            Log.Trace("Copying {0} bytes from xmlStream into zipStream...", xmlStream.Length)

            ' VB array bounds are upper indices, so this allocates 4097 bytes; buffer.Length is
            ' used throughout, so the extra byte is just part of each chunk.
            Dim buffer(4096) As Byte
            Do
              Dim byteCountRead As Integer
              If useAsync Then
                byteCountRead = Await xmlStream.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(False)
              Else
                byteCountRead = xmlStream.Read(buffer, 0, buffer.Length)
              End If

              ' A zero-byte read marks the end of the XML stream and ends the copy.
              If byteCountRead = 0 Then
                Exit Do
              End If
              If useAsync Then
                Await gzStream.WriteAsync(buffer, 0, byteCountRead, cancellationToken).ConfigureAwait(False)
              Else
                gzStream.Write(buffer, 0, byteCountRead)
              End If
            Loop
          End Using ' Dispose gzStream

          ' This must come after gzStream's End Using, because disposal flushes the final
          ' compressed block and gzip trailer; reading zipStream earlier would give a truncated
          ' archive.
          Log.Trace("Converting compressed stream to a byte array...")
          Dim zippedBytes = zipStream.ToArray
          Log.Trace("Returning {0} bytes.", zippedBytes.Length)

          Return zippedBytes

        End Using ' Dispose zipStream

      End Using ' Dispose xmlStream

    End Function


    ''' <summary>
    ''' With useAsync False no await runs, so the returned task is already complete and GetResult
    ''' does not block.
    ''' </summary>
    Public Shared Function FromByteArray(bytes As Byte()) As TransportPaket_cls
      ' GetResult throws the TransportPaketDeserializationException itself, as awaiting
      ' FromByteArrayAsync does, not wrapped in an AggregateException.
      Return FromByteArrayImpl(bytes, CancellationToken.None, False).GetAwaiter().GetResult()
    End Function

    Public Shared Function FromByteArrayAsync(bytes As Byte(), cancellationToken As CancellationToken) As Task(Of TransportPaket_cls)
      Return FromByteArrayImpl(bytes, cancellationToken, True)
    End Function

    ''' <summary>
    ''' Decompresses the bytes chunk by chunk into xmlStream, rewinds it and deserializes a new
    ''' packet. The whole body sits in one Try, so a Nothing array, corrupt gzip data, malformed XML
    ''' or a cancelled token all reach the caller as TransportPaketDeserializationException wrapping
    ''' the original exception.
    ''' </summary>
    Private Shared Async Function FromByteArrayImpl(
        bytes As Byte(),
        cancellationToken As CancellationToken,
        useAsync As Boolean
        ) As Task(Of TransportPaket_cls)

      Dim deserializedTransportPackage As TransportPaket_cls = Nothing

      Try
        Log.Trace("Creating TranyportPackage from byte array of length {0}. Initializing streams...", bytes.Length)

        Using xmlStream As New MemoryStream()

          Using stream As New MemoryStream(bytes)
            Using gzStream As New GZipStream(stream, CompressionMode.Decompress)
              Log.Trace("Decompressing data...")

              Dim buffer(4096) As Byte
              Do
                Dim byteCountRead As Integer
                If useAsync Then
                  byteCountRead = Await gzStream.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(False)
                Else
                  byteCountRead = gzStream.Read(buffer, 0, buffer.Length)
                End If

                If byteCountRead = 0 Then
                  Exit Do
                End If

                If useAsync Then
                  Await xmlStream.WriteAsync(buffer, 0, byteCountRead, cancellationToken).ConfigureAwait(False)
                Else
                  xmlStream.Write(buffer, 0, byteCountRead)
                End If
              Loop

              ' Rewinds so the deserializer starts at the first byte; xmlStream stays open past
              ' the inner Using blocks until deserialization is done.
              xmlStream.Seek(0, SeekOrigin.Begin)
              Log.Trace("Decompressed data to {0} bytes.", xmlStream.Length)

            End Using 'Dispose gzStream

          End Using 'Dispose stream

          Dim xmlSerializer As New XML_Serialization
          Log.Trace("Deserializing {0} bytes into a new TransportPaket_cls instance.", xmlStream.Length)
          ' A cast failure here is also caught and wrapped by the Catch below.
          deserializedTransportPackage = CType(xmlSerializer.deserialize(xmlStream, GetType(TransportPaket_cls)), TransportPaket_cls)

        End Using 'Dispose xmlStream

        Log.Trace("Returning deserialized TransportPaket_cls instance.")

        Return deserializedTransportPackage

      Catch ex As Exception
        Throw New TransportPaketDeserializationException(ex)
      End Try

    End Function

#End Region


    ''' <summary>
    ''' Compares packet type, command, host info, message, wait time and error information through
    ''' JF_Tools.ObjectsAreEqual, returning False at the first difference; files, job to execute and
    ''' executed job info take no part, so packets differing only there are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

      If obj Is Nothing Then
        Return False
      End If

      If Object.ReferenceEquals(obj, Me) Then
        Return True
      End If

      ' Requires the exact same runtime type, which also guarantees the CType below succeeds.
      If Me.GetType IsNot obj.GetType Then
        Return False
      End If

      Dim p2 As TransportPaket_cls = CType(obj, TransportPaket_cls)

      If Tools.JF_Tools.ObjectsAreEqual(Me.PaketType_lp, p2.PaketType_lp) = False Then
        Return False
      End If
      If Tools.JF_Tools.ObjectsAreEqual(Me.Command_lp, p2.Command_lp) = False Then
        Return False
      End If
      If Tools.JF_Tools.ObjectsAreEqual(Me.HostInfo_lp, p2.HostInfo_lp) = False Then
        Return False
      End If
      If Tools.JF_Tools.ObjectsAreEqual(Me.Message_lp, p2.Message_lp) = False Then
        Return False
      End If
      If Tools.JF_Tools.ObjectsAreEqual(Me.WaitTimeNew_lp, p2.WaitTimeNew_lp) = False Then
        Return False
      End If
      If Tools.JF_Tools.ObjectsAreEqual(Me.ErrorInformation_lp, p2.ErrorInformation_lp) = False Then
        Return False
      End If

      Return True

    End Function


    ''' <summary>
    ''' ToString
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

      'Text zusammensetzen
      Dim description As New StringBuilder

      description.AppendFormat("PaketType={0}: ", Me.PaketType.ToString)

      ' Only the payload matching PaketType is appended, so a 30-second WaitTimeNew packet prints
      ' "PaketType=WaitTimeNew: 00:00:30"; types without a case, such as KeepAlive or JobResults,
      ' print only the prefix.
      Select Case PaketType
        Case PaketTyp.Command
          description.Append(Command_lp.ToString)
        Case PaketTyp.JobToExecute
          description.Append(JobToExecute.ToString & ", ")
        Case PaketTyp.Message
          description.Append(Message_lp.ToString)
        Case PaketTyp.HostInfo
          description.Append(HostInfo_lp.ToString)
        Case PaketTyp.WaitTimeNew
          description.Append(WaitTimeNew_lp.ToString())
        Case PaketTyp.ErrorInformation
          ' Error packets are the only case that guards against a missing payload and against a
          ' missing exception.
          If ErrorInformation_lp IsNot Nothing Then
            If ErrorInformation_lp.ErrorException Is Nothing Then
              description.AppendFormat("{0}", ErrorInformation_lp.ErrorMessage)
            Else
              description.AppendFormat("{0}; Exception: {1}", ErrorInformation_lp.ErrorMessage, ErrorInformation_lp.ErrorException)
            End If
          Else
            description.Append("ErrorInformation Is Nothing!")
          End If

      End Select

      Return description.ToString


    End Function

#Region "IXmlSerializable"


    ''' <summary>
    ''' GetSchema
    ''' </summary>
    ''' <returns>System.Xml.Schema.XmlSchema</returns>
    ''' <remarks></remarks>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
      ' IXmlSerializable expects Nothing here; the XML shape is defined solely by ReadXml and
      ' WriteXml.
      Return Nothing
    End Function


    ''' <summary>
    ''' ReadXml
    ''' </summary>
    ''' <param name="reader_p"></param>
    ''' <remarks></remarks>
    Public Sub ReadXml(ByVal reader_p As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

      ' Serializers are built fresh on each call, one per member type.
      Dim _Command_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(Command))
      Dim _ErrorInformation_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(ErrorInformation_cls))
      Dim _ExecutedJobInfo_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(ExecutingJobInfo_cls))
      Dim _Files_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(SerializableDictionary(Of FileType, FileInformation_cls)))
      Dim _HostInfo_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(HostInfo_cls))
      Dim _JobToExecute_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(JobToExecute_cls))
      Dim _Message_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(String))
      Dim _PaketType_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(PaketTyp))
      Dim _WaitTimeNew_XML_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(String))

      ' An empty packet element leaves every field at its default, with Files still the empty
      ' dictionary from the initializer.
      If reader_p.IsEmptyElement Then
        Return
      End If

      reader_p.Read()
      ' Each pass reads the optional elements in the fixed order WriteXml writes them, then
      ' requires PaketType_lp and WaitTimeNew_lp. ReadStartElement throws if either is absent, so
      ' the order here must match WriteXml; normally one pass consumes the whole packet.
      While (reader_p.NodeType <> System.Xml.XmlNodeType.EndElement)
        ' Deserialize Command_lp
        If (reader_p.IsStartElement("Command_lp")) Then

          reader_p.ReadStartElement("Command_lp")
          Me.Command_lp = CType(_Command_lp_Serializer.Deserialize(reader_p), Command)
          reader_p.ReadEndElement()
        End If

        ' Deserialize ErrorInformation_lp
        If (reader_p.IsStartElement("ErrorInformation_lp")) Then

          reader_p.ReadStartElement("ErrorInformation_lp")
          Me.ErrorInformation_lp = DirectCast(_ErrorInformation_lp_Serializer.Deserialize(reader_p), ErrorInformation_cls)
          reader_p.ReadEndElement()
        End If

        ' Deserialize ExecutedJobInfo_lp
        If (reader_p.IsStartElement("ExecutedJobInfo_lp")) Then

          reader_p.ReadStartElement("ExecutedJobInfo_lp")
          Me.ExecutedJobInfo_lp = DirectCast(_ExecutedJobInfo_lp_Serializer.Deserialize(reader_p), ExecutingJobInfo_cls)
          reader_p.ReadEndElement()
        End If

        ' Deserialize Files
        If (reader_p.IsStartElement("Files")) Then

          reader_p.ReadStartElement("Files")
          ' Replaces the dictionary created by the field initializer.
          Me.Files = DirectCast(_Files_Serializer.Deserialize(reader_p), SerializableDictionary(Of FileType, FileInformation_cls))
          reader_p.ReadEndElement()
        End If

        ' Deserialize HostInfo_lp
        If (reader_p.IsStartElement("HostInfo_lp")) Then

          reader_p.ReadStartElement("HostInfo_lp")
          Me.HostInfo_lp = DirectCast(_HostInfo_lp_Serializer.Deserialize(reader_p), HostInfo_cls)
          reader_p.ReadEndElement()
        End If

        ' Deserialize JobToExecute_lp
        If (reader_p.IsStartElement("JobToExecute_lp")) Then

          reader_p.ReadStartElement("JobToExecute_lp")
          Me.JobToExecute_lp = DirectCast(_JobToExecute_lp_Serializer.Deserialize(reader_p), JobToExecute_cls)
          reader_p.ReadEndElement()
        End If

        ' Deserialize Message_lp
        If (reader_p.IsStartElement("Message_lp")) Then

          reader_p.ReadStartElement("Message_lp")
          Me.Message_lp = CType(_Message_lp_Serializer.Deserialize(reader_p), String)
          reader_p.ReadEndElement()
        End If

        ' Deserialize PaketType_lp
        reader_p.ReadStartElement("PaketType_lp")
        Me.PaketType_lp = CType(_PaketType_lp_Serializer.Deserialize(reader_p), PaketTyp)
        reader_p.ReadEndElement()

        ' Deserialize WaitTimeNew_lp
        reader_p.ReadStartElement("WaitTimeNew_lp")
        ' Goes through WaitTimeNew_lpXML so the text is converted by TimeSpan.Parse.
        Me.WaitTimeNew_lpXML = CType(_WaitTimeNew_XML_Serializer.Deserialize(reader_p), String)
        reader_p.ReadEndElement()

        ' Skips whitespace so the While test sees the packet's closing element.
        reader_p.MoveToContent()
      End While

      ' Consumes the packet's end element, leaving the reader positioned after this packet.
      reader_p.ReadEndElement()

    End Sub


    ''' <summary>
    ''' WriteXml
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <remarks></remarks>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
      ' Elements are written as Command_lp, ErrorInformation_lp, ExecutedJobInfo_lp, Files,
      ' HostInfo_lp, JobToExecute_lp, Message_lp, PaketType_lp, WaitTimeNew_lp, which is the order
      ' ReadXml expects.
      Dim _Command_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(Command))
      Dim _ErrorInformation_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(ErrorInformation_cls))
      Dim _ExecutedJobInfo_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(ExecutingJobInfo_cls))
      Dim _Files_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(SerializableDictionary(Of FileType, FileInformation_cls)))
      Dim _HostInfo_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(HostInfo_cls))
      Dim _JobToExecute_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(JobToExecute_cls))
      Dim _Message_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(String))
      Dim _PaketType_lp_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(PaketTyp))
      Dim _WaitTimeNew_XML_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(String))

      ' Serialize Command_lp
      writer.WriteStartElement("Command_lp")
      ' Command_lp is written unconditionally, while the members below are skipped when Nothing.
      _Command_lp_Serializer.Serialize(writer, Me.Command_lp)
      writer.WriteEndElement()

      ' Serialize ErrorInformation_lp
      If (Not (Me.ErrorInformation_lp) Is Nothing) Then

        writer.WriteStartElement("ErrorInformation_lp")
        _ErrorInformation_lp_Serializer.Serialize(writer, Me.ErrorInformation_lp)
        writer.WriteEndElement()
      End If

      ' Serialize ExecutedJobInfo_lp
      If (Not (Me.ExecutedJobInfo_lp) Is Nothing) Then

        writer.WriteStartElement("ExecutedJobInfo_lp")
        _ExecutedJobInfo_lp_Serializer.Serialize(writer, Me.ExecutedJobInfo_lp)
        writer.WriteEndElement()
      End If

      ' Serialize Files
      If (Not (Me.Files) Is Nothing) Then

        writer.WriteStartElement("Files")
        _Files_Serializer.Serialize(writer, Me.Files)
        writer.WriteEndElement()
      End If

      ' Serialize HostInfo_lp
      If (Not (Me.HostInfo_lp) Is Nothing) Then

        writer.WriteStartElement("HostInfo_lp")
        _HostInfo_lp_Serializer.Serialize(writer, Me.HostInfo_lp)
        writer.WriteEndElement()
      End If

      ' Serialize JobToExecute_lp
      If (Not (Me.JobToExecute_lp) Is Nothing) Then

        writer.WriteStartElement("JobToExecute_lp")
        _JobToExecute_lp_Serializer.Serialize(writer, Me.JobToExecute_lp)
        writer.WriteEndElement()
      End If

      ' Serialize Message_lp
      If (Not (Me.Message_lp) Is Nothing) Then

        writer.WriteStartElement("Message_lp")
        _Message_lp_Serializer.Serialize(writer, Me.Message_lp)
        writer.WriteEndElement()
      End If

      ' Serialize PaketType_lp
      writer.WriteStartElement("PaketType_lp")
      ' Always written because ReadXml requires it on every pass.
      _PaketType_lp_Serializer.Serialize(writer, Me.PaketType_lp)
      writer.WriteEndElement()

      ' Serialize WaitTimeNew_lp
      writer.WriteStartElement("WaitTimeNew_lp")
      ' Always written as text from WaitTimeNew_lpXML; a zero span gives "00:00:00", so ReadXml
      ' always finds this required element.
      _WaitTimeNew_XML_Serializer.Serialize(writer, Me.WaitTimeNew_lpXML)
      writer.WriteEndElement()
    End Sub


#End Region

  End Class

End Namespace
