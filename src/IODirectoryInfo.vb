''' <summary>
''' Serializable snapshot of a directory: its name, whether it exists, its creation time and nested
''' file and subdirectory arrays, which GetFiles and GetDirectories return as stored.
''' </summary>
<System.Serializable()> _
Public Class IODirectoryInfo
    Public Name As String
    Public Exists As Boolean
    Public Property Files As IOFileInfo()
    Public Property Directories As IODirectoryInfo()
    Public CreationTimeUtc As DateTime


    Public Function GetFiles() As IOFileInfo()
        Return Files
    End Function
    Public Function GetDirectories() As IODirectoryInfo()
        Return Directories
    End Function
End Class
