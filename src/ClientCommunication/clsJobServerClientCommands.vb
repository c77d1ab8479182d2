' Holds shared enums for host roles, packet kinds, file kinds and commands exchanged between job
' server and job client.
Namespace ClientCommunication
  Public Enum HostRoleType As Integer
    ''' <summary>
    ''' Numbering starts at 1, so JobClient is 2 and 0 is not a defined role.
    ''' </summary>
    JobServer = 1
    JobClient
  End Enum

  ''' <summary>
  ''' The job-control service a host runs; ISendAndReceive_cls asks its handlers for the current one.
  ''' </summary>
  Public Enum JobControl_Services_enum
    UNK = 0
  End Enum


  <Serializable()>
  Public Enum PaketTyp
    Command = 0
    HostInfo
    JobToExecute
    Message
    WaitTimeNew
    JobResults
    ErrorInformation
    KeepAlive
    JobServerStoped
    ServerProvidedResources
  End Enum


  <Serializable()>
  Public Enum FileType
    JobZip = 0
    JobResults
    AdditionalFile1
    AdditionalFile2
    AdditionalFile3
    ServerProvidedResources
  End Enum

  <Serializable()>
  Public Enum Command
    CMD_OK = 0
    CMD_HostInfoRequest
    CMD_JobLogArchivSend
    CMD_NoJobToSendAvailable
    CMD_JobServerGeneratesNewJob
    CMD_RebootJobClient
    CMD_SwitchToFinishAndReboot

    ''' <summary>
    ''' CMD_END takes the value after the last command, 7 here, and moves up whenever a command is
    ''' inserted above it.
    ''' </summary>
    CMD_END
  End Enum

End Namespace

#Region "jobclient"

#End Region

#Region "joberver"

#End Region
