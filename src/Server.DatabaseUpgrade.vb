' Brings the OleDb settings database schema up to date and rebuilds the in-memory table of ticker
' texts. The upgrade routine reads the 'Database version' row from tblsettings and runs the one
' step that matches it. Each step ends by writing the next version number. The loop then reads the
' version again, so a database found at version 1 climbs through every step in order until it
' reaches a version that no case handles. The ticker routine builds a new Hashtable of
' TickerRuntime objects keyed by ticker DBID, compares it with the previous table to fire change
' notifications and log messages, and then replaces the shared _tickertexts field.
Imports System.Data.OleDb
Imports System.XML
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports System.Security.Permissions

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer


    ''' <summary>
    ''' Runs the schema upgrade as a loop of single steps. Each pass fills _dt with the version row,
    ''' opens _dbconn, runs the statements for that version, and closes the connection. Statements
    ''' run without a transaction, so if one statement fails, the statements before it in that step
    ''' stay applied while the version row still holds the old number. Any exception ends the whole
    ''' loop and is rethrown with a 'Failed to upgrade database.' prefix.
    ''' </summary>
    Private Sub DBCheckForUpdates()
        'Check database version
        Dim _dbconn As New OleDbConnection(_DatabaseConnstr)
        ' These objects are declared outside the loop so the Finally block can dispose them. Only
        ' the instances from the last pass are still referenced at that point.
        Dim _command As New OleDbCommand
        Dim _da As New OleDbDataAdapter
        Dim _cb As New OleDbCommandBuilder
        Dim _dt As New DataTable
        ' This is the loop's exit flag. Each pass sets it to True and a matched case sets it back
        ' to False, so the loop stops on the first pass that changes nothing.
        Dim _OK As Boolean = False

        Try

            ' Each pass runs at most one upgrade step and then reads the version again. For
            ' example, version 12 runs the colour conversion, writes 13, and the next pass then
            ' adds the Direction column.
            Do
                _command.CommandText = "select * from tblsettings where Name = 'Database version'"
                _command.Connection = _dbconn
                ' The adapter and command builder are rebuilt on every pass. The builder uses
                ' square-bracket quoting, the same style as the [value] and [Name] identifiers in
                ' the update statements.
                _da = New OleDbDataAdapter(_command)
                _cb = New OleDbCommandBuilder(_da)
                _cb.QuotePrefix = "["
                _cb.QuoteSuffix = "]"
                _dt = New DataTable
                ' _dbconn is closed here. It is closed on the first pass and closed again at the
                ' end of each later pass, so Fill opens and closes it itself.
                _da.Fill(_dt)

                'No version set! 
                _OK = True

                ' Only exactly one version row counts. With zero rows or duplicate rows, _OK stays
                ' True, nothing is opened, and the loop ends without any upgrade.
                If _dt.Rows.Count = 1 Then

                    ' The upgrade commands use _dbconn directly, so it must be open for the step.
                    ' It has to be closed again before the next pass, because Open on an already
                    ' open connection throws.
                    _dbconn.Open()

                    ' The raw cell value is compared with string literals. Versions with no
                    ' matching case, such as '20', leave _OK True and end the loop.
                    Select Case _dt.Rows(0)("Value")

                        ' Versions 1, 2 and 3 share one step and all jump straight to version 4.
                        Case "1", "2", "3"
                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE tbllicenses ADD SchedulerKey string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tbllicenses ADD PlayerKey string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tbllicenses ADD DataPointKey string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' The version row is written last, after all schema statements of the
                            ' step have succeeded. The next pass therefore sees the new number
                            ' only if the whole step ran.
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '4' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "4"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblplayers ADD TVInput long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' Every existing player row gets TVInput 2, since the column was just
                            ' added as NULL.
                            _upgradecommand = New OleDbCommand("UPDATE tblplayers SET tvinput = 2 ", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD Type long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TVMode long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TVLeft long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TVTop long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TVWidth long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TVHeight long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TVChannel long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' The columns added above start as NULL on existing rows. This fills
                            ' them with type 1 and zero for every TV setting.
                            _upgradecommand = New OleDbCommand("UPDATE tblassignments SET type=1, tvmode=0, tvleft=0, tvtop=0, tvwidth=0, tvheight=0, tvchannel=0", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            ' TblArchivedAssignments receives the same seven columns and defaults
                            ' as tblassignments, so both tables keep matching column sets.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD Type long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TVMode long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TVLeft long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TVTop long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TVWidth long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TVHeight long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TVChannel long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE TblArchivedAssignments SET type=1, tvmode=0, tvleft=0, tvtop=0, tvwidth=0, tvheight=0, tvchannel=0", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '5' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "5"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD FTPUpload yesno NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD FTPServer string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD FTPFolder string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD FTPUsername string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD FTPPassword string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD FTPFilename string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '6' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "6"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            ' Creates the table with only an identity ID, Name and Description
                            ' under the constraint name PrimaryKey. The remaining columns are
                            ' added one ALTER at a time below. The ID primary key is what lets
                            ' step 12's command builder generate updates for this table.
                            _upgradecommand = New OleDbCommand("CREATE TABLE TblTickers(ID int identity, Name string(50), Description string(255), CONSTRAINT PrimaryKey PRIMARY KEY (ID) )", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD Mode long", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD [Text] memo", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD BackColor string(255)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD FontColor string(255)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD Font string(255)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD Location long", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD [Size] long", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD Speed long", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD [Database] memo", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD DataObject string(255)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD DataField string(255)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD RecordSeparator string(255)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD RefreshRate long", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '7' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "7"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD TickerID long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD TickerID long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '8' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "8"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlaylists ADD Animation long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlaylists ADD AnimationSpeed long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' These three columns are dropped after Animation and AnimationSpeed
                            ' are added. Their old values are not copied anywhere first.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlaylists DROP COLUMN ImageSizeMode", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlaylists DROP COLUMN ImageFade", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlaylists DROP COLUMN ImageFadeSteps", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' All existing playlists get Animation 1 and AnimationSpeed 3 in place
                            ' of the NULLs left by the ALTER statements.
                            _upgradecommand = New OleDbCommand("UPDATE TblPlaylists SET Animation=1, AnimationSpeed=3", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '9' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "9"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            ' This step only drops HideTaskbar and bumps the version to 10.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers DROP COLUMN HideTaskbar", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '10' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()


                        Case "10"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD MonitorScreenCapture long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' Existing players get MonitorScreenCapture 1; rows added later get
                            ' whatever their insert supplies.
                            _upgradecommand = New OleDbCommand("UPDATE TblPlayers SET MonitorScreenCapture=1", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '11' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "11"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD DisplayMonitor long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' Existing players get DisplayMonitor 0.
                            _upgradecommand = New OleDbCommand("UPDATE TblPlayers SET DisplayMonitor=0", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '12' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "12"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            ' Step 12 changes data rather than schema: it rewrites the ticker
                            ' colour columns from integers to HTML colour strings.
                            Dim _tickerAdapter As OleDbDataAdapter
                            Dim _tickerTable As New DataTable
                            Dim _tickerCommand As New OleDbCommand
                            Dim _tickerBuilder As OleDbCommandBuilder
                            _tickerCommand.CommandType = CommandType.Text
                            _tickerCommand.CommandText = "select * from tbltickers"
                            ' The ticker adapter has its own connection. Fill and Update open and
                            ' close it themselves, separately from the open _dbconn.
                            _tickerCommand.Connection = New OleDbConnection(_DatabaseConnstr)
                            _tickerAdapter = New OleDbDataAdapter(_tickerCommand)
                            ' The builder derives the UPDATE command from the select and needs
                            ' TblTickers' ID primary key to do so.
                            _tickerBuilder = New OleDbCommandBuilder(_tickerAdapter)
                            _tickerBuilder.QuotePrefix = "["
                            _tickerBuilder.QuoteSuffix = "]"
                            _tickerTable = New DataTable
                            _tickerAdapter.Fill(_tickerTable)
                            For Each _tickerRow As DataRow In _tickerTable.Rows()
                                ' Appending "" turns DBNull into an empty string, so NULL or empty
                                ' colour cells are skipped.
                                If _tickerRow("Backcolor") & "" <> "" Then
                                    ' The value is read as a Win32 integer in 0x00BBGGRR order.
                                    ' For example, 255 gives red 255, green 0, blue 0, which
                                    ' ToHtml writes as '#FF0000'. A cell that already holds text
                                    ' such as '#FF0000' makes CInt throw, and the empty Catch
                                    ' leaves that value unchanged.
                                    Try
                                        Dim _c As System.Drawing.Color
                                        _c = System.Drawing.ColorTranslator.FromWin32(CInt(_tickerRow("BackColor")))
                                        _tickerRow("BackColor") = System.Drawing.ColorTranslator.ToHtml(_c)
                                    Catch
                                    End Try
                                End If
                                ' FontColor goes through the same conversion as BackColor, with
                                ' the same skip for empty cells and unparseable values.
                                If _tickerRow("FontColor") & "" <> "" Then
                                    Try
                                        Dim _c As System.Drawing.Color
                                        _c = System.Drawing.ColorTranslator.FromWin32(CInt(_tickerRow("FontColor")))
                                        _tickerRow("FontColor") = System.Drawing.ColorTranslator.ToHtml(_c)
                                    Catch
                                    End Try
                                End If
                            Next
                            ' Update writes back only rows whose values changed above. Rows left
                            ' untouched generate no statements.
                            _tickerAdapter.Update(_tickerTable)
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '13' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "13"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblTickers ADD Direction long", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' Existing tickers get Direction 2.
                            _upgradecommand = New OleDbCommand("UPDATE TblTickers SET Direction=2", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '14' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "14"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD MMSChannel string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD MMSMode long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD MMSLeft long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD MMSTop long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD MMSWidth long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE tblassignments ADD MMSHeight long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            ' Besides the numeric MMS defaults, MMSChannel is set to an empty
                            ' string rather than left NULL.
                            _upgradecommand = New OleDbCommand("UPDATE tblassignments SET mmsmode=0, mmsleft=0, mmstop=0, mmswidth=0, mmsheight=0, mmschannel=''", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            ' The archived table again mirrors the six columns and defaults just
                            ' added to tblassignments.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD MMSChannel string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD MMSMode long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD MMSLeft long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD MMSTop long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD MMSWidth long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblArchivedAssignments ADD MMSHeight long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE TblArchivedAssignments SET mmsmode=0, mmsleft=0, mmstop=0, mmswidth=0, mmsheight=0, mmschannel=''", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '15' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()


                        Case "15"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand

                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD LogUsage YesNo", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' Adds a new settings row with Value 60 rather than altering a table.
                            _upgradecommand = New OleDbCommand("INSERT INTO tblsettings (Name, [Value]) Values ('Usage Permanent Delete', 60)", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '16' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "16"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand

                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlaylistItems ADD Expiration DateTime", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            ' Existing playlist items get 12/31/9999, the latest date a DateTime
                            ' can hold, in the new Expiration column.
                            _upgradecommand = New OleDbCommand("UPDATE TblPlaylistItems SET Expiration = #12/31/9999#", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '17' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()


                        Case "17"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand

                            ' This step adds two nullable text columns to TblPlayers and leaves
                            ' them NULL on existing rows.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD HomeFolder string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD TempFolder string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '18' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "18"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand

                            ' Version, ScreenWidth and ScreenHeight are added without defaults, so
                            ' existing players keep NULL in all three.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD Version string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD ScreenWidth long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD ScreenHeight long NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '19' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        Case "19"

                            _OK = False
                            Dim _upgradecommand As OleDbCommand

                            ' The last numbered step adds BackColor to TblPlayers and sets the
                            ' version to 20. A database at 20 matches no case, so the loop ends.
                            _upgradecommand = New OleDbCommand("ALTER TABLE TblPlayers ADD BackColor string(255) NULL", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                            _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '20' WHERE [Name]='Database version'", _dbconn)
                            _upgradecommand.ExecuteNonQuery()

                        ' This case runs only when the lowercased machine name equals the literal.
                        ' On any other machine, _OK stays True and the loop ends with the version
                        ' still at 999.
                        Case "999"
                            If My.Computer.Name.ToLower = "devworkstation" Then
                                _OK = False
                                Dim _upgradecommand As OleDbCommand

                                ' Creates two tables, each with an identity ID primary key. In
                                ' TblTextMessageAssignments, the player and all four timestamps
                                ' are nullable.
                                _upgradecommand = New OleDbCommand("CREATE TABLE TblTextMessages(ID int identity, Title string(50), [Text] memo, SendAt datetime, AutoClose long, RequestAcknowledgement YesNo, UserClose YesNo, CONSTRAINT PrimaryKey PRIMARY KEY (ID) )", _dbconn)
                                _upgradecommand.ExecuteNonQuery()
                                _upgradecommand = New OleDbCommand("CREATE TABLE TblTextMessageAssignments(ID int identity, TextMessageID long, PlayerID long NULL, Arrived datetime NULL, Displayed datetime NULL, Acknowledged datetime NULL, Closed datetime NULL, CONSTRAINT PrimaryKey PRIMARY KEY (ID) )", _dbconn)
                                _upgradecommand.ExecuteNonQuery()

                                ' This writes '18', so the next pass runs step 18 and then step
                                ' 19, ending at version 20.
                                _upgradecommand = New OleDbCommand("UPDATE tblsettings SET [value] = '18' WHERE [Name]='Database version'", _dbconn)
                                _upgradecommand.ExecuteNonQuery()
                            End If

                    End Select

                    ' Closing here keeps the connection closed for the next pass's Fill and Open.
                    _dbconn.Close()

                End If

            Loop Until _OK

        Catch ex As Exception
            ' The inner message is kept, but the original exception object and its stack trace are
            ' not passed on to the new exception.
            Throw New Exception("Failed to upgrade database. " & ex.Message)
        Finally
            ' Each Dispose has its own Try, so a failure in one still lets the rest run.
            ' Exceptions from Dispose are discarded.
            Try
                If _dbconn IsNot Nothing Then _dbconn.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _dt IsNot Nothing Then _dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _command IsNot Nothing Then _command.Dispose()
            Catch ex As Exception
            End Try
            Try
                ' Only the adapter and builder created on the final pass are disposed here.
                If _da IsNot Nothing Then _da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cb IsNot Nothing Then _cb.Dispose()
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the runtime text of every ticker and swaps the result into _tickertexts. For
    ''' tickers that were already loaded, it fires _notify.TickerTextChangedEvent and logs when the
    ''' text differs. If one ticker fails, it is logged and left out of the result. A failure
    ''' outside the per-ticker loop is rethrown with a 'Failed to load ticker info.' prefix.
    ''' </summary>
    Private Sub LoadTickerInfo()
        Try
            ' The clone is a snapshot of the previous table to compare against. If _tickertexts is
            ' Nothing, the Clone call throws and the outer Catch rethrows it.
            Dim _old As Hashtable = CType(_tickertexts.Clone, Hashtable)

            Dim _tickers As Collection = Tickers(_SystemGuid)
            Dim _new As New Hashtable
            ' The index runs from 1 because a VB Collection is 1-based.
            For _count As Integer = 1 To _tickers.Count
                ' Each ticker has its own Try, so one failing ticker neither stops the loop nor
                ' blocks the swap at the end.
                Try
                    Dim _ticker As Ticker = CType(_tickers(_count), Ticker)

                    Dim _data As New TickerRuntime
                    _data.DBID = _ticker.DBID
                    _data.Ticker = _ticker
                    ' FixedText uses the ticker's own text and DatabaseText reads external data. Any
                    ' other mode leaves RuntimeText as Nothing, and the line below turns it
                    ' into an empty string.
                    Select Case _ticker.Mode
                        Case TickerDisplayMode.FixedText
                            _data.RuntimeText = _ticker.Text & ""
                        Case TickerDisplayMode.DatabaseText
                            _data.RuntimeText = GetDatabaseTickerText(_ticker.Name, _ticker.Database, _ticker.DataObject, _ticker.DataField, _ticker.RecordSeparator) & ""
                    End Select

                    _data.RuntimeText = OneLineText(_data.RuntimeText) & ""

                    ' On the first load the snapshot holds none of the current ticker DBIDs. In
                    ' that case no notifications are fired and no changes are logged.
                    If _old IsNot Nothing Then
                        If _old.Contains(_ticker.DBID) Then
                            Dim _oldData As TickerRuntime
                            _oldData = CType(_old(_ticker.DBID), TickerRuntime)
                            ' The notification fires for every ticker found in the snapshot, even
                            ' when its text is unchanged. Only the log entry below depends on a
                            ' difference.
                            _notify.TickerTextChangedEvent(Me, _ticker.DBID, _data.RuntimeText)
                            ' This compares the stored old text with the freshly built text. For
                            ' example, old 'Open' and new 'Closed' produce one information entry
                            ' naming the ticker and its new text.
                            If _oldData.RuntimeText <> _data.RuntimeText Then
                                LogEvent("Ticker " & _ticker.Name & " text updated to: " & _data.RuntimeText, EventLogEntryType.Information, False, False, Me)
                            End If
                        End If
                    End If

                    ' Hashtable.Add throws on a duplicate DBID. The per-ticker Catch then logs it,
                    ' keeps the first entry, and the duplicate's notification has already fired.
                    _new.Add(_ticker.DBID, _data)

                Catch ex As Exception
                    ' A ticker that fails anywhere above never reaches Add, so it is missing from
                    ' the new table after the swap.
                    LogEvent("Failed to load ticker info. " & ex.Message, EventLogEntryType.Error, True, False, Me)
                End Try
            Next
            ' The new table replaces the old one in a single assignment, so tickers removed from
            ' the database disappear from _tickertexts.
            _tickertexts = _new

        Catch ex As Exception
            ' Only errors outside the per-ticker loop reach here, such as the clone or the Tickers
            ' call failing. In that case _tickertexts keeps its previous contents.
            Throw New Exception("Failed to load ticker info. " & ex.Message)
        End Try
    End Sub


End Class
