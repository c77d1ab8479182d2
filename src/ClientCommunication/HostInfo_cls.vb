' Holds a serializable snapshot of one host's state (identity, client mode, timestamps, running
' and waiting jobs, CPU and RAM figures, load windows and drives) and turns those figures into
' status results. Most members are plain properties over private fields, but local time, time zone
' and runtime duration are stored as strings for XML and converted on each read.
' CPUUtilizationResultGet and MemoryUsageResultGet read the SystemLoad windows and
' JobClientRuntimeDuration, so those must be filled first, and the memory check also rewrites
' freeRamMB. Shared helpers look up a pending-reboot registry key through reflection and start
' shutdown.exe to schedule or abort a restart. The nested SystemLoad_cls groups Min/Max/Avg
' figures for CPU and free RAM per time window.
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.IO
Imports System.Diagnostics
Imports System.ComponentModel

Namespace ClientCommunication

    ''' <summary>
    ''' represents System Info on any host running one or more instances of JobClient 
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class HostInfo_cls

        Private HostName_lp As String
        Private HostDnsName_lp As String
        Private JobClientMode_lp As ClientMode
        ''' <summary>
        ''' Kept as a sortable "s" string rather than a DateTime. The DateTimeLocal property
        ''' converts in both directions, and Equals compares this string, so two times that differ
        ''' only in fractions of a second compare equal.
        ''' </summary>
        Private DateTimeLocal_lp As String
        Private DateTimeUTC_lp As DateTime
        Private JobClientInstanceNumber_lp As Integer
        ''' <summary>
        ''' May be Nothing. The ExecutingJobsCurrent getter substitutes an empty array, while Equals
        ''' compares this raw field.
        ''' </summary>
        Private ExecutingJobsCurrent_lp As ExecutingJobInfo_cls()
        Private WaitingForExecutionJobsCurrent_lp As ExecutingJobInfo_cls()
        Private CpuCoreCountAll_lp As Integer
        Private CpuMaxClockSpeed_lp As Integer
        Private CpuCoreCountPhysical_lp As Integer
        Private PhysicalProcessorCount_lp As Integer
        ''' <summary>
        ''' Filled by the caller. MemoryUsageResultGet replaces it with the 60-second average
        ''' whenever that average gives a one-minute usage between 0 and 100 percent.
        ''' </summary>
        Private freeRamMB_lp As Single
        Private RamSizeMB_lp As Single
        ''' <summary>
        ''' The five window fields are plain holders. The result methods read the CPU and FreeRamMB
        ''' averages of the 60-second, 5-minute and 15-minute windows, so those three must be set
        ''' before either method runs. The 10-second and 10-minute windows are only carried along
        ''' and compared in Equals.
        ''' </summary>
        Private SystemLoadTotalLast10Seconds_lp As SystemLoad_cls
        Private SystemLoadTotalLast60Seconds_lp As SystemLoad_cls
        Private SystemLoadTotalLast5Minutes_lp As SystemLoad_cls
        Private SystemLoadTotalLast10Minutes_lp As SystemLoad_cls
        Private SystemLoadTotalLast15Minutes_lp As SystemLoad_cls
        ''' <summary>
        ''' Written only through the RebootRequired property. CheckIfRebootIsRequired is Shared and
        ''' returns its answer without touching this field, so a caller has to copy the result here.
        ''' </summary>
        Private RebootRequired_lp As Boolean

#Region "Public Properties"

        ''' <summary>
        ''' Returns a fixed full path that starts with the hive name. CheckIfRebootIsRequired opens
        ''' the same key by a path relative to the local-machine hive instead.
        ''' </summary>
        ReadOnly Property RebootRegKey As String
            Get
                Return "Computer\HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired"
            End Get
        End Property

        ''' <summary>
        ''' HostName LP
        ''' </summary>
        ''' <remarks></remarks>
        Property HostName As String
            Get
                Return HostName_lp
            End Get
            Set(ByVal value As String)
                HostName_lp = value
            End Set
        End Property
        ''' <summary>
        ''' HostDnsName LP, collected from current Thread Context
        ''' </summary>
        ''' <remarks></remarks>
        Property HostDnsName As String
            Get
                Return HostDnsName_lp
            End Get
            Set(ByVal value As String)
                HostDnsName_lp = value
            End Set
        End Property
        ''' <summary>
        ''' JobClientMode_lp LP
        ''' </summary>
        ''' <remarks></remarks>
        Property JobClientMode As ClientMode
            Get
                Return JobClientMode_lp
            End Get
            Set(ByVal value As ClientMode)
                JobClientMode_lp = value
            End Set
        End Property
        ''' <summary>
        ''' Each read parses the stored string. A never-set field holds Nothing, Parse throws, and
        ''' the getter returns the fallback date from the Catch instead of failing. A write keeps
        ''' whole seconds only, so 14:03:27.850 reads back as 14:03:27. The "s" format carries no
        ''' Kind, so the value parses back as Unspecified.
        ''' </summary>
        Property DateTimeLocal As DateTime
            Get
                Try
                    Return DateTime.Parse(DateTimeLocal_lp)
                Catch ex As Exception
                    Return #1900-01-01#
                End Try
            End Get
            Set(ByVal value As DateTime)
                DateTimeLocal_lp = value.ToString("s")
            End Set
        End Property
        Property DateTimeUTC As DateTime
            Get
                Return DateTimeUTC_lp
            End Get
            Set(ByVal value As DateTime)
                DateTimeUTC_lp = value
            End Set
        End Property
        ''' <summary>
        ''' this Property is solely here for correct xml serialization of the paren Property
        ''' it should not be used anywhere else
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <EditorBrowsable(EditorBrowsableState.Never)>
        <XmlElement("JobClientTimeZoneInfo")>
        Property JobClientTimeZoneSerialized As String
        ''' <summary>
        ''' Written only by the JobClientTimeZoneInfo setter, or by deserialization of its own
        ''' element. It is "" when the zone was set to Nothing.
        ''' </summary>
        Property JobClientTimeZoneId As String
        ''' <summary>
        ''' Excluded from XML, because the zone travels as the string in
        ''' JobClientTimeZoneSerialized, written under the element name JobClientTimeZoneInfo. Each
        ''' read builds a new TimeZoneInfo from that string, and an empty or unreadable string
        ''' yields Nothing.
        ''' </summary>
        <XmlIgnore>
        Property JobClientTimeZoneInfo As TimeZoneInfo
            Get
                Try
                    Return TimeZoneInfo.FromSerializedString(JobClientTimeZoneSerialized)
                Catch
                    Return Nothing
                End Try
            End Get
            Set(ByVal value As TimeZoneInfo)
                ' Assigning Nothing stores "" in both properties, which the getter then turns back
                ' into Nothing.
                JobClientTimeZoneSerialized = If(value?.ToSerializedString(), "")
                JobClientTimeZoneId = If(value?.Id, "")
            End Set
        End Property
        Property JobClientInstanceNumber As Integer
            Get
                Return JobClientInstanceNumber_lp
            End Get
            Set(ByVal value As Integer)
                JobClientInstanceNumber_lp = value
            End Set
        End Property
        ''' <summary>
        ''' CurrentVersion collected ServerProvidedResources
        ''' </summary>
        Property ServerProvidedResourcesCurrentVersionTimestamp As DateTime?
        ''' <summary>
        ''' Never returns Nothing: an unset field reads as an empty array. ExecutingJobsCurrentN and
        ''' ToString rely on this when they take Length and loop over the jobs.
        ''' </summary>
        Property ExecutingJobsCurrent As ExecutingJobInfo_cls()
            Get
                Return If(ExecutingJobsCurrent_lp, Array.Empty(Of ExecutingJobInfo_cls)())
            End Get
            Set(ByVal value As ExecutingJobInfo_cls())
                ExecutingJobsCurrent_lp = value
            End Set
        End Property
        ''' <summary>
        ''' Uses the same empty-array substitution as ExecutingJobsCurrent, so callers can loop over
        ''' it without a null check.
        ''' </summary>
        Property WaitingForExecutionJobsCurrent As ExecutingJobInfo_cls()
            Get
                Return If(WaitingForExecutionJobsCurrent_lp, Array.Empty(Of ExecutingJobInfo_cls)())
            End Get
            Set(ByVal value As ExecutingJobInfo_cls())
                WaitingForExecutionJobsCurrent_lp = value
            End Set
        End Property


        ''' <summary>
        ''' Created with each instance, so rules can be added without a null check unless a caller
        ''' assigns Nothing.
        ''' </summary>
        Property JobControlActivStatusList As List(Of JobMgrActivStatusRule_cls) = New List(Of JobMgrActivStatusRule_cls)


        ''' <summary>
        ''' Hostcpu.NumberOfLogicalProcessors; cpu core count including hyper-threading etc
        ''' </summary>
        ''' <remarks></remarks>
        Property CpuCoreCountAll As Integer
            Get
                Return CpuCoreCountAll_lp
            End Get
            Set(ByVal value As Integer)
                CpuCoreCountAll_lp = value
            End Set
        End Property
        ''' <summary>
        ''' Hostcpu.MaxClockSpeed
        ''' </summary>
        ''' <remarks></remarks>
        Property CpuMaxClockSpeed As Integer
            Get
                Return CpuMaxClockSpeed_lp
            End Get
            Set(ByVal value As Integer)
                CpuMaxClockSpeed_lp = value
            End Set
        End Property
        ''' <summary>
        ''' Hostcpu.NumberOfCores; cpu core count
        ''' </summary>
        ''' <remarks></remarks>
        Property CpuCoreCountPhysical As Integer
            Get
                Return CpuCoreCountPhysical_lp
            End Get
            Set(ByVal value As Integer)
                CpuCoreCountPhysical_lp = value
            End Set
        End Property
        Property PhysicalProcessorCount As Integer
            Get
                Return PhysicalProcessorCount_lp
            End Get
            Set(ByVal value As Integer)
                PhysicalProcessorCount_lp = value
            End Set
        End Property

        Property freeRamMB As Single
            Get
                Return freeRamMB_lp
            End Get
            Set(ByVal value As Single)
                freeRamMB_lp = value
            End Set
        End Property
        ''' <summary>
        ''' Must be above zero before MemoryUsageResultGet runs. That method divides by this value,
        ''' and CInt throws on the infinity or NaN that a zero divisor produces.
        ''' </summary>
        Property RamSizeMB As Single
            Get
                Return RamSizeMB_lp
            End Get
            Set(ByVal value As Single)
                RamSizeMB_lp = value
            End Set
        End Property

        ''' <summary>
        ''' List of cpu utilization and System FreeRam statistics for last 10 [sec], [min]
        ''' </summary>
        ''' <remarks></remarks>
        Property SystemLoadTotalLast10Seconds As SystemLoad_cls
            Get
                Return SystemLoadTotalLast10Seconds_lp
            End Get
            Set(ByVal value As SystemLoad_cls)
                SystemLoadTotalLast10Seconds_lp = value
            End Set
        End Property
        ''' <summary>
        ''' List of cpu utilization and System FreeRam statistics for last 60 [sec], [min]
        ''' </summary>
        ''' <remarks></remarks>
        Property SystemLoadTotalLast60Seconds As SystemLoad_cls
            Get
                Return SystemLoadTotalLast60Seconds_lp
            End Get
            Set(ByVal value As SystemLoad_cls)
                SystemLoadTotalLast60Seconds_lp = value
            End Set
        End Property
        ''' <summary>
        ''' List of cpu utilization and System FreeRam statistics for last 5 [sec], [min]
        ''' </summary>
        ''' <remarks></remarks>
        Property SystemLoadTotalLast5Minutes As SystemLoad_cls
            Get
                Return SystemLoadTotalLast5Minutes_lp
            End Get
            Set(ByVal value As SystemLoad_cls)
                SystemLoadTotalLast5Minutes_lp = value
            End Set
        End Property
        ''' <summary>
        ''' List of cpu utilization and System FreeRam statistics for last 10 [sec], [min]
        ''' </summary>
        ''' <remarks></remarks>
        Property SystemLoadTotalLast10Minutes As SystemLoad_cls
            Get
                Return SystemLoadTotalLast10Minutes_lp
            End Get
            Set(ByVal value As SystemLoad_cls)
                SystemLoadTotalLast10Minutes_lp = value
            End Set
        End Property
        ''' <summary>
        ''' List of cpu utilization and System FreeRam statistics for last 15 [sec], [min]
        ''' </summary>
        ''' <remarks></remarks>
        Property SystemLoadTotalLast15Minutes As SystemLoad_cls
            Get
                Return SystemLoadTotalLast15Minutes_lp
            End Get
            Set(ByVal value As SystemLoad_cls)
                SystemLoadTotalLast15Minutes_lp = value
            End Set
        End Property
        ''' <summary>
        ''' Created with each instance, so every HostInfo_cls starts with its own empty drive
        ''' collection.
        ''' </summary>
        Property LocalDrives As JobManagerCSLib.HostDrive.HostDrivesInfo_cls = New JobManagerCSLib.HostDrive.HostDrivesInfo_cls
        Property RebootRequired As Boolean
            Get
                Return RebootRequired_lp
            End Get
            Set(ByVal value As Boolean)
                RebootRequired_lp = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only, so XmlSerializer skips it. Each read opens the System Up Time counter and
        ''' disposes it afterwards. The first NextValue of a fresh counter can return 0, so the
        ''' second sample is the one converted to a TimeSpan.
        ''' </summary>
        ReadOnly Property UpTime As TimeSpan
            Get

                Using pc As New PerformanceCounter("System", "System Up Time")
                    pc.NextValue()
                    Return TimeSpan.FromSeconds(pc.NextValue())
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Recomputed from the clock and a new counter read on every access, so two reads can
        ''' differ slightly. Like UpTime it is read-only and not serialized.
        ''' </summary>
        ReadOnly Property LastReboot_DT As DateTime
            Get
                Return DateTime.Now.Subtract(UpTime)
            End Get
        End Property

        ''' <summary>
        ''' Summary of JobClient timespan which is calculated on property get
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <XmlIgnore>
        Property JobClientRuntimeDuration As TimeSpan
            Get
                ' Parses the xs:duration text on each read, so the string must hold a duration in
                ' that format. For example, a setter call with 90 minutes stores "PT1H30M", which
                ' reads back as 01:30:00.
                Return Xml.XmlConvert.ToTimeSpan(JobClientRuntimeDuration_String)
            End Get
            Set(ByVal value As TimeSpan)
                JobClientRuntimeDuration_String = Xml.XmlConvert.ToString(value)
            End Set
        End Property

        ''' <summary>
        ''' Summary of JobClient timespan which is calculated on property get
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)>
        Property JobClientRuntimeDuration_String As String



        ''' <summary>
        ''' Checks the registry if reboot is required.
        ''' </summary>
        ''' <returns>true if required</returns>
        Public Shared Function CheckIfRebootIsRequired() As Boolean
            ' Returns True only if a subkey named RebootRequired exists under this local-machine
            ' key, matched in any letter case. The registry is read on every call.
            Dim subKeyNames = GetSubKeyNames("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update")

            Return subKeyNames.Any(Function(x) x.Equals("RebootRequired", StringComparison.InvariantCultureIgnoreCase))
        End Function

        ''' <summary>
        ''' Opens the local-machine hive in the chosen registry view, then opens keyPath read-only
        ''' (the False argument). It returns that key's subkey names, or an empty array when the
        ''' reflected call does not yield a String().
        ''' </summary>
        Private Shared Function GetSubKeyNames(keyPath As String, Optional force32BitHive As Boolean = False) As String()
            ' To avoid implicit dependency on Microsoft.Win32.Registry, it is resolved and used at runtime.
            ' Two ways to access any architecture: mono/64bit and .NET 4 or newer
            ' RegistryView.Default doesn't allow access to 64-bit registry on 32-bit Windows
            ' Mono does not work with non-default RegistryViews

            ' Re-implementing Microsoft.Win32.RegistryKey.GetSubKeyNames in order to avoid Microsoft.Win32.Registry assembly reference
            Const registryViewWOW6432 As Integer = 512
            ' 256 and 512 match RegistryView.Registry64 and Registry32. The 64-bit view is picked
            ' whenever the helper reports a 64-bit operating system and force32BitHive is False,
            ' so a 32-bit process still reads the native key.
            Const registryViewWOW6464 As Integer = 256
            Dim view As Integer = If(force32BitHive, registryViewWOW6432, If(VALSALOR.Tools.JF_Tools_OS.OsInfo.Is64BitOperatingSystem(), registryViewWOW6464, registryViewWOW6432))

            ' Both RegistryKey objects are disposed by Using. OpenSubKey is looked up by its
            ' (String, Boolean) signature so the overload taking a writable flag is the one
            ' invoked.
            Using key = GetTypeByName("Microsoft.Win32.RegistryKey", "mscorlib", "Microsoft.Win32.Registry").GetMethod("OpenBaseKey").Invoke(Nothing, {CInt(Microsoft.Win32.RegistryHive.LocalMachine), view}),
                subKey = key.GetType().GetMethod("OpenSubKey", {GetType(String), GetType(Boolean)}).Invoke(key, (New Object() {keyPath, False}))

                Return If(TryCast(subKey.GetType().GetMethod("GetSubKeyNames").Invoke(subKey, Array.Empty(Of Object)()), String()), Array.Empty(Of String)())
            End Using
        End Function

        ''' <summary>
        ''' Tries each assembly name in order and stops at the first one that resolves. For
        ''' RegistryKey the order is mscorlib, then Microsoft.Win32.Registry, then the bare name.
        ''' Type.GetType returns Nothing instead of throwing for an unknown name, which is what lets
        ''' the loop move on to the next candidate.
        ''' </summary>
        Private Shared Function GetTypeByName(typeName As String, ParamArray assemblyNames As String()) As Type
            For Each assemblyName In assemblyNames
                Dim retVal = GetTypeByNameAndAssembly(typeName, assemblyName)

                If retVal IsNot Nothing Then Return retVal
            Next

            ' Make a last try with the Fully Qualified Type Name (this Type name is included in all Fully Quantified Assembly Names)
            Return GetTypeByNameAndAssembly(typeName)
        End Function

        ''' <summary>
        ''' Builds an assembly-qualified name such as "Microsoft.Win32.RegistryKey, mscorlib". With
        ''' an empty assemblyName the bare type name is passed on, which Type.GetType resolves only
        ''' in the calling assembly and the core library.
        ''' </summary>
        Private Shared Function GetTypeByNameAndAssembly(
                typeName As String,
                Optional assemblyName As String = "") As Type

            Dim fullyQualifiedTypeName = typeName

            If Not String.IsNullOrEmpty(assemblyName) Then fullyQualifiedTypeName &= String.Format(", {0}", assemblyName)

            Return Type.GetType(fullyQualifiedTypeName)
        End Function



        ''' <summary>
        ''' Builds the message that shutdown.exe shows and starts it to restart this machine after
        ''' TimeToWait. The cancel hint depends on HostRoleType_p, and a role without a Case gets
        ''' only the first three lines. Any exception from building or starting the process is
        ''' caught and discarded, so the caller gets no signal whether a restart was scheduled.
        ''' </summary>
        Public Shared Sub RebootComputer(TimeToWait As TimeSpan, HostRoleType_p As HostRoleType)

            ' shutdown.exe is addressed by its full path in the system folder, so the PATH
            ' variable plays no part in which program runs.
            Dim JF_ProcessStartInfo_lc As New ProcessStartInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "shutdown.exe"))
            Dim comment As String

            comment = $"Reboot of current Computer [{Environment.MachineName}] " & Environment.NewLine

            ' The text shows TotalSeconds with any fraction, while the /t argument below is
            ' rounded by CInt with halves to even. So 90.5 seconds is shown as 90.5 but passed as
            ' 90, and 91.5 is passed as 92.
            comment = comment & $"will be done in {TimeToWait.TotalSeconds.ToString} [sec] " & Environment.NewLine
            comment = comment & "to cancel reboot " & Environment.NewLine

            Select Case HostRoleType_p
                Case HostRoleType.JobServer
                    comment = comment & "please click on 'Cancel Reboot' Button in the JobServer->JobControl"
                Case HostRoleType.JobClient
                    comment = comment & "please activate JobClient CMD Window and press c Button"
            End Select


            Try

                ' /r restarts, /f closes running applications without asking, /t is the delay in
                ' seconds, /c is the text shown to users. TotalSeconds is a Double, so it is
                ' rounded to whole seconds: "90.5" or "90,5" would be rejected.
                Dim ArgumentsCmd = $"/r /f /t {CInt(TimeToWait.TotalSeconds)} /c ""{comment}"""

                JF_ProcessStartInfo_lc.Arguments = ArgumentsCmd
                JF_ProcessStartInfo_lc.CreateNoWindow = False
                ' Going through the shell with a normal window shows shutdown.exe's own output to
                ' a user at this machine.
                JF_ProcessStartInfo_lc.UseShellExecute = True
                JF_ProcessStartInfo_lc.WindowStyle = ProcessWindowStyle.Normal
                JF_ProcessStartInfo_lc.WorkingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.System)

                Process.Start(JF_ProcessStartInfo_lc)
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Runs shutdown.exe /a, which aborts a restart scheduled by RebootComputer while its /t
        ''' delay is still counting down. As in RebootComputer, errors from starting the process are
        ''' discarded.
        ''' </summary>
        Public Shared Sub RebootComputerCancel()

            Dim JF_ProcessStartInfo_lc As New ProcessStartInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "shutdown.exe"))

            Try
                JF_ProcessStartInfo_lc.Arguments = $"/a"
                JF_ProcessStartInfo_lc.CreateNoWindow = False
                JF_ProcessStartInfo_lc.UseShellExecute = True
                JF_ProcessStartInfo_lc.WindowStyle = ProcessWindowStyle.Normal
                JF_ProcessStartInfo_lc.WorkingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Process.Start(JF_ProcessStartInfo_lc)
            Catch ex As Exception
            End Try

        End Sub


#End Region

#Region "Ctor"
        ''' <summary>
        ''' Every new instance starts with the local time zone, including instances XmlSerializer
        ''' creates before assigning values. If the XML carries a zone string, deserialization then
        ''' overwrites this one.
        ''' </summary>
        Sub New()
            JobClientTimeZoneInfo = TimeZoneInfo.Local
        End Sub
#End Region

#Region "Enums"

        ''' <summary>
        ''' Stored in JobClientMode and printed by name in ToString, for example
        ''' "ClientMode=FinishAndPause".
        ''' </summary>
        Enum ClientMode
            Automatic
            FinishAndQuit
            FinishAndPause
            FinishAndReboot
            Test
            Pause
            Debug
            TestAndDebug
            [Break]
        End Enum

#End Region

#Region "LowerProperties"

        ''' <summary>
        ''' Counts through the property, not the field, so an unset job list gives 0 rather than
        ''' throwing.
        ''' </summary>
        ReadOnly Property ExecutingJobsCurrentN As Long
            Get
                Return Convert.ToInt64(ExecutingJobsCurrent.Length)
            End Get
        End Property
#End Region

#Region "Equals"
        ''' <summary>
        ''' Compares a subset of fields: host name, client mode, the stored local-time string, UTC
        ''' time, instance number, running jobs, core count, all five load windows and runtime
        ''' duration. DNS name, waiting jobs, RAM figures, drives, reboot flag and time zone do not
        ''' affect the result. The runtime types must match exactly, so a derived-type instance
        ''' never equals a base instance.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            If ReferenceEquals(obj, Me) Then
                Return True
            End If

            If Not Me.GetType() Is obj.GetType Then
                Return False
            End If

            Dim other As HostInfo_cls = CType(obj, HostInfo_cls)
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.HostName_lp, other.HostName_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.JobClientMode_lp, other.JobClientMode_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.DateTimeLocal_lp, other.DateTimeLocal_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.DateTimeUTC_lp, other.DateTimeUTC_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.JobClientInstanceNumber_lp, other.JobClientInstanceNumber_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.ExecutingJobsCurrent_lp, other.ExecutingJobsCurrent_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.CpuCoreCountAll, other.CpuCoreCountAll_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.SystemLoadTotalLast10Seconds_lp, other.SystemLoadTotalLast10Seconds_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.SystemLoadTotalLast60Seconds_lp, other.SystemLoadTotalLast60Seconds_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.SystemLoadTotalLast5Minutes_lp, other.SystemLoadTotalLast5Minutes_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.SystemLoadTotalLast10Minutes_lp, other.SystemLoadTotalLast10Minutes_lp) Then
                Return False
            End If
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.SystemLoadTotalLast15Minutes_lp, other.SystemLoadTotalLast15Minutes_lp) Then
                Return False
            End If
            ' Goes through the property, so both instances parse their duration strings here, and
            ' each string must hold a valid duration.
            If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.JobClientRuntimeDuration, other.JobClientRuntimeDuration) Then
                Return False
            End If
            Return True
        End Function
#End Region

        ''' <summary>
        ''' Produces one line of Name=value; pairs, for example
        ''' HostName=H1;ClientMode=Automatic;...;CurrentExecutingJobs=2/JobA/JobB;CpuCureCount=8;RamSizeMB=16384;
        ''' The job part is the count followed by each job name after a slash. DateTimeLocal goes
        ''' through its getter, so an unset value prints the fallback date.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim HostInfoSB_lc As New System.Text.StringBuilder()
            Dim ExecutingJobsCurrentSB_lc As New System.Text.StringBuilder()
            ExecutingJobsCurrentSB_lc.Append(ExecutingJobsCurrent.Length)
            For Each JobInstance_lc As ExecutingJobInfo_cls In ExecutingJobsCurrent
                ExecutingJobsCurrentSB_lc.Append("/").Append(JobInstance_lc.Name)
            Next

            HostInfoSB_lc.Append("HostName=").Append(HostName).Append(";"c)
            HostInfoSB_lc.Append("ClientMode=").Append(JobClientMode.ToString).Append(";"c)
            HostInfoSB_lc.Append("DateTimeLocal=").Append(DateTimeLocal.ToString).Append(";"c)
            HostInfoSB_lc.Append("DateTimeUTC=").Append(DateTimeUTC.ToString).Append(";"c)
            HostInfoSB_lc.Append("CurrentExecutingJobs=").Append(ExecutingJobsCurrentSB_lc.ToString).Append(";"c)
            HostInfoSB_lc.Append("CpuCureCount=").Append(CpuCoreCountAll.ToString).Append(";"c)
            HostInfoSB_lc.Append("RamSizeMB=").Append(RamSizeMB.ToString).Append(";"c)

            Return HostInfoSB_lc.ToString
        End Function


        ''' <summary>
        ''' Passes the CPU averages of the 60-second, 5-minute and 15-minute windows, together with
        ''' this instance's runtime, to CPUUtilizationResultCompute. All three windows must be set
        ''' and the runtime string must parse.
        ''' </summary>
        Public Function CPUUtilizationResultGet(HostCPUUtilizationSettings_Obj_p As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationSettings_cls) As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResult_cls

            Return CPUUtilizationResultCompute(HostCPUUtilizationSettings_Obj_p,
                                              CPUUtilizationLast60Sec_p:=SystemLoadTotalLast60Seconds.CPU.Average,
                                              CPUUtilizationLast5Min_p:=SystemLoadTotalLast5Minutes.CPU.Average,
                                              CPUUtilizationLast15Min_p:=SystemLoadTotalLast15Minutes.CPU.Average,
                                              JobClientRuntimeDuration_p:=JobClientRuntimeDuration)

        End Function

        ''' <summary>
        ''' Shared, so a caller that has only a one-minute figure can classify it. Leaving
        ''' CPUUtilizationLast5Min_p at -1 skips both longer windows, and the 15-minute value is
        ''' then ignored even if passed. An omitted runtime is TimeSpan.Zero, so a passed 5-minute
        ''' value still prints as "~".
        ''' </summary>
        Public Shared Function CPUUtilizationResultCompute(HostCPUUtilizationSettings_Obj_p As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationSettings_cls,
                                                           CPUUtilizationLast60Sec_p As Double,
                                                           Optional CPUUtilizationLast5Min_p As Double = -1,
                                                           Optional CPUUtilizationLast15Min_p As Double = -1,
                                                           Optional JobClientRuntimeDuration_p As TimeSpan = Nothing) As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResult_cls

            Try
                Dim HostCPUUtilizationResult_Obj_lc As New JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResult_cls()

                ' CInt rounds halves to even, so 63.5 becomes 64 and 62.5 becomes 62. All three
                ' cases below compare this rounded integer.
                HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min =
                CInt(CPUUtilizationLast60Sec_p)
                If Not CPUUtilizationLast5Min_p = -1 Then
                    HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last5Min =
                    CInt(CPUUtilizationLast5Min_p)

                    HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last15Min =
                    CInt(CPUUtilizationLast15Min_p)
                End If

                ' With CheckOK=50 and CheckERR=80: 49 is OK, 50 through 80 is WRN because the To
                ' range includes both ends, and 81 is ERR. A value of 64 gives "64% Utilization,
                ' Result:WRN:betw 50%-80%".
                Select Case HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min
                    Case Is < HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckOK
                        HostCPUUtilizationResult_Obj_lc.Status = JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResultEnum.OK
                        HostCPUUtilizationResult_Obj_lc.Message_Result = String.Format("{0,2}% Utilization, Result:{1}:<{2,2}%",
                                         HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min,
                                         HostCPUUtilizationResult_Obj_lc.Status,
                                         HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckOK)
                    Case HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckOK To _
                                    HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckERR
                        HostCPUUtilizationResult_Obj_lc.Status = JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResultEnum.WRN
                        HostCPUUtilizationResult_Obj_lc.Message_Result = String.Format("{0,2}% Utilization, Result:{1}:betw {2,2}%-{3,2}%",
                                                             HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min,
                                                             HostCPUUtilizationResult_Obj_lc.Status,
                                                             HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckOK,
                                                             HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckERR)
                    Case Is > HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckERR
                        HostCPUUtilizationResult_Obj_lc.Status = JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResultEnum.ERR
                        HostCPUUtilizationResult_Obj_lc.Message_Result = String.Format("{0,2}% Utilization, Result:{1}:>{2,2}%",
                                                                                    HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min,
                                                                                    HostCPUUtilizationResult_Obj_lc.Status,
                                                                                    HostCPUUtilizationSettings_Obj_p.CpuUtilizationCheckERR)
                End Select

                ' A window the client has not yet run long enough to fill prints as "~", padded to
                ' width 2. After 7 minutes with 64, 40 and 35 the text is "64%(1m) 40%(5m)
                ' ~%(15m)".
                If Not CPUUtilizationLast5Min_p = -1 Then
                    ' for first 5 minutes we do not show last5min
                    Dim LastFiveMinutesStr As String = HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last5Min.ToString()
                    If JobClientRuntimeDuration_p < New TimeSpan(0, 5, 0) Then
                        LastFiveMinutesStr = "~"
                    End If
                    Dim LastFifteenMinutesStr As String = HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last15Min.ToString()
                    If JobClientRuntimeDuration_p < New TimeSpan(0, 15, 0) Then
                        LastFifteenMinutesStr = "~"
                    End If

                    HostCPUUtilizationResult_Obj_lc.Message_Usage = String.Format("{0,2}%(1m) {1,2}%(5m) {2,2}%(15m)",
                                                             HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min,
                                                             LastFiveMinutesStr,
                                                             LastFifteenMinutesStr)
                Else
                    ' Without the longer windows only the one-minute percent is shown,
                    ' right-aligned to width 2, so 7 prints as " 7%".
                    HostCPUUtilizationResult_Obj_lc.Message_Usage = String.Format("{0,2}%",
                                                             HostCPUUtilizationResult_Obj_lc.CPUUtilizationAverage_Last1Min)
                End If

                Return HostCPUUtilizationResult_Obj_lc
            Catch ex As Exception
                ' Rethrows the caught exception unchanged, so callers see the original exception
                ' and its stack.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Turns free RAM into used-percent figures for the current sample and the three windows,
        ''' classifies free megabytes against the settings, and builds the result and usage
        ''' messages. It needs RamSizeMB above zero, the 60-second, 5-minute and 15-minute windows
        ''' set, and a parseable runtime string. It also writes freeRamMB on this instance.
        ''' </summary>
        Public Function MemoryUsageResultGet(HostMemoryUsageSettings_Obj_p As JobManagerCSLib.HostSystemUsage.HostMemoryUsageSettings_cls) As JobManagerCSLib.HostSystemUsage.HostMemoryUsageResult_cls

            Try
                Dim HostMemoryUsageResult_lc As New JobManagerCSLib.HostSystemUsage.HostMemoryUsageResult_cls()

                ' With 16000 MB total and 4000 MB free this gives 100 - CInt(25) = 75 percent
                ' used.
                HostMemoryUsageResult_lc.MemoryUsageAverage_Current =
                100 - CInt(freeRamMB * 100 / RamSizeMB)
                ' A window average is used only when it lies above 0 and at most RamSizeMB. Zero,
                ' negative or larger-than-total values mark that window as -1, and -1 appears as
                ' is in the usage text.
                If (SystemLoadTotalLast60Seconds.FreeRamMB.Average > 0 And
                   SystemLoadTotalLast60Seconds.FreeRamMB.Average <= RamSizeMB) Then
                    HostMemoryUsageResult_lc.MemoryUsageAverage_Last1Min =
                    100 - CInt(SystemLoadTotalLast60Seconds.FreeRamMB.Average * 100 / RamSizeMB)
                Else
                    HostMemoryUsageResult_lc.MemoryUsageAverage_Last1Min = -1
                End If
                If (SystemLoadTotalLast5Minutes.FreeRamMB.Average > 0 And
                   SystemLoadTotalLast5Minutes.FreeRamMB.Average <= RamSizeMB) Then
                    HostMemoryUsageResult_lc.MemoryUsageAverage_Last5Min =
                    100 - CInt(SystemLoadTotalLast5Minutes.FreeRamMB.Average * 100 / RamSizeMB)
                Else
                    HostMemoryUsageResult_lc.MemoryUsageAverage_Last5Min = -1
                End If
                If (SystemLoadTotalLast15Minutes.FreeRamMB.Average > 0 And
                   SystemLoadTotalLast15Minutes.FreeRamMB.Average <= RamSizeMB) Then
                    HostMemoryUsageResult_lc.MemoryUsageAverage_Last15Min =
                    100 - CInt(SystemLoadTotalLast15Minutes.FreeRamMB.Average * 100 / RamSizeMB)
                Else
                    HostMemoryUsageResult_lc.MemoryUsageAverage_Last15Min = -1
                End If

                ' When the one-minute figure is valid, the 60-second average free RAM replaces the
                ' current sample on this instance. Both the classification below and later reads
                ' of freeRamMB then see the average. A -1 keeps the sample.
                If (HostMemoryUsageResult_lc.MemoryUsageAverage_Last1Min >= 0 AndAlso
                   HostMemoryUsageResult_lc.MemoryUsageAverage_Last1Min <= 100) Then
                    Me.freeRamMB = SystemLoadTotalLast60Seconds.FreeRamMB.Average
                End If

                ' Classifies free megabytes, where more is better. With CheckOK=2000 and
                ' CheckERR=1000: 2500 is OK, 1000 through 2000 inclusive is WRN, and 900 is ERR. A
                ' WRN message lists the OK threshold first, as in "1500mb free memory,
                ' Result:WRN:betw 2000mb-1000mb".
                Select Case Me.freeRamMB
                    Case Is > HostMemoryUsageSettings_Obj_p.MemoryUsageCheckOK
                        HostMemoryUsageResult_lc.Status = JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.OK
                        HostMemoryUsageResult_lc.Message_Result = String.Format("{0}mb free memory, Result:{1}:>{2}mb",
                                    Math.Round(Me.freeRamMB),
                                    HostMemoryUsageResult_lc.Status,
                                    HostMemoryUsageSettings_Obj_p.MemoryUsageCheckOK)
                    Case HostMemoryUsageSettings_Obj_p.MemoryUsageCheckERR To _
                            HostMemoryUsageSettings_Obj_p.MemoryUsageCheckOK
                        HostMemoryUsageResult_lc.Status = JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.WRN
                        HostMemoryUsageResult_lc.Message_Result = String.Format("{0}mb free memory, Result:{1}:betw {2}mb-{3}mb",
                                    Math.Round(Me.freeRamMB),
                                    HostMemoryUsageResult_lc.Status,
                                    HostMemoryUsageSettings_Obj_p.MemoryUsageCheckOK,
                                    HostMemoryUsageSettings_Obj_p.MemoryUsageCheckERR)
                    Case Is < HostMemoryUsageSettings_Obj_p.MemoryUsageCheckERR
                        HostMemoryUsageResult_lc.Status = JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.ERR
                        HostMemoryUsageResult_lc.Message_Result = String.Format("{0}mb free memory, Result:{1}:<{2}mb",
                                                                                Math.Round(Me.freeRamMB),
                                                                                HostMemoryUsageResult_lc.Status,
                                                                                HostMemoryUsageSettings_Obj_p.MemoryUsageCheckERR)
                End Select

                ' Unlike CPUUtilizationResultCompute, this takes the runtime from this instance,
                ' and the current and one-minute figures are always printed as numbers. After 20
                ' minutes with 75, 74, -1 and 70 the text is "75%(curr) 74%(1m) -1%(5m) 70%(15m)".
                Dim LastFiveMinutesStr As String = HostMemoryUsageResult_lc.MemoryUsageAverage_Last5Min.ToString()
                If JobClientRuntimeDuration < New TimeSpan(0, 5, 0) Then
                    LastFiveMinutesStr = "~"
                End If
                Dim LastFifteenMinutesStr As String = HostMemoryUsageResult_lc.MemoryUsageAverage_Last15Min.ToString()
                If JobClientRuntimeDuration < New TimeSpan(0, 15, 0) Then
                    LastFifteenMinutesStr = "~"
                End If

                HostMemoryUsageResult_lc.Message_Usage = String.Format("{0,2}%(curr) {1,2}%(1m) {2,2}%(5m) {3,2}%(15m)",
                                                             HostMemoryUsageResult_lc.MemoryUsageAverage_Current,
                                                             HostMemoryUsageResult_lc.MemoryUsageAverage_Last1Min,
                                                             LastFiveMinutesStr,
                                                             LastFifteenMinutesStr)

                Return HostMemoryUsageResult_lc
            Catch ex As Exception
                ' Rethrows unchanged, so a division or conversion error reaches the caller with
                ' its original stack.
                Throw
            End Try
        End Function


        ''' <summary>
        ''' This class has been created in order to 
        ''' collect a given number of valid System Load values
        ''' and return from this collections Min, Max, Avg value
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()>
        Public Class SystemLoad_cls

            ''' <summary>
            ''' Public fields and the empty constructor let XmlSerializer write and rebuild the
            ''' pair. After the empty constructor both fields are Nothing, and the outer result
            ''' methods read .Average from them, so they must be filled before use.
            ''' </summary>
            Public CPU As MinMaxAvg_cls
            Public FreeRamMB As MinMaxAvg_cls


            Public Sub New()

            End Sub
            Public Sub New(
                CPU As MinMaxAvg_cls,
                FreeRamMB As MinMaxAvg_cls
            )
                Me.CPU = CPU
                Me.FreeRamMB = FreeRamMB
            End Sub

#Region "Equals"
            ''' <summary>
            ''' Equal only when the runtime types match exactly and both CPU and FreeRamMB compare
            ''' equal through the shared helper. A window's CPU and RAM figures therefore count as
            ''' one unit in the outer Equals.
            ''' </summary>
            Public Overrides Function Equals(ByVal obj As Object) As Boolean
                If obj Is Nothing Then
                    Return False
                End If
                If ReferenceEquals(obj, Me) Then
                    Return True
                End If

                If Not Me.GetType() Is obj.GetType Then
                    Return False
                End If

                Dim other As SystemLoad_cls = CType(obj, SystemLoad_cls)
                If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.CPU, other.CPU) Then
                    Return False
                End If
                If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.FreeRamMB, other.FreeRamMB) Then
                    Return False
                End If
                Return True
            End Function
#End Region


            ''' <summary>
            ''' Holds three Single figures for one measure over a window. The outer result methods
            ''' read only Average, while Equals compares all three.
            ''' </summary>
            <Serializable()>
            Public Class MinMaxAvg_cls
                Public Minimum As Single
                Public Maximum As Single
                Public Average As Single

                Public Sub New()

                End Sub
                Public Sub New(
                    Minimum As Single,
                    Maximum As Single,
                    Average As Single
                    )
                    Me.Minimum = Minimum
                    Me.Maximum = Maximum
                    Me.Average = Average
                End Sub

#Region "Equals"
                ''' <summary>
                ''' Equal only when the runtime types match exactly and Minimum, Maximum and Average
                ''' each compare equal through the shared helper.
                ''' </summary>
                Public Overrides Function Equals(ByVal obj As Object) As Boolean
                    If obj Is Nothing Then
                        Return False
                    End If
                    If ReferenceEquals(obj, Me) Then
                        Return True
                    End If

                    If Not Me.GetType() Is obj.GetType Then
                        Return False
                    End If

                    Dim other As MinMaxAvg_cls = CType(obj, MinMaxAvg_cls)
                    If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.Minimum, other.Minimum) Then
                        Return False
                    End If
                    If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.Maximum, other.Maximum) Then
                        Return False
                    End If
                    If Not VALSALOR.Tools.JF_Tools.ObjectsAreEqual(Me.Average, other.Average) Then
                        Return False
                    End If
                    Return True
                End Function
#End Region


            End Class

        End Class


    End Class

End Namespace
