''' <summary>
''' Marks an SDK client for the third Connect overload; it only reports its name.
''' </summary>
Public Interface ISDKApplication
    ReadOnly Property SDKName() As String
End Interface
