' Defines serializable data carriers for client communication: an error record, several exception
' types for transport failures, and a job execution record with identity, timing, CPU and memory
' figures. The error record controls its own XML and carries only its message through
' serialization. The job record saves to and loads from an XML file in a job folder through the
' JF_Tools XML helpers. Its TimeSpan fields are hidden from the XML serializer and travel as
' string properties instead. Both data classes override Equals to compare only some of their
' fields.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports VALSALOR.Tools

Namespace ClientCommunication

    ''' <summary>
    ''' Holds an error message and an optional exception, but only the message is written and read
    ''' as XML, so after a round trip ErrorException is Nothing.
    ''' </summary>
    <Serializable()>
    Public Class ErrorInformation_cls
        Implements IXmlSerializable

        Private ErrorMessage_lp As String
        Private ErrorException_lp As Exception
        ''' <summary>
        ''' Wird als Default-Wert in der XMLSerialization verwendet
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(ByVal ErrorMessage As String)
            Me.New(ErrorMessage, Nothing)
        End Sub
        ''' <summary>
        ''' ErrorException must not be Nothing, because its Message is read before the chained
        ''' constructor runs; that Message becomes the stored text.
        ''' </summary>
        Public Sub New(ByVal ErrorException As Exception)
            Me.New(ErrorException.Message, ErrorException)
        End Sub
        Public Sub New(ByVal ErrorMessage As String, ByVal ErrorException As Exception)
            Me.ErrorMessage_lp = ErrorMessage
            Me.ErrorException_lp = ErrorException
        End Sub

        Public ReadOnly Property ErrorMessage() As String
            Get
                Return ErrorMessage_lp
            End Get
        End Property
        Public ReadOnly Property ErrorException() As Exception
            Get
                Return ErrorException_lp
            End Get
        End Property

        ''' <summary>
        ''' Equality looks only at the message text, so two instances with different exceptions but
        ''' the same text are equal. The exact GetType check means an instance of a derived class
        ''' never equals a base instance.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If (obj Is Nothing) Then Return False
            If ReferenceEquals(obj, Me) Then Return True
            If Not Me.GetType Is obj.GetType Then Return False
            Dim other As ErrorInformation_cls = DirectCast(obj, ErrorInformation_cls)
            With other
                Return (JF_Tools.ObjectsAreEqual(Me.ErrorMessage_lp, .ErrorMessage_lp))
            End With
        End Function

        ''' <summary>
        ''' Returning Nothing is the usual result for IXmlSerializable when no inline schema is
        ''' supplied.
        ''' </summary>
        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' The reader arrives positioned on the wrapper element that the outer serializer chose. An
        ''' empty wrapper is consumed and the method returns, leaving the message Nothing.
        ''' </summary>
        Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            Dim xmlSerial As New System.Xml.Serialization.XmlSerializer(GetType(String))

            Dim wasEmpty As Boolean = reader.IsEmptyElement
            reader.Read()
            If wasEmpty Then Return

            ' Each pass expects a child named exactly "Errormessage_lp", matching WriteXml, and
            ' any other child makes ReadStartElement throw. If several such children appear, the
            ' last one wins.
            While (reader.NodeType <> System.Xml.XmlNodeType.EndElement)
                reader.ReadStartElement("Errormessage_lp")
                ' The inner value is itself an element produced by XmlSerializer for String, so a
                ' plain text node here would not deserialize.
                Me.ErrorMessage_lp = CStr(xmlSerial.Deserialize(reader))
                reader.ReadEndElement()
                reader.MoveToContent()
            End While
            ' Consumes the wrapper's end tag so the outer reader continues at the next sibling.
            reader.ReadEndElement()
        End Sub

        ''' <summary>
        ''' The outer serializer has already opened the wrapper element, so only the single child
        ''' element holding the serialized string is written here.
        ''' </summary>
        Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            Dim xmlSerial As New System.Xml.Serialization.XmlSerializer(GetType(String))
            writer.WriteStartElement("Errormessage_lp")
            xmlSerial.Serialize(writer, ErrorMessage_lp)
            writer.WriteEndElement()
        End Sub

    End Class

    ''' <summary>
    ''' Deriving from TimeoutException lets callers that catch TimeoutException also catch this
    ''' receive timeout.
    ''' </summary>
    <Serializable()> Public Class TransportPaketReceiveTimeoutException
        Inherits TimeoutException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

    <Serializable()> Public Class TransportPaketReceiveErrorException
        Inherits ApplicationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    <Serializable()> Public Class TransportAbortedException
        Inherits ApplicationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Always uses the same fixed German message and keeps the real cause as InnerException.
    ''' </summary>
    <Serializable()> Public Class TransportPaketDeserializationException
        Inherits ApplicationException
        Public Sub New(ByVal innerException As Exception)
            MyBase.New("TransportPaket konnte nicht deserialisiert werden!", innerException)
        End Sub
    End Class


    ''' <summary>
    ''' Public fields and properties form the XML shape of a job run. Fields marked XmlIgnore are
    ''' left out of it, and the TimeSpan values are carried by RunTimeXML and CpuTimeXML instead.
    ''' </summary>
    <Serializable()> Public Class ExecutingJobInfo_cls


        Private jobName_lp As String
        Private jobIdentification_sp As String
        Private serialExecutionGroupName_lp As String
        ''' <summary>
        ''' Not part of the XML, so a loaded instance keeps the -1 set by the parameterless
        ''' constructor.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Public JobNumber As Integer
        <System.Xml.Serialization.XmlIgnore()> Public RunTime As TimeSpan

        Private _JobGenerationTimestampUtc As UtcDateTime
        Private _JobSentToJobClientTimestampUtc As UtcDateTime
        ''' <summary>
        ''' Nullable, so a missing server receipt time can be told apart from a real timestamp.
        ''' </summary>
        Private _JobInfoReceivedByJobServerTimestampUtc As Nullable(Of UtcDateTime)

        Public StartTimeLocal As DateTime
        Public StartTimeUTC As UtcDateTime
        Public EndTimeLocal As DateTime
        Public EndTimeUTC As UtcDateTime
        <System.Xml.Serialization.XmlIgnore()> Public CpuTime As TimeSpan
        Public MemoryPrivateBytes As Int64
        Public MemoryPrivateBytesPeak As Int64


        ''' <summary>
        ''' Each new instance gets a fresh GUID as its identification, and -1 marks a job number
        ''' that has not been assigned. A deserialized JobIdentification element overwrites the
        ''' GUID.
        ''' </summary>
        Public Sub New()
            Me.jobIdentification_sp = System.Guid.NewGuid.ToString
            Me.JobNumber = -1
        End Sub
        Public Sub New(ByVal Name As String, _
                       ByVal JobIdentification As String, _
                       ByVal SerialExecutionGroupName As String, _
                       ByVal RunTime As TimeSpan, _
                       ByVal StartTimeLocal As DateTime, _
                       ByVal StartTimeUtc As UtcDateTime, _
                       ByVal EndTimeLocal As DateTime, _
                       ByVal EndTimeUTC As UtcDateTime, _
                       ByVal CpuTime As TimeSpan, _
                       ByVal MemoryPrivateBytes As Int64, _
                       ByVal MemoryPrivateBytesPeak As Int64)
            ' The GUID generated here is replaced at once by the JobIdentification argument. If
            ' that argument is Nothing, JobIdentification then returns "" rather than a GUID.
            Me.jobIdentification_sp = System.Guid.NewGuid.ToString
            Me.JobNumber = -1

            Me.Name = Name
            Me.JobIdentification = JobIdentification
            Me.SerialExecutionGroupName = SerialExecutionGroupName
            Me.RunTime = RunTime
            Me.StartTimeLocal = StartTimeLocal
            Me.StartTimeUTC = StartTimeUtc
            Me.EndTimeLocal = EndTimeLocal
            Me.EndTimeUTC = EndTimeUTC
            Me.CpuTime = CpuTime
            Me.MemoryPrivateBytes = MemoryPrivateBytes
            Me.MemoryPrivateBytesPeak = MemoryPrivateBytesPeak
        End Sub

        ''' <summary>
        ''' The getter maps Nothing to "", so readers never see Nothing, while the setter stores
        ''' Nothing unchanged.
        ''' </summary>
        Property Name() As String
            Get
                Return If(Me.jobName_lp Is Nothing, "", Me.jobName_lp)
            End Get
            Set(value As String)
                Me.jobName_lp = value
            End Set
        End Property
        Property JobIdentification() As String
            Get
                Return If(Me.jobIdentification_sp Is Nothing, "", Me.jobIdentification_sp)
            End Get
            Set(value As String)
                Me.jobIdentification_sp = value
            End Set
        End Property
        Property SerialExecutionGroupName() As String
            Get
                Return If(Me.serialExecutionGroupName_lp Is Nothing, "", Me.serialExecutionGroupName_lp)
            End Get
            Set(value As String)
                Me.serialExecutionGroupName_lp = value
            End Set
        End Property


        ''' <summary>
        ''' TimeSpan.ToString gives the constant format that TimeSpan.Parse reads back. For example,
        ''' a RunTime of 90 seconds is written as "00:01:30" and parsed back to 90 seconds. An
        ''' unparsable value makes the setter throw.
        ''' </summary>
        <System.Xml.Serialization.XmlElement(ElementName:="RunTime", DataType:="duration")> _
            Public Property RunTimeXML() As String
            Get
                Return RunTime.ToString
            End Get
            Set(value As String)
                RunTime = System.TimeSpan.Parse(value)
            End Set
        End Property

        ''' <summary>
        ''' UTC
        ''' gesetzt auf JobServerSeite.
        ''' Der Server überträgt den Auftrag zum Jobclient.
        ''' Wird darin übergeben.
        ''' </summary>
        Property JobGenerationTimestampUtc() As UtcDateTime
            Get
                Return Me._JobGenerationTimestampUtc
            End Get
            Set(value As UtcDateTime)
                Me._JobGenerationTimestampUtc = value
            End Set
        End Property
        ''' <summary>
        ''' UTC
        ''' gesetzt auf JobClientSeite
        ''' wenn der Client den Auftrag erhält.
        ''' wird an den Server übermittelt
        ''' </summary>
        Property JobSentToJobClientTimestampUtc() As UtcDateTime
            Get
                Return Me._JobSentToJobClientTimestampUtc
            End Get
            Set(value As UtcDateTime)
                Me._JobSentToJobClientTimestampUtc = value
            End Set
        End Property
        ''' <summary>
        ''' UTC
        ''' gesetzt auf JObServerSeite
        ''' Wird vom Server genutzt, um 
        ''' Download-Zeiten zu berechnen
        ''' </summary>
        Property JobInfoReceivedByJobServerTimestampUtc() As Nullable(Of UtcDateTime)
            Get
                Return Me._JobInfoReceivedByJobServerTimestampUtc
            End Get
            Set(value As Nullable(Of UtcDateTime))
                Me._JobInfoReceivedByJobServerTimestampUtc = value
            End Set
        End Property

        ''' <summary>
        ''' Carries CpuTime through XML in the same way as RunTimeXML, for example a CPU time of 2.5
        ''' seconds as "00:00:02.5000000".
        ''' </summary>
        <System.Xml.Serialization.XmlElement(ElementName:="CpuTime", DataType:="duration")> _
        Public Property CpuTimeXML() As String
            Get
                Return CpuTime.ToString
            End Get
            Set(value As String)
                CpuTime = System.TimeSpan.Parse(value)
            End Set
        End Property

#Region "Save & Load JobInfo in JobFolder"
        ''' <summary>
        ''' Resolves the fixed info file name inside the given folder and then loads from that path.
        ''' </summary>
        Shared Function LoadFromFile(ByVal JobFolder As DirectoryInfo) As ExecutingJobInfo_cls
            Return LoadFromFile(XmlDPNE_Get(JobFolder))

        End Function

        ''' <summary>
        ''' Any failure, such as a missing file, an access error or invalid XML, returns Nothing, so
        ''' callers must check for Nothing before using the result.
        ''' </summary>
        Shared Function LoadFromFile(ByVal JobInformationFileDPNE As String) As ExecutingJobInfo_cls
            Try
                Return JF_Tools.ObjectFromXml(Of ExecutingJobInfo_cls)(File.ReadAllText(JobInformationFileDPNE))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Sub WriteToFile(ByVal JobFolder As DirectoryInfo)
            WriteToFile(XmlDPNE_Get(JobFolder))
        End Sub

        ''' <summary>
        ''' Exceptions are swallowed, so a failed write leaves no signal and any earlier file may
        ''' remain in place.
        ''' </summary>
        Sub WriteToFile(ByVal JobInformationFileDPNE As String)
            Try
                File.WriteAllText(JobInformationFileDPNE, JF_Tools.ObjectToXml(Of ExecutingJobInfo_cls)(Me))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Every job folder uses the same file name, so saving and loading a given folder always
        ''' refer to the same file.
        ''' </summary>
        Private Shared Function XmlDPNE_Get(ByVal JobFolder As DirectoryInfo) As String
            Return Path.Combine(JobFolder.FullName, "zzJobExecutionInfo.xml")
        End Function
#End Region

        ''' <summary>
        ''' Only name, run time, CPU time and both memory figures are compared. Identification, job
        ''' number, start and end times and the timestamps are ignored, so two runs with different
        ''' GUIDs but the same name and figures are equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If (obj Is Nothing) Then Return False
            If ReferenceEquals(obj, Me) Then Return True
            If Not Me.GetType Is obj.GetType Then Return False
            Dim other As ExecutingJobInfo_cls = DirectCast(obj, ExecutingJobInfo_cls)
            With other
                If Not JF_Tools.ObjectsAreEqual(Me.Name, .Name) Then Return False
                If Not JF_Tools.ObjectsAreEqual(Me.RunTime, .RunTime) Then Return False
                If Not JF_Tools.ObjectsAreEqual(Me.CpuTime, .CpuTime) Then Return False
                If Not JF_Tools.ObjectsAreEqual(Me.MemoryPrivateBytes, .MemoryPrivateBytes) Then Return False
                If Not JF_Tools.ObjectsAreEqual(Me.MemoryPrivateBytesPeak, .MemoryPrivateBytesPeak) Then Return False
                Return True
            End With
        End Function


    End Class

End Namespace
