' Records the current process and one given process, together with a list of status rules, and
' stores them as an XML file named JobProcessInfo_NE inside a job folder. LoadFromFile reads the
' file and WriteToFile writes it. The status-list helpers return the entries whose Prossed flag is
' False and, when asked, set those flags and write the file back so later calls skip them. The
' folder scan sends every info file it finds through that same path.
Imports System.IO
Imports VALSALOR.Tools

<Serializable()>
Public Class JobProcessInfo
  Public Sub New()
  End Sub
  ''' <summary>
  ''' The JobClient fields come from the process running this code, while ProcessID, ProcessName and
  ''' ProcessStartTime come from the given process.
  ''' </summary>
  Public Sub New(Process As Process, JobPacketName_p As String)
    JobClientProcessID = Process.GetCurrentProcess.Id
    JobClientProcessName = Process.GetCurrentProcess.ProcessName
    ProcessID = Process.Id
    ProcessName = Process.ProcessName
    ProcessStartTime = Process.StartTime
    JobPacketName = JobPacketName_p
  End Sub

#Region "Properties"
  Public JobClientProcessID As Integer
  Public JobClientProcessName As String
  Public ProcessID As Integer
  Public ProcessName As String
  Public ProcessStartTime As DateTime
  Public JobProcessActivStatusList As New List(Of JobProcessActivStatusRule_cls)
  Public JobPacketName As String

#End Region

  Public Shared Function LoadFromFile(JobFolder As DirectoryInfo) As JobProcessInfo
    Return LoadFromFile(XmlDPNE_Get(JobFolder))
  End Function

  Public Shared Function LoadFromFile(JobProcessFile_DPNE As String) As JobProcessInfo
    Dim XmlString = ""
    Try
      ' FileShare.ReadWrite lets the read succeed while another handle has the file open for
      ' writing.
      Using Fs As New StreamReader(New FileStream(JobProcessFile_DPNE, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        XmlString = Fs.ReadToEnd
      End Using
      Return LoadFromXmlString(XmlString)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' When the file cannot be loaded, the result is an empty list and nothing is written.
  ''' </summary>
  Public Shared Function LoadNonProcessedJobProcessActivStatusListFromFile(JobProcessFile_DPNE_p As String, MarkAsProcessed_p As Boolean) As List(Of JobProcessActivStatusRule_cls)
    Dim liste As New List(Of JobProcessActivStatusRule_cls)
    Dim jobprocessinfo = LoadFromFile(JobProcessFile_DPNE_p)
    If jobprocessinfo IsNot Nothing Then
      For Each jobprocessstatus As JobProcessActivStatusRule_cls In jobprocessinfo.JobProcessActivStatusList
        If jobprocessstatus.Prossed = False Then
          liste.Add(jobprocessstatus)
          If MarkAsProcessed_p = True Then
            jobprocessstatus.Prossed = True
          End If
        End If
      Next
      ' The file is rewritten after the loop even when no flag changed, and the returned entries
      ' are the same objects whose flags were just set.
      If MarkAsProcessed_p = True Then
        jobprocessinfo.WriteToFile(JobProcessFile_DPNE_p)
      End If
    End If
    Return liste
  End Function

  Public Shared Function LoadFromXmlString(xmlString_p As String) As JobProcessInfo
    Try
      Return JF_Tools.ObjectFromXml(Of JobProcessInfo)(xmlString_p)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Sub WriteToFile(JobFolder As DirectoryInfo)
    WriteToFile(XmlDPNE_Get(JobFolder))
  End Sub

  ''' <summary>
  ''' Exceptions from serialising or writing are caught and dropped, so the caller cannot tell
  ''' whether the file was written.
  ''' </summary>
  Public Sub WriteToFile(JobProcessInfoFile_DPNE As String)
    Try
      File.WriteAllText(JobProcessInfoFile_DPNE, JF_Tools.ObjectToXml(Of JobProcessInfo)(Me))
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Looks in the root folder and in each immediate subfolder, never deeper, taking at most the
  ''' first match per folder. For example, a root with two job subfolders yields up to three files.
  ''' A missing root gives an empty list.
  ''' </summary>
  Public Shared Function NonProcessedJobMgrActiveStatusListFromJobProcessInfoFilesGet(JobClientRoot_DP_p As String, MarkAsProcessed_p As Boolean) As List(Of JobProcessActivStatusRule_cls)
    Dim JobControllList As New List(Of JobProcessActivStatusRule_cls)
    If Directory.Exists(JobClientRoot_DP_p) Then
      Dim FoundedFile_DPNE As String
      'Das Haupt Jobverz enthält auch eine Info Datei
      Dim FoundedFile_DPNE_List As New List(Of String)
      FoundedFile_DPNE = JF_ToolsFile.FileFindFirstFileInSubDir(JobClientRoot_DP_p, JobProcessInfo_NE, SearchOption.TopDirectoryOnly)
      ' An empty string from the search means no file was found in that folder.
      If FoundedFile_DPNE <> "" Then FoundedFile_DPNE_List.Add(FoundedFile_DPNE)

      For Each SubDirDPN In System.IO.Directory.EnumerateDirectories(JobClientRoot_DP_p, "*", SearchOption.TopDirectoryOnly)
        FoundedFile_DPNE = JF_ToolsFile.FileFindFirstFileInSubDir(SubDirDPN, JobProcessInfo_NE, SearchOption.TopDirectoryOnly)
        If FoundedFile_DPNE <> "" Then FoundedFile_DPNE_List.Add(FoundedFile_DPNE)
      Next

      For Each JobProcessInfo_DPNE As String In FoundedFile_DPNE_List
        JobControllList.AddRange(LoadNonProcessedJobProcessActivStatusListFromFile(JobProcessInfo_DPNE, MarkAsProcessed_p))
      Next
    End If
    Return JobControllList
  End Function

  Private Shared Function XmlDPNE_Get(JobFolder As DirectoryInfo) As String
    Return System.IO.Path.Combine(JobFolder.FullName, JobProcessInfo_NE)
  End Function

  Public Const JobProcessInfo_NE As String = "zzJobProcessInfo.xml"

  Public Overrides Function ToString() As String
    Return String.Format("JobProcessInfo: JobClientPID={0}, JobClientPN={1}, JobPID={2}, JobPN={3}", JobClientProcessID, JobClientProcessName, ProcessID, ProcessName)
  End Function

End Class

<System.Serializable>
Public Class JobProcessActivStatusRule_cls
  Public Property Prossed As Boolean = False
  Public Property JobMgrActivStatusRule_Obj As JobMgrActivStatusRule_cls = Nothing

  Sub New()

  End Sub
  ''' <summary>
  ''' DirectCast throws InvalidCastException for any object that is not a JobMgrActivStatusRule_cls,
  ''' while Nothing passes through.
  ''' </summary>
  Sub New(JobMgrActivStatusRule_Obj_p As Object)
    _JobMgrActivStatusRule_Obj = DirectCast(JobMgrActivStatusRule_Obj_p, JobMgrActivStatusRule_cls)
  End Sub
End Class
