' Holds process-wide state in a public module: a per-run identifier, path strings and untyped
' Hashtable registries that any caller can read or replace.
Imports System.Collections
Imports System.Reflection.Assembly
Imports System.Runtime.CompilerServices

Public Module ModServer

    ''' <summary>
    ''' Generated once when the module initializes, so it changes on every process start.
    ''' </summary>
    Public _SystemGuid As Guid = Guid.NewGuid

    Public _EnvironmentVariable_ExecutingAssemblyLocation As String
    Public _EnvironmentVariable_LogFolder As String
    Public _EnvironmentVariable_UsageDatabase As String
    Public _EnvironmentVariable_SystemDatabase As String

    Public _playerapplications As Hashtable = New Hashtable
    Public _schedulerapplications As Hashtable = New Hashtable
    Public _sdkapplications As Hashtable = New Hashtable
    Public _alivetimestamps As New Hashtable
    Public _tickertexts As New Hashtable

    Public Const ccLogUsage As Boolean = False

   
End Module
