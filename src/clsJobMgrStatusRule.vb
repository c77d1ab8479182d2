' Two enums with explicit integer values, so stored numbers keep their meaning.
#Region "JobMgrStatusControlCls"

Public Enum JobMgrActivStatusEnum
  Inactiv = 0
  Activ = 1
  UNK = 2
End Enum

Public Enum JobMgrActivStatusTypeEnum
  UNK = 0
  JobRule = 1
  JobComputer = 2
  JobRulesViaProcessGroup = 3
  ProcessGroup = 4
  Site = 5
End Enum

#End Region
