''' <summary>
''' Housekeeping members that DataSourceNET implements for its COM clients.
''' </summary>
Public Interface _DataSourceNET
    Sub UnloadAll()
    Function GetTicsCount() As Double
    Function GetSecondCount(StartTickCount As Double, Optional EndTickCount As Double = -1) As Double
End Interface
