' Describes one job to run as a serializable object: which package it belongs to, what executable
' to start with which arguments, credentials, window mode and extra data. It also records
' timestamps, an exit code and a running time. The constructors form a chain in which each
' overload calls the one with one parameter fewer and then sets its extra field, so every instance
' starts from the defaults of the parameterless constructor. Two jobs count as equal when their
' package names match, whatever the other fields hold. A separate immutable class reports byte
' progress for a transfer as counts and a percentage.
Imports System.Xml.Serialization
Imports VALSALOR.Tools

Namespace ClientCommunication

    ''' <summary>
    ''' Marked Serializable for runtime serialization, while the XmlIgnore and XmlElement attributes
    ''' further down shape how XmlSerializer writes the same object.
    ''' </summary>
    <System.Serializable()> _
    Public Class JobToExecute_cls
        Private JobPaketName_lp As String

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor, and every other overload chains
        ''' here, so these defaults hold for every instance before any caller or deserializer
        ''' assigns fields.
        ''' </summary>
        Public Sub New()
            ' The identification starts as the text of Guid.Empty until a caller assigns a real
            ' one.
            JobIdentification = System.Guid.Empty.ToString()
            SerialExecutionGroupName = Nothing
            ' The timestamp is taken when the object is built; during XML deserialization the
            ' stored value then overwrites it.
            JobGenerationTimestampUtc = DateTime.UtcNow
            JobWindowMode_lp = WindowMode.NotSpecified
            ' DateTime.MinValue remains here until a caller sets the property.
            ReceivedByJobClientTimeLocal = DateTime.MinValue
        End Sub

        ''' <summary>
        ''' This chain fills fields cumulatively: the seven-argument overload runs the six-, four-
        ''' and three-argument ones first, so each level only adds its own field.
        ''' </summary>
        Public Sub New(ByVal JobPaketName As String, ByVal ResourcePoints_p As Integer, ByVal ExecuteFileName As String)
            Me.New()
            Me.JobPaketName_lp = JobPaketName
            Me.ExecuteFileName_lp = ExecuteFileName
            Me.ResourcePoints_lp = ResourcePoints_p
        End Sub

        Public Sub New(ByVal JobPaketName As String, ByVal ResourcePoints_p As Integer, ByVal ExecuteFileName As String, ByVal ExecuteArguments As String)
            Me.New(JobPaketName, ResourcePoints_p, ExecuteFileName)
            Me.ExecuteArguments_lp = ExecuteArguments
        End Sub

        Public Sub New(ByVal JobPaketName As String, ByVal ResourcePoints_p As Integer, ByVal ExecuteFileName As String, ByVal ExecuteArguments As String, ByVal UserName As String, ByVal Password As String)
            Me.New(JobPaketName, ResourcePoints_p, ExecuteFileName, ExecuteArguments)
            Me.UserName_lp = UserName
            Me.Password_lp = Password
        End Sub

        Public Sub New(ByVal JobPaketName As String, ByVal ResourcePoints_p As Integer, ByVal ExecuteFileName As String, ByVal ExecuteArguments As String, ByVal UserName As String, ByVal Password As String, ByVal AdditionalData As String)
            Me.New(JobPaketName, ResourcePoints_p, ExecuteFileName, ExecuteArguments, UserName, Password)
            Me.AdditionalData_lp = AdditionalData
        End Sub

        Public Property JobPaketName() As String
            Get
                Return JobPaketName_lp
            End Get
            Set(ByVal value As String)
                JobPaketName_lp = value
            End Set
        End Property

        Private _JobIdentification As String
        Public Property JobIdentification() As String
            Get
                Return _JobIdentification
            End Get
            Set(ByVal value As String)
                _JobIdentification = value
            End Set
        End Property

        Private _SerialExecutionGroupName As String
        Public Property SerialExecutionGroupName() As String
            Get
                Return _SerialExecutionGroupName
            End Get
            Set(ByVal value As String)
                _SerialExecutionGroupName = value
            End Set
        End Property

        Private _JobGenerationTimestampUtc As UtcDateTime
        Public Property JobGenerationTimestampUtc() As UtcDateTime
            Get
                Return _JobGenerationTimestampUtc
            End Get
            Set(ByVal value As UtcDateTime)
                _JobGenerationTimestampUtc = value
            End Set
        End Property


        ''' <summary>
        ''' No constructor sets this Nullable field, so it stays Nothing until it is assigned.
        ''' </summary>
        Private _JobSentToJobClientTimestampUtc As Nullable(Of UtcDateTime)
        Public Property JobSentToJobClientTimestampUtc() As Nullable(Of UtcDateTime)
            Get
                Return _JobSentToJobClientTimestampUtc
            End Get
            Set(ByVal value As Nullable(Of UtcDateTime))
                _JobSentToJobClientTimestampUtc = value
            End Set
        End Property

        Private ResourcePoints_lp As Integer
        Public Property ResourcePoints() As Integer
            Get
                Return ResourcePoints_lp
            End Get
            Set(ByVal value As Integer)
                ResourcePoints_lp = value
            End Set
        End Property

        Private ExecuteFileName_lp As String
        Public Property ExecuteFileName() As String
            Get
                Return ExecuteFileName_lp
            End Get
            Set(ByVal value As String)
                ExecuteFileName_lp = value
            End Set
        End Property

        Private ExecuteArguments_lp As String
        Public Property ExecuteArguments() As String
            Get
                Return ExecuteArguments_lp
            End Get
            Set(ByVal value As String)
                ExecuteArguments_lp = value
            End Set
        End Property

        Private JobWindowMode_lp As WindowMode
        Public Property JobWindowMode() As WindowMode
            Get
                Return JobWindowMode_lp
            End Get
            Set(ByVal value As WindowMode)
                JobWindowMode_lp = value
            End Set
        End Property


        Private UserName_lp As String
        Public Property UserName() As String
            Get
                Return UserName_lp
            End Get
            Set(ByVal value As String)
                UserName_lp = value
            End Set
        End Property

        Private Password_lp As String
        Public Property Password() As String
            Get
                Return Password_lp
            End Get
            Set(ByVal value As String)
                Password_lp = value
            End Set
        End Property

        Private AdditionalData_lp As String
        Public Property AdditionalData() As String
            Get
                Return AdditionalData_lp
            End Get
            Set(ByVal value As String)
                AdditionalData_lp = value
            End Set
        End Property


        Private _ReceivedByJobClientTimeLocal As DateTime
        Public Property ReceivedByJobClientTimeLocal() As DateTime
            Get
                Return _ReceivedByJobClientTimeLocal
            End Get
            Set(ByVal value As DateTime)
                _ReceivedByJobClientTimeLocal = value
            End Set
        End Property

        ''' <summary>
        ''' Left at the Integer default of 0 until a caller assigns the process result.
        ''' </summary>
        Private ExitCode_lp As Integer
        Public Property ExitCode() As Integer
            Get
                Return ExitCode_lp
            End Get
            Set(ByVal value As Integer)
                ExitCode_lp = value
            End Set
        End Property

        <XmlIgnore()> _
        Private RunningTimeSpan_lp As TimeSpan
        ''' <summary>
        ''' XmlSerializer skips this TimeSpan property; the value is written and read only through
        ''' RunningTimeSpanXML below.
        ''' </summary>
        <XmlIgnore()> _
        Public Property RunningTimeSpan() As TimeSpan
            Get
                Return RunningTimeSpan_lp
            End Get
            Set(ByVal value As TimeSpan)
                RunningTimeSpan_lp = value
            End Set
        End Property

        ''' <summary>
        ''' The getter writes TimeSpan.ToString, so 1 hour 30 minutes becomes "01:30:00". The setter
        ''' parses that text back with TimeSpan.Parse, so text that does not parse throws during
        ''' deserialization instead of being ignored.
        ''' </summary>
        <XmlElement("RunningTimeSpan", DataType:="duration")> _
        Public Property RunningTimeSpanXML() As String
            Get
                Return RunningTimeSpan.ToString()
            End Get
            Set(ByVal value As String)
                RunningTimeSpan = TimeSpan.Parse(value)
            End Set
        End Property


        ''' <summary>
        ''' Explicit values fix the numbers used when the enum is stored. NotSpecified is 0, which
        ''' is also what the parameterless constructor selects.
        ''' </summary>
        Public Enum WindowMode
            NotSpecified = 0
            Normal = 1
            Minimized = 2
            Hidden = 3
        End Enum

        ''' <summary>
        ''' The checks run in a fixed order: Nothing gives False, the same reference gives True, and
        ''' any other runtime type, including a subclass, gives False. Only after those checks does
        ''' the comparison go to the package name through JF_Tools.ObjectsAreEqual.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If (System.Object.ReferenceEquals(obj, Me)) Then
                Return True
            End If

            If Not (Me.[GetType]() Is obj.[GetType]()) Then
                Return False
            End If

            ' The cast cannot fail here, because the exact type match was already checked above.
            Dim other As JobToExecute_cls = DirectCast(obj, JobToExecute_cls)
            ' Only the package name takes part, so jobs with the same package but different
            ' executables or arguments are equal.
            Return JF_Tools.ObjectsAreEqual(Me.JobPaketName_lp, other.JobPaketName_lp)
        End Function

        ''' <summary>
        ''' A package "Build" with file "make.exe" gives "Build:make.exe". VB's &amp; operator
        ''' treats Nothing as an empty string, so a job without a package name gives ":make.exe".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return JobPaketName & ":" & ExecuteFileName
        End Function

    End Class


    ''' <summary>
    ''' An immutable snapshot of transfer progress, because both counts are fixed in the constructor
    ''' and exposed read-only.
    ''' </summary>
    Public Class SendAndReceiveProgress
        Private BytesTotal_lp As Integer
        Private BytesCompleted_lp As Integer
        ''' <summary>
        ''' The counts are stored without checks, so a completed count larger than the total gives a
        ''' percentage above 100.
        ''' </summary>
        Public Sub New(ByVal bytesTotal As Integer, ByVal bytesCompleted As Integer)
            Me.BytesTotal_lp = bytesTotal
            Me.BytesCompleted_lp = bytesCompleted
        End Sub

        Public ReadOnly Property BytesTotal() As Integer
            Get
                Return BytesTotal_lp
            End Get
        End Property

        Public ReadOnly Property BytesCompleted() As Integer
            Get
                Return BytesCompleted_lp
            End Get
        End Property
        Public ReadOnly Property PercentCompleted() As Single
            Get
                ' 100.0 makes the product floating point, so no byte count can overflow it. The
                ' division is floating point too: 512 of 2048 gives 25.0. A BytesTotal of 0 returns
                ' Infinity, or NaN when nothing is completed, and never throws.
                Return (100.0 * BytesCompleted_lp) / BytesTotal_lp
            End Get
        End Property
    End Class
End Namespace
