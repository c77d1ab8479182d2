' Describes one rule that sets a job-control status (Activ, Inactiv and so on) for the job
' controllers whose names match a pattern list, and optionally names a mail configuration. Visible
' properties appear in a property grid in two categories, sorted through PropertySorter by their
' PropertyOrder values; runtime-only fields are hidden with Browsable(False). LikeName decides
' whether a given name is covered by the rule. InfoStringGet turns the rule and the last known
' host and time into a multi-line report. XMLTextGet and XMLTextToObject convert the rule to and
' from XML text.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports VALSALOR.Tools.OrderedPropertyGrid
Imports VALSALOR.Tools

<Serializable()>
<TypeConverter(GetType(PropertySorter))>
Public Class JobMgrActivStatusRule_cls
    ''' <summary>
    ''' Category names used to group the grid properties; the two constants split the status
    ''' settings from the mail settings.
    ''' </summary>
    Private Const Cat01_JobMgrActivStatus As String = "JobMgr Activ Status Config"
    Private Const Cat02_JobMgrActivStatusEMail As String = "JobMgr Activ Status EMail Config"

    ''' <summary>
    ''' JobMgr Status Table Identificator
    ''' </summary>
    ''' <remarks></remarks>
    Private _JobMgrTblId As String = ""

    ''' <summary>
    ''' Order for the "Job Packet Class Rules"
    ''' </summary>
    ''' <remarks></remarks>
    Private _Order As Integer = 0


    ''' <summary>
    ''' Hidden from the property grid; the value is set in code, not by the user.
    ''' </summary>
    <Browsable(False)>
    Public Property JobMgrTblId() As String
        Get
            Return _JobMgrTblId
        End Get
        Set(ByVal value As String)
            _JobMgrTblId = value
        End Set
    End Property

    <Browsable(False)>
    Public Property Order() As Integer
        Get
            Return _Order
        End Get
        Set(ByVal value As Integer)
            _Order = value
        End Set
    End Property

    ''' <summary>
    ''' Rule is activ, ued if conditions should be checked
    ''' or not
    ''' </summary>
    ''' <remarks></remarks>
    Private _IsActiv As Boolean = True
    ''' <summary>
    ''' Display names carry "01".."08" prefixes and PropertyOrder values 10..80; Description is "03"
    ''' with order 30, so it shows between Rule Name and Type.
    ''' </summary>
    <DisplayName("01 - Rule is activ")>
    <Description("defines the rule is activ or not (default: true)")>
    <Category(Cat01_JobMgrActivStatus)>
    <PropertyOrder(10)>
    Public Property IsActiv() As Boolean
        Get
            Return _IsActiv
        End Get
        Set(ByVal value As Boolean)
            _IsActiv = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the Rule
    ''' </summary>
    ''' <remarks></remarks>
    Private _RuleName As String = ""
    <DisplayName("02 - Rule Name")>
    <Description("defines the name of this rule")>
    <Category(Cat01_JobMgrActivStatus)>
    <PropertyOrder(20)>
    Public Property RuleName() As String
        Get
            Return _RuleName
        End Get
        Set(ByVal value As String)
            _RuleName = value
        End Set
    End Property

    ''' <summary>
    ''' Type of the JobControlActivStatus
    ''' </summary>
    ''' <remarks></remarks>
    Private _Type As JobMgrActivStatusTypeEnum = JobMgrActivStatusTypeEnum.UNK
    <DisplayName("04 - Type")>
    <Description("defines the type of the job control active status")>
    <Category(Cat01_JobMgrActivStatus)>
    <PropertyOrder(40)>
    Public Property Type() As JobMgrActivStatusTypeEnum
        Get
            Return _Type
        End Get
        Set(ByVal value As JobMgrActivStatusTypeEnum)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the JobControlActivStatus
    ''' It might be possible that you want to match 
    ''' multiple job controllers
    ''' </summary>
    ''' <remarks></remarks>
    Private _Name_lp As String = ""
    <DisplayName("05 - Type Name")>
    <Description("defines the name of the job control type, you can define multiple names seperated with ; and you can use wildcards (*)" & _
                 vbCrLf & _
                 "you can also use environment variables" & vbCrLf & _
                 "Example: plm-host-01;%ComputerName%;job-host-*" & vbCrLf & _
                 "Hint...: if Type Name is set to #Current# then the name will automatically be set to the current job packet settings")>
    <Category(Cat01_JobMgrActivStatus)>
    <PropertyOrder(50)>
    Public Property Name() As String
        Get
            ' Reading returns Name_lp passed through StringEnvironValuesGet, while the setter
            ' keeps the text exactly as typed, so stored text and read value can differ.
            Return StringEnvironValuesGet(Name_lp)
        End Get
        Set(ByVal value As String)
            Name_lp = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the raw pattern text that the public Name property reads through and writes to.
    ''' </summary>
    Private Property Name_lp() As String
        Get
            Return _Name_lp
        End Get
        Set(ByVal value As String)
            _Name_lp = value
        End Set
    End Property

    ''' <summary>
    ''' defines the status
    ''' </summary>
    ''' <remarks></remarks>
    Private _Status As JobMgrActivStatusEnum = JobMgrActivStatusEnum.UNK
    <DisplayName("06 - Status")>
    <Description("defines the status Of the job control that should be set")>
    <Category(Cat01_JobMgrActivStatus)>
    <PropertyOrder(60)>
    Public Property Status() As JobMgrActivStatusEnum
        Get
            Return _Status
        End Get
        Set(ByVal value As JobMgrActivStatusEnum)
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' defines a Description
    ''' </summary>
    ''' <remarks></remarks>
    Private _Description As String = ""
    <DisplayName("03 - Description")>
    <Description("defines a description / note, that will be displayed In the JobServer at JobControlInfo")>
    <Category(Cat01_JobMgrActivStatus)>
    <PropertyOrder(30)>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' defines the last time, the result classifcation was matched
    ''' </summary>
    ''' <remarks></remarks>
    Private _TimeStamp As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Defaults to DateTime.MinValue until set; the parameterized constructors set it to the
    ''' current local time.
    ''' </summary>
    <Browsable(False)>
    Public Property TimeStamp() As DateTime
        Get
            Return _TimeStamp
        End Get
        Set(ByVal value As DateTime)
            _TimeStamp = value
        End Set
    End Property

    ''' <summary>
    ''' defines the last jobpacket, that matched this 
    ''' result classification
    ''' </summary>
    ''' <remarks></remarks>
    Private _JobPacketName As String = ""
    <Browsable(False)>
    Public Property JobPacketName() As String
        Get
            Return _JobPacketName
        End Get
        Set(ByVal value As String)
            _JobPacketName = value
        End Set
    End Property


    ''' <summary>
    ''' defines the reason of the job status change
    ''' </summary>
    ''' <remarks></remarks>
    Private _Reason As String = ""
    <Browsable(False)>
    Public Property Reason() As String
        Get
            Return _Reason
        End Get
        Set(ByVal value As String)
            _Reason = value
        End Set
    End Property

    ''' <summary>
    ''' defines the mail subject
    ''' </summary>
    ''' <remarks></remarks>
    Private _MailSubject As String = ""
    <Browsable(False)>
    Public Property MailSubject() As String
        Get
            Return _MailSubject
        End Get
        Set(ByVal value As String)
            _MailSubject = value
        End Set
    End Property


    ''' <summary>
    ''' Defines that the resulting EMail should be sent
    ''' </summary>
    ''' <remarks></remarks>
    Private _SendEMail As Boolean = False
    <DisplayName("07 - Send EMail")>
    <Description("defines if an EMail should be send when this JobMgr Activ State Rule is executed")>
    <Category(Cat02_JobMgrActivStatusEMail)>
    <PropertyOrder(70)>
    Public Property SendEMail() As Boolean
        Get
            Return _SendEMail
        End Get
        Set(ByVal value As Boolean)
            _SendEMail = value
        End Set
    End Property


    ''' <summary>
    ''' defines the email config that should be used for sending EMails
    ''' </summary>
    ''' <remarks></remarks>
    Private _EMailConfiguration As String = ""
    ''' <summary>
    ''' The Editor attribute opens JobManagerMailConfigsEditor_cls, a drop-down filled from its
    ''' shared JobManagerMailConfigs list; closing it without choosing keeps the current value.
    ''' </summary>
    <DisplayName("08 - EMail Configuration")>
    <Description("defines the EMail Configuration which should be used for sendig EMails")>
    <Category(Cat02_JobMgrActivStatusEMail)>
    <PropertyOrder(80)>
    <Editor(GetType(JobManagerMailConfigsEditor_cls), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property EMailConfiguration() As String
        Get
            Return _EMailConfiguration
        End Get
        Set(ByVal value As String)
            _EMailConfiguration = value
        End Set
    End Property

    ''' <summary>
    ''' checks if name.like(Str_p)
    ''' </summary>
    ''' <param name="text_p"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LikeName(ByVal text_p As String) As Boolean
        ' Splits the expanded Name on ";" and drops empty parts, so "a;;b" yields "a" and "b"; an
        ' empty Name gives no parts and the method returns False.
        For Each nameTmp In Name.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            ' Both sides are lower-cased first, so the IsLike test ignores case; e.g. "JOB-HOST-7"
            ' is tested as "job-host-7" against the pattern "job-host-*".
            If text_p.ToLower.IsLike(nameTmp.ToLower) Then Return True
            ' For JobRulesViaProcessGroup only, a suffix match also counts: "group\plm-host-01"
            ' ends with "plm-host-01" and returns True.
            If Me.Type = JobMgrActivStatusTypeEnum.JobRulesViaProcessGroup And text_p.ToLower.EndsWith(nameTmp.ToLower) Then
                Return True
            End If
        Next
        Return False
    End Function


#Region "ToString"
    ''' <summary>
    ''' A non-empty RuleName wins, e.g. "Rule: Nightly"; otherwise type, expanded name, status and
    ''' description are listed.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not String.IsNullOrEmpty(RuleName) Then
            Return "Rule: " & RuleName
        Else
            Return String.Format("Type:[{0}] Name:[{1}] Status:[{2}] Description:[{3}]", _
                                Type.ToString, Name, Status.ToString, Description)
        End If
    End Function
#End Region


#Region "HostName Temp"
    ''' <summary>
    ''' Remember the host and time from the last InfoStringGet call on this instance, so later calls
    ''' can reuse them.
    ''' </summary>
    Private _HostNameTemp As String = ""
    Private Property HostNameTemp() As String
        Get
            Return _HostNameTemp
        End Get
        Set(ByVal value As String)
            _HostNameTemp = value
        End Set
    End Property
    Private _TimeStampTemp As DateTime
    Private Property TimeStampTemp() As DateTime
        Get
            Return _TimeStampTemp
        End Get
        Set(ByVal value As DateTime)
            _TimeStampTemp = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Example: a call with ("host-a", t) stores both; a later call with ("#Current#",
    ''' DateTime.MinValue) reports host-a and t again.
    ''' </summary>
    Public Function InfoStringGet(ByVal HostName_p As String, ByVal TimeStamp_p As DateTime) As String
        Dim Info As String = ""


        ' "#Current#" means keep the stored host; if no host was ever stored, the Job Client line
        ' stays empty.
        If HostName_p <> "#Current#" Then
            HostNameTemp = HostName_p
        End If
        ' DateTime.MinValue means keep the stored time; if none was ever stored, the field's
        ' default, DateTime.MinValue, is printed.
        If TimeStamp_p <> DateTime.MinValue Then
            TimeStampTemp = TimeStamp_p
        End If

        HostName_p = HostNameTemp
        TimeStamp_p = TimeStampTemp

        Dim InfoStr As String = ""
        ' A status other than Activ or Inactiv leaves InfoStr empty, so the first label reads only
        ' " at".
        If Status = JobMgrActivStatusEnum.Activ Then
            InfoStr = "Activated"
        End If
        If Status = JobMgrActivStatusEnum.Inactiv Then
            InfoStr = "Deactivated"
        End If

        ' Each label goes through StringPadRight with the same width and characters, so every line
        ' gets the same label treatment; the time prints as day.month.year with a 24-hour clock.
        Info &= String.Format("{0} {1}", _
                              StringPadRight(String.Format("{0} at", InfoStr), 18, "."c, ":", "~"c), _
                              TimeStamp_p.ToString("dd.MM.yyyy HH:mm:ss")) & vbCrLf
        ' The Reason line appears only when a reason is set.
        If Not String.IsNullOrEmpty(Reason) Then
            Info &= String.Format("{0} {1}", _
                             StringPadRight("Reason", 18, "."c, ":", "~"c), _
                             Reason) & vbCrLf
        End If
        Info &= String.Format("{0} {1}", _
                              StringPadRight("Job Client", 18, "."c, ":", "~"c), _
                              HostName_p) & vbCrLf
        Info &= String.Format("{0} {1}", _
                              StringPadRight("Job Packet", 18, "."c, ":", "~"c), _
                              JobPacketName) & vbCrLf
        Info &= String.Format("{0} Type:[{1}] Name:[{2}] Status:[{3}]", _
                              StringPadRight("JobCtrlActiv Rule", 18, "."c, ":", "~"c), _
                              Type.ToString, Name, Status.ToString) & vbCrLf
        ' The last line has no trailing line break.
        Info &= String.Format("{0} {1}", _
                              StringPadRight("Description", 18, "."c, ":", "~"c), _
                              Description)
        Return Info
    End Function

#Region "XML Text"
    ''' <summary>
    ''' Converts the rule to XML text through JF_ObjectSerialization_cls.
    ''' </summary>
    Public Function XMLTextGet() As String
        Dim Tmp As New JF_ObjectSerialization_cls
        Return Tmp.toStringConvert(Me, True)
    End Function
    ''' <summary>
    ''' Builds a new rule from XML text through the same helper class that XMLTextGet uses.
    ''' </summary>
    Public Shared Function XMLTextToObject(ByVal xmlText_p As String) As JobMgrActivStatusRule_cls
        Dim Tmp As New JF_ObjectSerialization_cls
        Return Tmp.ReadFromXMLString(Of JobMgrActivStatusRule_cls)(xmlText_p)
    End Function
#End Region

    ''' <summary>
    ''' Keeps the field defaults: IsActiv True, Type and Status UNK, empty strings, TimeStamp
    ''' DateTime.MinValue, no mail sending.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Name goes through the property setter, so it is stored as given; TimeStamp records the
    ''' moment of creation in local time.
    ''' </summary>
    Public Sub New(ByVal Type_p As JobMgrActivStatusTypeEnum, ByVal Name_p As String, ByVal Status_p As JobMgrActivStatusEnum, ByVal Description_p As String)
        Me.Type = Type_p
        Me.Name = Name_p
        Me.Status = Status_p
        Me.Description = Description_p
        Me.TimeStamp = Date.Now
    End Sub

    ''' <summary>
    ''' Same as the four-argument form, and also records which job packet the rule belongs to.
    ''' </summary>
    Public Sub New(ByVal Type_p As JobMgrActivStatusTypeEnum, ByVal Name_p As String, ByVal Status_p As JobMgrActivStatusEnum, ByVal Description_p As String, ByVal JobPacketName_p As String)
        Me.Type = Type_p
        Me.Name = Name_p
        Me.Status = Status_p
        Me.Description = Description_p
        Me.TimeStamp = Date.Now
        Me.JobPacketName = JobPacketName_p
    End Sub

End Class
