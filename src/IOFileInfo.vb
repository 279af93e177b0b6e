'New class to support .NET2 without changing the whole system
<System.Serializable()> _
Public Class IOFileInfo
    ''' <summary>
    ''' Serializable snapshot of file data with public fields; times are UTC.
    ''' </summary>
    Public Name As String
    Public FullName As String
    Public CreationTimeUTC As DateTime
    Public LastAccessTimeUTC As DateTime
    Public LastWriteTimeUTC As DateTime
    Public Attributes As Integer

End Class
