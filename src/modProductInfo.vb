''' <summary>
''' Shared name strings; ccProgramName and ccEventLogName supply the source and log for event-log
''' writes.
''' </summary>
Module modProductInfo
Public ccProgramGroupName As String = "iPoint"
Public ccProgramFullGroupName As String = "iPoint Enterprise Edition"
Public ccProgramName As String = "iPoint Server"
Public ccProgramCompany As String = "ValneRio"
Public ccEventLogName As String = "server"
End Module
