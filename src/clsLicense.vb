Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Data.OleDb

''' <summary>
''' Reads license rows from a Jet OLE DB database, decodes each code and sums the limits of every
''' row that is current and matches this machine's C: volume serial. When the table is empty, it
''' first writes a 15-day trial row.
''' </summary>
Public Class clsLicense



    ''' <summary>
    ''' Built once in the constructor from the database path and reused by LoadData and WriteData.
    ''' </summary>
    Private _connstr As String
    Private _IsDemo As Boolean
    Private _IsLicensed As Boolean
    Private _StartDate As Date
    ''' <summary>
    ''' LoadData resets this to Today before scanning, and only a current license row can raise it.
    ''' </summary>
    Private _EndDate As Date = Today
    ''' <summary>
    ''' This and _MaxPlayers are totals summed over all current matching rows, not the values of a
    ''' single row.
    ''' </summary>
    Private _MaxSchedulers As Double = 0
    Private _MaxPlayers As Double = 0
    ''' <summary>
    ''' Holds the tbllicenses rows and is shared by LoadData, Set and WriteData; Set edits its first
    ''' row in place.
    ''' </summary>
    Private dtlic As DataTable
    ''' <summary>
    ''' Key that EncryptText and DecryptText cycle through character by character; changing it
    ''' leaves every stored code undecodable.
    ''' </summary>
    Private _strPwd As String = "aaweiWDF"


    Public Sub New(ByVal db As String)
        Try


            _connstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db & ";"

            ' Loading in the constructor means a new instance already reflects the database; later
            ' changes made through Set update the fields directly without reloading.
            LoadData()

        Catch ex As Exception

            ' Callers receive a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' ANSI P/Invoke declaration; of its outputs only the ByRef volume serial number is used.
    ''' </summary>
    Public Declare Function GetVolumeInformation Lib "kernel32.dll" Alias "GetVolumeInformationA" (ByVal PathName As String, _
                             ByVal VolumeNameBuffer As StringBuilder, _
                             ByVal VolumeNameSize As UInt32, _
                             ByRef VolumeSerialNumber As UInt32, _
                             ByRef MaximumComponentLength As UInt32, _
                             ByRef FileSystemFlags As UInt32, _
                             ByVal FileSystemNameBuffer As StringBuilder, _
                             ByVal FileSystemNameSize As UInt32) As Boolean


    ''' <summary>
    ''' Returns the serial number of the C:\ volume, which binds each license code to the machine it
    ''' was generated on.
    ''' </summary>
    Public Function SerialNumber() As Long


        Try
            Dim volumename As String = "C:\"
            Dim labelBuffer As New StringBuilder(256)


            Dim pcbLabelSerialNumber As UInt32
            Dim mcpcbMaximumConponentLength As UInt32
            Dim systemflags As UInt32
            Dim filesystemNameBuffer As New StringBuilder(256)

            Dim x As Boolean = GetVolumeInformation(volumename, _
                                                     labelBuffer, _
                                                     labelBuffer.Capacity, _
                                                     pcbLabelSerialNumber, _
                                                     mcpcbMaximumConponentLength, _
                                                     systemflags, _
                                                     filesystemNameBuffer, _
                                                     filesystemNameBuffer.Capacity)

            ' The unsigned serial goes through its string form and is converted back to the Long
            ' return type.
            SerialNumber = pcbLabelSerialNumber.ToString

        Catch ex As Exception
            ' On any exception a fixed fallback number is returned instead of the volume serial.
            SerialNumber = "6995176251"
        End Try
    End Function

    Private Sub LoadData()
        Try

            LogDebug("Load license data from " & _connstr)

            dtlic = GetDataText(_connstr, "tbllicenses", "select * from tbllicenses")

            LogDebug("rows found " & dtlic.Rows.Count)

            Dim code As String

            ' An empty table means no license was ever stored, so one trial row is created before
            ' the normal calculation runs.
            If dtlic.Rows.Count = 0 Then
                LogDebug("Starting trial period")

                ' no license date, set trial period

                Dim lic As DataRow = dtlic.NewRow

                _StartDate = Today
                ' Trial window runs from today to fifteen days later, with 1 scheduler and 3
                ' players.
                _EndDate = Today.AddDays(15)
                _MaxSchedulers = 1
                _MaxPlayers = 3

                ' Layout is 44 characters: type at index 0, start date 2-9, end date 11-18,
                ' schedulers 20-25, players 27-32, serial 34-43, separated by single spaces. The
                ' trial therefore begins "1 " and contains 000001 and 000003.
                code = "1 " & Format(_StartDate.Year, "0000") & Format(_StartDate.Month, "00") & Format(_StartDate.Day, "00") & " " & Format(_EndDate.Year, "0000") & Format(_EndDate.Month, "00") & Format(_EndDate.Day, "00") & " " & Format(_MaxSchedulers, "000000") & " " & Format(_MaxPlayers, "000000") & " " & Format(SerialNumber(), "0000000000")

                code = EncryptText(code)

                lic("Code") = code

                ' Save data tables in database
                dtlic.Rows.Add(lic)

                LogDebug("Writing trial information")
                WriteData(dtlic)

                ' Reloaded so dtlic reflects the row exactly as stored before decoding starts.
                dtlic = GetDataText(_connstr, "tbllicenses", "select * from tbllicenses")
            End If

            ' calculate license and trial data

            _EndDate = Today
            _MaxSchedulers = 0
            _MaxPlayers = 0


            Dim rowtbllicenses As DataRow
            Dim enddate As Date
            Dim startdate As Date
            Dim s As String
            Dim SerialNum As Long
            Dim SerialNum2 As Long
            Dim maxp As Double
            Dim maxs As Double
            Dim isDemo As Double
            LogDebug("Calculating license information")

            ' Null and blank codes are skipped, so empty rows neither add limits nor set flags.
            For Each rowtbllicenses In dtlic.Rows
                If Not IsDBNull(rowtbllicenses("Code")) Then

                    If Not (Trim(rowtbllicenses("Code")) + "" = "") Then
                        s = rowtbllicenses("code")

                        s = DecryptText(s)

                        'license status
                        isDemo = s.Substring(0, 1)
                        ' Type 1 sets demo and 2 sets licensed; any other digit sets neither.
                        ' Flags are only ever turned on inside the loop.
                        Select Case isDemo
                            Case 1
                                LogDebug("Calculating license information is demo")
                                _IsDemo = True
                            Case 2
                                LogDebug("Calculating license information is licensed")
                                _IsLicensed = True
                        End Select

                        'startdate
                        startdate = CDate("#1/1/" + s.Substring(2, 4) + "#")
                        startdate = startdate.AddMonths(s.Substring(6, 2) - 1)
                        startdate = startdate.AddDays(s.Substring(8, 2) - 1)

                        'enddate
                        enddate = CDate("#1/1/" + s.Substring(11, 4) + "#")
                        enddate = enddate.AddMonths(s.Substring(15, 2) - 1)
                        enddate = enddate.AddDays(s.Substring(17, 2) - 1)

                        'maxschedulers
                        maxs = s.Substring(20, 6)

                        LogDebug("Calculating license information maxs: " & maxs)

                        'maxplayers
                        maxp = s.Substring(27, 6)
                        LogDebug("Calculating license information maxp: " & maxp)

                        'serialnumber
                        s = s.Substring(34, 10)
                        SerialNum = s
                        SerialNum2 = SerialNumber()

                        LogDebug("Serial 1: " & SerialNum.ToString & "   Serial 2: " & SerialNum2.ToString)

                        LogDebug("sd: " & startdate.ToString)
                        LogDebug("ed: " & enddate.ToString)

                        ' Rows generated for a different volume serial are logged and ignored.
                        If SerialNum2 = SerialNum Then


                            ' Only rows whose window contains Now count; for example, current rows
                            ' with 1/3 and 2/10 schedulers/players total 3 schedulers and 13
                            ' players.
                            If startdate <= Now And Now <= enddate Then
                                If enddate > _EndDate Then _EndDate = enddate
                                _MaxSchedulers = _MaxSchedulers + maxs
                                _MaxPlayers = _MaxPlayers + maxp
                                LogDebug("Calculating license information _maxschedulers: " & _MaxSchedulers)
                                LogDebug("Calculating license information _maxplayers: " & _MaxPlayers)

                            End If
                        Else
                            LogDebug("Serial is not correct. " & s & " " & SerialNum2)
                        End If
                    End If
                End If
            Next

            LogDebug("Calculating license information done.")

            ' _EndDate starts at today's midnight and only a current row raises it, so without one
            ' Now exceeds it and both flags are cleared. Inside the window, licensed overrides
            ' demo.
            If _StartDate <= Now And Now <= _EndDate Then
                If _IsLicensed Then
                    _IsDemo = False
                End If

                LogDebug("Licensed")

            Else

                _IsDemo = False
                _IsLicensed = False
                LogDebug("Trial license expired ")

            End If

        Catch ex As Exception
            LogDebug("LoadData error: " & ex.Message)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Private Sub WriteData(ByVal dt As DataTable)
        Dim cb As OleDbCommandBuilder
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter

        Try

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tbllicenses"

            cmd.Connection = New OleDbConnection(_connstr)

            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            ' The command builder derives insert and update commands from the TableDirect select,
            ' and the adapter opens and closes the connection around the update itself.
            da.Update(dtlic)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Each object is disposed in its own Try so one failing Dispose does not skip the
            ' others.
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch ex As Exception
            End Try
        End Try

    End Sub


    ''' <summary>
    ''' Sets the fields directly and stores a new code for them. The type digit is 2 when IsLicensed
    ''' is true and 1 otherwise; the start date is always today.
    ''' </summary>
    Public Sub [Set](ByVal IsDemo As Boolean, ByVal IsLicensed As Boolean, ByVal EndDate As Date, ByVal Schedulers As Double, ByVal Players As Double, ByVal DataPoints As Double)

        _StartDate = Today
        _IsDemo = IsDemo
        _IsLicensed = IsLicensed
        _EndDate = EndDate
        _MaxSchedulers = Schedulers
        _MaxPlayers = Players

        Dim code As String

        Dim dr As DataRow
        ' Reusing the first existing row overwrites its code, so repeated calls keep a single
        ' stored license row.
        If dtlic.Rows.Count = 0 Then

            dr = dtlic.NewRow
        Else
            dr = dtlic.Rows(0)
        End If

        code = "1"

        If _IsLicensed Then
            code = "2"
        End If


        code = code & " " & Format(_StartDate.Year, "0000") & Format(_StartDate.Month, "00") & Format(_StartDate.Day, "00") & " " & Format(_EndDate.Year, "0000") & Format(_EndDate.Month, "00") & Format(_EndDate.Day, "00") & " " & Format(_MaxSchedulers, "000000") & " " & Format(_MaxPlayers, "000000") & " " & Format(SerialNumber(), "0000000000")

        code = EncryptText(code)

        dr("Code") = code

        ' Save data tables in database

        If dtlic.Rows.Count = 0 Then
            dtlic.Rows.Add(dr)
        End If

        WriteData(dtlic)

    End Sub


    ''' <summary>
    ''' These accessors return whatever LoadData or the latest Set left in the fields.
    ''' </summary>
    Public Function IsDemo() As Boolean
        IsDemo = _IsDemo
    End Function
    Public Function EndDate() As Date
        EndDate = _EndDate
    End Function
    Public Function IsLicensed() As Boolean
        IsLicensed = _IsLicensed
    End Function

    Public Function MaxPlayers() As Double
        MaxPlayers = _MaxPlayers
    End Function

    Public Function MaxSchedulers() As Double
        MaxSchedulers = _MaxSchedulers
    End Function

    ''' <summary>
    ''' Each character's code is added to the key character at position (i Mod keyLength)+1 plus
    ''' 437, then written as three digits. With an 8-character key, i=1 uses key character 2 and i=8
    ''' wraps to character 1.
    ''' </summary>
    Public Function EncryptText(ByVal strText As String)


        Dim i As Integer
        Dim nPwdChar As Integer
        Dim sEncrypt As String = ""

        If Len(_strPwd) Then
            For i = 1 To Len(strText)
                nPwdChar = Asc([Mid](strText, i, 1))
                nPwdChar = nPwdChar + Asc([Mid](_strPwd, (i Mod Len(_strPwd) + 1), 1))
                ' For ASCII input the sum stays between 437 and 691, so each character always
                ' yields exactly three digits, which DecryptText depends on.
                sEncrypt = sEncrypt + Format(nPwdChar + 437, "000")
            Next
        Else
            sEncrypt = strText
        End If

        EncryptText = sEncrypt

    End Function


    ''' <summary>
    ''' Reverses EncryptText by reading three-digit groups. The counter j numbers the groups 1, 2,
    ''' 3… so it selects the same key character that position i selected when encoding.
    ''' </summary>
    Public Function DecryptText(ByVal strText As String)


        Dim i As Integer
        Dim nPwdChar As Integer
        Dim sDecrypt As String = ""
        Dim j As Integer

        If Len(_strPwd) Then
            For i = 1 To Len(strText) Step 3
                j = j + 1
                nPwdChar = CInt([Mid](strText, i, 3))
                nPwdChar = nPwdChar - Asc([Mid](_strPwd, (j Mod Len(_strPwd) + 1), 1))
                ' Subtracting 437 restores the character code, and And 255 keeps the result in
                ' Chr's byte range.
                sDecrypt = sDecrypt & Chr((nPwdChar - 437) And 255)
            Next
        Else
            sDecrypt = strText
        End If

        DecryptText = sDecrypt

    End Function

End Class
