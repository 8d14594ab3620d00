' Stand-in for ADO (Microsoft ActiveX Data Objects), a Windows COM library that can't be had here:
' the enumerations the project names, with ADO's values.

Public Enum CommandTypeEnum
    adCmdUnknown = 8
    adCmdText = 1
    adCmdStoredProc = 4
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum ExecuteOptionEnum
    adExecuteNoRecords = 128
End Enum

Public Enum CursorLocationEnum
    adUseClient = 3
End Enum

Public Enum CursorTypeEnum
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockBatchOptimistic = 4
End Enum

Public Enum IsolationLevelEnum
    adXactReadUncommitted = 256
End Enum
