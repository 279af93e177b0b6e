Imports System.IO
Imports System.Net
Imports System.Drawing

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Inherited Classes"
    Partial Public Class Player
        Implements ValneRio.IPoint.IServer.Player
        ''' <summary>
        ''' Each Player property passes straight through to its backing field. There is no
        ''' validation or change notice, so a read returns the last value written. The exceptions
        ''' are the implicit enum conversions noted on SynchronizeSchedule and TVInput, and the
        ''' Nothing check in FTPUpload's getter.
        ''' </summary>
        Public Property MonitorEnergySaveMode() As Boolean Implements IServer.Player.MonitorEnergySaveMode
            Get
                Return _MonitorEnergySaveMode
            End Get
            Set(ByVal value As Boolean)
                _MonitorEnergySaveMode = value
            End Set
        End Property
        Public Property PowerPointObjectResize() As Boolean Implements IServer.Player.PowerPointObjectResize
            Get
                Return _PowerPointObjectResize
            End Get
            Set(ByVal value As Boolean)
                _PowerPointObjectResize = value
            End Set
        End Property
        Public Property BackColor() As Color Implements IServer.Player.BackColor
            Get
                Return _BackColor
            End Get
            Set(ByVal value As Color)
                _BackColor = value
            End Set
        End Property

        ''' <summary>
        ''' FolderSynchronization is only a switch. The schedule, time and folder properties that
        ''' sit beside it are separate values, and no setter here checks them against this flag or
        ''' against each other.
        ''' </summary>
        Public Property FolderSynchronization() As Boolean Implements IServer.Player.FolderSynchronization
            Get
                Return _FolderSynchronization
            End Get
            Set(ByVal value As Boolean)
                _FolderSynchronization = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as the enum but exposed as Double for the interface. The Double-to-enum
        ''' conversion rounds to the nearest integer, with halves going to even (2.5 becomes 2, 3.5
        ''' becomes 4). It does not check that the result is a defined member, and it throws
        ''' OverflowException outside the Integer range.
        ''' </summary>
        Public Property SynchronizeSchedule() As Double Implements IServer.Player.SynchronizeSchedule
            Get
                Return _SynchronizeSchedule
            End Get
            Set(ByVal value As Double)
                _SynchronizeSchedule = value
            End Set
        End Property

        Public Property SynchronizeAt() As Double Implements IServer.Player.SynchronizeAt
            Get
                Return _SynchronizeAt
            End Get
            Set(ByVal value As Double)
                _SynchronizeAt = value
            End Set
        End Property

        Public Property RemoteFolder() As String Implements IServer.Player.RemoteFolder
            Get
                Return _RemoteFolder
            End Get
            Set(ByVal value As String)
                _RemoteFolder = value
            End Set
        End Property

        ''' <summary>
        ''' RemoteFolder and LocalFolder are stored exactly as given. No separator is added, unlike
        ''' the Folder field of the thumbnail helpers further down, which Create and Delete give a
        ''' trailing slash.
        ''' </summary>
        Public Property LocalFolder() As String Implements IServer.Player.LocalFolder
            Get
                Return _LocalFolder
            End Get
            Set(ByVal value As String)
                _LocalFolder = value
            End Set
        End Property

        ''' <summary>
        ''' Same Double-to-enum conversion as SynchronizeSchedule: rounded, not checked against the
        ''' TVInput members, and overflowing past the Integer range.
        ''' </summary>
        Public Property TVInput() As Double Implements IServer.Player.TVInput
            Get
                Return _TVInput
            End Get
            Set(ByVal value As Double)
                _TVInput = value
            End Set
        End Property

        ''' <summary>
        ''' HomeFolder and TempFolder are plain strings. Setting them does not check that the folder
        ''' exists or that the path is well formed.
        ''' </summary>
        Public Property HomeFolder() As String Implements IServer.Player.HomeFolder
            Get
                Return _HomeFolder
            End Get
            Set(ByVal value As String)
                _HomeFolder = value
            End Set
        End Property

        Public Property TempFolder() As String Implements IServer.Player.TempFolder
            Get
                Return _TempFolder
            End Get
            Set(ByVal value As String)
                _TempFolder = value
            End Set
        End Property

        ''' <summary>
        ''' Version is a free-form string that nothing here parses, so comparing two versions means
        ''' parsing them first. Plain string comparison would put "10" before "9".
        ''' </summary>
        Public Property Version() As String Implements IServer.Player.Version
            Get
                Return _Version
            End Get
            Set(ByVal value As String)
                _Version = value
            End Set
        End Property

        ''' <summary>
        ''' ScreenWidth and ScreenHeight are Integers with no range check, so zero or negative
        ''' values are stored and returned unchanged.
        ''' </summary>
        Public Property ScreenWidth() As Integer Implements IServer.Player.ScreenWidth
            Get
                Return _ScreenWidth
            End Get
            Set(ByVal value As Integer)
                _ScreenWidth = value
            End Set
        End Property

        Public Property ScreenHeight() As Integer Implements IServer.Player.ScreenHeight
            Get
                Return _ScreenHeight
            End Get
            Set(ByVal value As Integer)
                _ScreenHeight = value
            End Set
        End Property

        Public Property FTPUpload() As Boolean Implements IServer.Player.FTPUpload
            Get
                ' The Is Nothing test compiles only because the backing field can hold Nothing. An
                ' unset flag therefore reads False instead of raising an error when it is
                ' converted to Boolean.
                If _FTPUpload Is Nothing Then Return False Else Return _FTPUpload
            End Get
            Set(ByVal value As Boolean)
                ' Assigning a Boolean always stores a real value, so after the first set the
                ' Nothing branch of the getter is never taken again.
                _FTPUpload = value
            End Set
        End Property

        ''' <summary>
        ''' The five FTP strings here match, one for one, the Server, Folder, Username, Password and
        ''' Filename fields of tCreateFTPThumbnail and tDeleteFTPThumbnail. Those helpers normalise
        ''' their copies; these stay as written.
        ''' </summary>
        Public Property FTPServer() As String Implements IServer.Player.FTPServer
            Get
                Return _FTPServer
            End Get
            Set(ByVal value As String)
                _FTPServer = value
            End Set
        End Property

        Public Property FTPFolder() As String Implements IServer.Player.FTPFolder
            Get
                Return _FTPFolder
            End Get
            Set(ByVal value As String)
                _FTPFolder = value
            End Set
        End Property

        Public Property FTPUsername() As String Implements IServer.Player.FTPUsername
            Get
                Return _FTPUsername
            End Get
            Set(ByVal value As String)
                _FTPUsername = value
            End Set
        End Property

        Public Property FTPPassword() As String Implements IServer.Player.FTPPassword
            Get
                Return _FTPPassword
            End Get
            Set(ByVal value As String)
                _FTPPassword = value
            End Set
        End Property

        Public Property FTPFilename() As String Implements IServer.Player.FTPFilename
            Get
                Return _FTPFilename
            End Get
            Set(ByVal value As String)
                _FTPFilename = value
            End Set
        End Property

        Public Property LogUsage() As Boolean Implements IServer.Player.LogUsage
            Get
                Return _LogUsage
            End Get
            Set(ByVal value As Boolean)
                _LogUsage = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Serializable so instances can be passed as values in .NET Remoting calls; the Server itself
    ''' is MarshalByRefObject and is reached by reference.
    ''' </summary>
    <Serializable()> Public Class Group
        Implements ValneRio.IPoint.IServer.Group

        ''' <summary>
        ''' DBID is a Double, which holds every whole number exactly up to 2^53
        ''' (9,007,199,254,740,992). Integer database keys below that survive the round trip
        ''' unchanged.
        ''' </summary>
        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.Group.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _Description As String
        Public Property Description() As String Implements IServer.Group.Description
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String Implements IServer.Group.Name
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property


    End Class
    ''' <summary>
    ''' Links a group and a player through string keys, not numeric DBIDs.
    ''' </summary>
    <Serializable()> Public Class GroupPlayer
        Implements ValneRio.IPoint.IServer.GroupPlayer

        ''' <summary>
        ''' DBID is this link row's own numeric key. The Group and Player it joins are string
        ''' values, and nothing in this class updates them when a group or player is renamed.
        ''' </summary>
        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.GroupPlayer.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _Group As String
        Public Property Group() As String Implements IServer.GroupPlayer.Group
            Get
                Return _Group
            End Get
            Set(ByVal value As String)
                _Group = value
            End Set
        End Property

        Private _Player As String
        Public Property Player() As String Implements IServer.GroupPlayer.Player
            Get
                Return _Player
            End Get
            Set(ByVal value As String)
                _Player = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Every enum-backed property here keeps the enum as its field type and converts at the Double
    ''' boundary. Reading gives the member's integer as a Double, so VideoPlaylist reads 1.0.
    ''' Writing rounds as described on Player.SynchronizeSchedule.
    ''' </summary>
    <Serializable()> Public Class Playlist
        Implements ValneRio.IPoint.IServer.Playlist

        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.Playlist.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _Description As String
        Public Property Description() As String Implements IServer.Playlist.Description
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String Implements IServer.Playlist.Name
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Initialised to VideoPlaylist (1); without it a new playlist would read 0, which is
        ''' TestDisplay.
        ''' </summary>
        Private _Type As PlaylistType = PlaylistType.VideoPlaylist
        ''' <summary>
        ''' Worked example: setting 2.6 stores 3 (VideoInput), while setting 2.5 stores 2
        ''' (AudioPlaylist) because halves go to even. Setting 7 stores 7, which names no
        ''' PlaylistType member.
        ''' </summary>
        Public Property Type() As Double Implements IServer.Playlist.Type
            Get
                Return _Type
            End Get
            Set(ByVal value As Double)
                _Type = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as Files (1); this enum has no member 0.
        ''' </summary>
        Private _selection As PlaylistSelection = PlaylistSelection.Files
        Public Property Selection() As Double Implements IServer.Playlist.Selection
            Get
                Return _selection
            End Get
            Set(ByVal value As Double)
                _selection = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as AllOfThisFolder (1), so a new Playlist never reads 0 here. This value is
        ''' stored independently of Selection, so it can be set while Selection is Files.
        ''' </summary>
        Private _folderfiles As PlaylistFolderFiles = PlaylistFolderFiles.AllOfThisFolder
        Public Property FolderFiles() As Double Implements IServer.Playlist.FolderFiles
            Get
                Return _folderfiles
            End Get
            Set(ByVal value As Double)
                _folderfiles = value
            End Set
        End Property

        ''' <summary>
        ''' CopyLocal and Randomize below are plain Booleans that start False until set.
        ''' </summary>
        Private _copylocal As Boolean
        Public Property CopyLocal() As Boolean Implements IServer.Playlist.CopyLocal
            Get
                Return _copylocal
            End Get
            Set(ByVal value As Boolean)
                _copylocal = value
            End Set
        End Property

        Private _randomize As Boolean
        Public Property Randomize() As Boolean Implements IServer.Playlist.Randomize
            Get
                Return _randomize
            End Get
            Set(ByVal value As Boolean)
                _randomize = value
            End Set
        End Property

        ''' <summary>
        ''' AdvanceTime is a Double that starts at 0. This class attaches no unit or range check to
        ''' it.
        ''' </summary>
        Private _advancetime As Double
        Public Property AdvanceTime() As Double Implements IServer.Playlist.AdvanceTime
            Get
                Return _advancetime
            End Get
            Set(ByVal value As Double)
                _advancetime = value
            End Set
        End Property

        ''' <summary>
        ''' A plain Double with no initializer, so it reads 0 until set, while
        ''' PlaylistImageAnimation members start at 1.
        ''' </summary>
        Private _animation As Double
        Public Property Animation() As Double Implements IServer.Playlist.Animation
            Get
                Return _animation
            End Get
            Set(ByVal value As Double)
                _animation = value
            End Set
        End Property

        ''' <summary>
        ''' Starts at Normal (3), the middle of the 1 to 5 range.
        ''' </summary>
        Private _animationspeed As PlaylistImageAnimationSpeed = PlaylistImageAnimationSpeed.Normal
        Public Property AnimationSpeed() As Double Implements IServer.Playlist.AnimationSpeed
            Get
                Return _animationspeed
            End Get
            Set(ByVal value As Double)
                _animationspeed = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' PlaylistItem points to its playlist through the numeric PlaylistID. Assignment, by contrast,
    ''' names a playlist through its string Playlist property.
    ''' </summary>
    <Serializable()> Public Class PlaylistItem
        Implements ValneRio.IPoint.IServer.PlayListItem

        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.PlayListItem.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _PlayListid As Double
        Public Property PlaylistID() As Double Implements IServer.PlayListItem.PlaylistID
            Get
                Return _PlayListid
            End Get
            Set(ByVal value As Double)
                _PlayListid = value
            End Set
        End Property

        ''' <summary>
        ''' Sequence is a Double with no check for whole numbers or uniqueness, so two items may
        ''' carry the same sequence value.
        ''' </summary>
        Private _Sequence As Double
        Public Property Sequence() As Double Implements IServer.PlayListItem.Sequence
            Get
                Return _Sequence
            End Get
            Set(ByVal value As Double)
                _Sequence = value
            End Set
        End Property

        ''' <summary>
        ''' Folder and Filename are kept apart. This class never joins them or adds a separator
        ''' between them.
        ''' </summary>
        Private _Folder As String
        Public Property Folder() As String Implements IServer.PlayListItem.Folder
            Get
                Return _Folder
            End Get
            Set(ByVal value As String)
                _Folder = value
            End Set
        End Property

        Private _Filename As String
        Public Property Filename() As String Implements IServer.PlayListItem.Filename
            Get
                Return _Filename
            End Get
            Set(ByVal value As String)
                _Filename = value
            End Set
        End Property

        Private _description As String
        Public Property Description() As String Implements IServer.PlayListItem.Description
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

        ''' <summary>
        ''' DateTime is a value type, so an item with no expiration set reads DateTime.MinValue,
        ''' never Nothing.
        ''' </summary>
        Private _expiration As DateTime
        Public Property Expiration() As DateTime Implements IServer.PlayListItem.Expiration
            Get
                Return _expiration
            End Get
            Set(ByVal value As DateTime)
                _expiration = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Mode, Location and Direction are enum-backed Doubles and go through the Double-to-enum
    ''' rounding. Size and Speed are plain Integers and are stored as given.
    ''' </summary>
    <Serializable()> Public Class Ticker
        Implements ValneRio.IPoint.IServer.Ticker

        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.Ticker.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _Description As String
        Public Property Description() As String Implements IServer.Ticker.Description
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String Implements IServer.Ticker.Name
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Mode, Location and Direction have no initializer, so a new Ticker reads 0 for each.
        ''' Their enums define members only from 1.
        ''' </summary>
        Private _Mode As TickerDisplayMode
        Public Property Mode() As Double Implements IServer.Ticker.Mode
            Get
                Return _Mode
            End Get
            Set(ByVal value As Double)
                _Mode = value
            End Set
        End Property

        Private _Text As String
        Public Property Text() As String Implements IServer.Ticker.Text
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property

        ''' <summary>
        ''' Color is a structure, so an unset BackColor or FontColor reads Color.Empty, whose alpha
        ''' is 0.
        ''' </summary>
        Private _BackColor As Color
        Public Property BackColor() As Color Implements IServer.Ticker.BackColor
            Get
                Return _BackColor
            End Get
            Set(ByVal value As Color)
                _BackColor = value
            End Set
        End Property

        Private _FontColor As Color
        Public Property FontColor() As Color Implements IServer.Ticker.FontColor
            Get
                Return _FontColor
            End Get
            Set(ByVal value As Color)
                _FontColor = value
            End Set
        End Property

        Private _Font As String
        ''' <summary>
        ''' The brackets only escape the identifier. The property is still named Font and holds a
        ''' String, not a System.Drawing.Font, even though System.Drawing is imported.
        ''' </summary>
        Public Property [Font]() As String Implements IServer.Ticker.Font
            Get
                Return _Font
            End Get
            Set(ByVal value As String)
                _Font = value
            End Set
        End Property

        Private _Location As TickerLocation
        Public Property Location() As Double Implements IServer.Ticker.Location
            Get
                Return _Location
            End Get
            Set(ByVal value As Double)
                _Location = value
            End Set
        End Property

        ''' <summary>
        ''' Size and Speed start at 0 and have no range check, so 0 or a negative number can be
        ''' stored.
        ''' </summary>
        Private _Size As Integer
        Public Property Size() As Integer Implements IServer.Ticker.Size
            Get
                Return _Size
            End Get
            Set(ByVal value As Integer)
                _Size = value
            End Set
        End Property

        Private _Speed As Integer
        Public Property Speed() As Integer Implements IServer.Ticker.Speed
            Get
                Return _Speed
            End Get
            Set(ByVal value As Integer)
                _Speed = value
            End Set
        End Property

        Private _Direction As TickerDirection
        Public Property Direction() As Double Implements IServer.Ticker.Direction
            Get
                Return _Direction
            End Get
            Set(ByVal value As Double)
                _Direction = value
            End Set
        End Property

        Private _Database As String
        Public Property Database() As String Implements IServer.Ticker.Database
            Get
                Return _Database
            End Get
            Set(ByVal value As String)
                _Database = value
            End Set
        End Property

        Private _DataObject As String
        Public Property DataObject() As String Implements IServer.Ticker.DataObject
            Get
                Return _DataObject
            End Get
            Set(ByVal value As String)
                _DataObject = value
            End Set
        End Property

        Private _DataField As String
        Public Property DataField() As String Implements IServer.Ticker.DataField
            Get
                Return _DataField
            End Get
            Set(ByVal value As String)
                _DataField = value
            End Set
        End Property

        Private _RecordSeparator As String
        Public Property RecordSeparator() As String Implements IServer.Ticker.RecordSeparator
            Get
                Return _RecordSeparator
            End Get
            Set(ByVal value As String)
                _RecordSeparator = value
            End Set
        End Property

        ''' <summary>
        ''' RefreshRate starts at 0. TickerRuntime.NextRefresh below is a separate DateTime, and
        ''' nothing in this class derives one from the other.
        ''' </summary>
        Private _RefreshRate As Double
        Public Property RefreshRate() As Double Implements IServer.Ticker.RefreshRate
            Get
                Return _RefreshRate
            End Get
            Set(ByVal value As Double)
                _RefreshRate = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' TextMessage holds a message's content and options. TextMessageAssignment below pairs a
    ''' message's numeric DBID, through TextMessageID, with a player string.
    ''' </summary>
    <Serializable()> Public Class TextMessage
        Implements ValneRio.IPoint.IServer.TextMessage

        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.TextMessage.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _Title As String
        Public Property Title() As String Implements IServer.TextMessage.Title
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property

        Private _Message As String
        Public Property Message() As String Implements IServer.TextMessage.Message
            Get
                Return _Message
            End Get
            Set(ByVal value As String)
                _Message = value
            End Set
        End Property

        Private _SendAt As DateTime
        Public Property SendAt() As DateTime Implements IServer.TextMessage.SendAt
            Get
                Return _SendAt
            End Get
            Set(ByVal value As DateTime)
                _SendAt = value
            End Set
        End Property

        ''' <summary>
        ''' AutoClose is a Double that starts at 0, and RequestAcknowledgement and UserClose start
        ''' False. No accessor relates these three options to each other.
        ''' </summary>
        Private _AutoClose As Double
        Public Property AutoClose() As Double Implements IServer.TextMessage.AutoClose
            Get
                Return _AutoClose
            End Get
            Set(ByVal value As Double)
                _AutoClose = value
            End Set
        End Property

        Private _RequestAcknowledgement As Boolean
        Public Property RequestAcknowledgement() As Boolean Implements IServer.TextMessage.RequestAcknowledgement
            Get
                Return _RequestAcknowledgement
            End Get
            Set(ByVal value As Boolean)
                _RequestAcknowledgement = value
            End Set
        End Property

        Private _UserClose As Boolean
        Public Property UserClose() As Boolean Implements IServer.TextMessage.UserClose
            Get
                Return _UserClose
            End Get
            Set(ByVal value As Boolean)
                _UserClose = value
            End Set
        End Property

    End Class
    <Serializable()> Public Class TextMessageAssignment
        Implements ValneRio.IPoint.IServer.TextMessageAssignment

        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.TextMessageAssignment.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        ''' <summary>
        ''' TextMessageID is numeric while Player is a string. Each assignment row therefore pairs
        ''' one message key with one player value, and several rows can share a message.
        ''' </summary>
        Private _TextMessageID As Double
        Public Property TextMessageID() As Double Implements IServer.TextMessageAssignment.TextMessageID
            Get
                Return _TextMessageID
            End Get
            Set(ByVal value As Double)
                _TextMessageID = value
            End Set
        End Property

        Private _Player As String
        Public Property Player() As String Implements IServer.TextMessageAssignment.Player
            Get
                Return _Player
            End Get
            Set(ByVal value As String)
                _Player = value
            End Set
        End Property

        ''' <summary>
        ''' These timestamps cannot be Nothing; a step not yet recorded reads DateTime.MinValue
        ''' unless it is set.
        ''' </summary>
        Private _Arrived As DateTime
        ''' <summary>
        ''' Arrived, Displayed, Acknowledged and Closed are separate fields with no order enforced,
        ''' so Closed can be set while Displayed still reads DateTime.MinValue.
        ''' </summary>
        Public Property Arrived() As DateTime Implements IServer.TextMessageAssignment.Arrived
            Get
                Return _Arrived
            End Get
            Set(ByVal value As DateTime)
                _Arrived = value
            End Set
        End Property

        Private _Displayed As DateTime
        Public Property Displayed() As DateTime Implements IServer.TextMessageAssignment.Displayed
            Get
                Return _Displayed
            End Get
            Set(ByVal value As DateTime)
                _Displayed = value
            End Set
        End Property

        Private _Acknowledged As DateTime
        Public Property Acknowledged() As DateTime Implements IServer.TextMessageAssignment.Acknowledged
            Get
                Return _Acknowledged
            End Get
            Set(ByVal value As DateTime)
                _Acknowledged = value
            End Set
        End Property

        Private _Closed As DateTime
        Public Property Closed() As DateTime Implements IServer.TextMessageAssignment.Closed
            Get
                Return _Closed
            End Get
            Set(ByVal value As DateTime)
                _Closed = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Assignment stores Group and Player strings with what is scheduled (Type, Playlist, Ticker)
    ''' and when (dates, times of day, day flags). It also holds TV and MMS position and size
    ''' values. The class only stores these; it checks none of them against the others.
    ''' </summary>
    <Serializable()> Public Class Assignment
        Implements ValneRio.IPoint.IServer.Assignment


        Private _DBID As Double
        Public Property DBID() As Double Implements IServer.Assignment.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Private _Group As String
        Public Property Group() As String Implements IServer.Assignment.Group
            Get
                Return _Group
            End Get
            Set(ByVal value As String)
                _Group = value
            End Set
        End Property

        Private _Player As String
        Public Property Player() As String Implements IServer.Assignment.Player
            Get
                Return _Player
            End Get
            Set(ByVal value As String)
                _Player = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as VideoPlaylist (1). AssignmentType also has Ticker (4) and StreamingVideo (5),
        ''' which PlaylistType lacks, so casting an Assignment.Type to PlaylistType does not always
        ''' give a defined member.
        ''' </summary>
        Private _Type As AssignmentType = AssignmentType.VideoPlaylist
        Public Property Type() As Double Implements IServer.Assignment.Type
            Get
                Return _Type
            End Get
            Set(ByVal value As Double)
                _Type = value
            End Set
        End Property

        Private _Playlist As String
        Public Property Playlist() As String Implements IServer.Assignment.Playlist
            Get
                Return _Playlist
            End Get
            Set(ByVal value As String)
                _Playlist = value
            End Set
        End Property

        ''' <summary>
        ''' Priority is a Double that starts at 0. PlaylistPriority members start at 100, so an
        ''' unset Priority matches none of them, and no setter here requires a match.
        ''' </summary>
        Private _Priority As Double
        Public Property Priority() As Double Implements IServer.Assignment.Priority
            Get
                Return _Priority
            End Get
            Set(ByVal value As Double)
                _Priority = value
            End Set
        End Property

        ''' <summary>
        ''' DateFrom and DateTo start at DateTime.MinValue. Nothing here checks that DateFrom is not
        ''' later than DateTo.
        ''' </summary>
        Private _DateFrom As DateTime
        Public Property DateFrom() As DateTime Implements IServer.Assignment.DateFrom
            Get
                Return _DateFrom
            End Get
            Set(ByVal value As DateTime)
                _DateFrom = value
            End Set
        End Property

        Private _DateTo As DateTime
        Public Property DateTo() As DateTime Implements IServer.Assignment.DateTo
            Get
                Return _DateTo
            End Get
            Set(ByVal value As DateTime)
                _DateTo = value
            End Set
        End Property

        ''' <summary>
        ''' TimeFrom and TimeTo start at TimeSpan.Zero, and no order between them is enforced. A
        ''' range such as 22:00 to 02:00, where TimeFrom is larger, is stored as given.
        ''' </summary>
        Private _TimeFrom As TimeSpan
        Public Property TimeFrom() As TimeSpan Implements IServer.Assignment.TimeFrom
            Get
                Return _TimeFrom
            End Get
            Set(ByVal value As TimeSpan)
                _TimeFrom = value
            End Set
        End Property

        Private _TimeTo As TimeSpan
        Public Property TimeTo() As TimeSpan Implements IServer.Assignment.TimeTo
            Get
                Return _TimeTo
            End Get
            Set(ByVal value As TimeSpan)
                _TimeTo = value
            End Set
        End Property

        ''' <summary>
        ''' All seven day flags start False until set.
        ''' </summary>
        Private _Mondays As Boolean
        ''' <summary>
        ''' Each day flag is independent. An assignment with all seven False keeps its other
        ''' settings, and this class gives that case no special handling.
        ''' </summary>
        Public Property Mondays() As Boolean Implements IServer.Assignment.Mondays
            Get
                Return _Mondays
            End Get
            Set(ByVal value As Boolean)
                _Mondays = value
            End Set
        End Property

        Private _Tuesdays As Boolean
        Public Property Tuesdays() As Boolean Implements IServer.Assignment.Tuesdays
            Get
                Return _Tuesdays
            End Get
            Set(ByVal value As Boolean)
                _Tuesdays = value
            End Set
        End Property

        Private _Wednesdays As Boolean
        Public Property Wednesdays() As Boolean Implements IServer.Assignment.Wednesdays
            Get
                Return _Wednesdays
            End Get
            Set(ByVal value As Boolean)
                _Wednesdays = value
            End Set
        End Property

        Private _Thursdays As Boolean
        Public Property Thursdays() As Boolean Implements IServer.Assignment.Thursdays
            Get
                Return _Thursdays
            End Get
            Set(ByVal value As Boolean)
                _Thursdays = value
            End Set
        End Property

        Private _Fridays As Boolean
        Public Property Fridays() As Boolean Implements IServer.Assignment.Fridays
            Get
                Return _Fridays
            End Get
            Set(ByVal value As Boolean)
                _Fridays = value
            End Set
        End Property

        Private _Saturdays As Boolean
        Public Property Saturdays() As Boolean Implements IServer.Assignment.Saturdays
            Get
                Return _Saturdays
            End Get
            Set(ByVal value As Boolean)
                _Saturdays = value
            End Set
        End Property

        Private _Sundays As Boolean
        Public Property Sundays() As Boolean Implements IServer.Assignment.Sundays
            Get
                Return _Sundays
            End Get
            Set(ByVal value As Boolean)
                _Sundays = value
            End Set
        End Property

        ''' <summary>
        ''' Inside this class the TVMode property hides the enum of the same name, so the
        ''' initializer must qualify it as Server.TVMode.
        ''' </summary>
        Private _TVMode As TVMode = Server.TVMode.Full
        Public Property TVMode() As Double Implements IServer.Assignment.TVMode
            Get
                Return _TVMode
            End Get
            Set(ByVal value As Double)
                _TVMode = value
            End Set
        End Property

        ''' <summary>
        ''' TVLeft, TVTop, TVWidth and TVHeight start at 0 and are stored whatever TVMode holds. The
        ''' same is true of the MMS geometry fields below.
        ''' </summary>
        Private _TVLeft As Double
        Public Property TVLeft() As Double Implements IServer.Assignment.TVLeft
            Get
                Return _TVLeft
            End Get
            Set(ByVal value As Double)
                _TVLeft = value
            End Set
        End Property

        Private _TVTop As Double
        Public Property TVTop() As Double Implements IServer.Assignment.TVTop
            Get
                Return _TVTop
            End Get
            Set(ByVal value As Double)
                _TVTop = value
            End Set
        End Property

        Private _TVWidth As Double
        Public Property TVWidth() As Double Implements IServer.Assignment.TVWidth
            Get
                Return _TVWidth
            End Get
            Set(ByVal value As Double)
                _TVWidth = value
            End Set
        End Property

        Private _TVHeight As Double
        Public Property TVHeight() As Double Implements IServer.Assignment.TVHeight
            Get
                Return _TVHeight
            End Get
            Set(ByVal value As Double)
                _TVHeight = value
            End Set
        End Property

        ''' <summary>
        ''' TVChannel is a Double, while MMSChannel further down is a String. The two channel values
        ''' cannot be copied into each other without a conversion.
        ''' </summary>
        Private _TVChannel As Double
        Public Property TVChannel() As Double Implements IServer.Assignment.TVChannel
            Get
                Return _TVChannel
            End Get
            Set(ByVal value As Double)
                _TVChannel = value
            End Set
        End Property

        ''' <summary>
        ''' Qualified as Server.MMSMode for the same reason: the property of that name hides the
        ''' enum here.
        ''' </summary>
        Private _MMSMode As MMSMode = Server.MMSMode.Full
        Public Property MMSMode() As Double Implements IServer.Assignment.MMSMode
            Get
                Return _MMSMode
            End Get
            Set(ByVal value As Double)
                _MMSMode = value
            End Set
        End Property

        Private _MMSLeft As Double
        Public Property MMSLeft() As Double Implements IServer.Assignment.MMSLeft
            Get
                Return _MMSLeft
            End Get
            Set(ByVal value As Double)
                _MMSLeft = value
            End Set
        End Property

        Private _MMSTop As Double
        Public Property MMSTop() As Double Implements IServer.Assignment.MMSTop
            Get
                Return _MMSTop
            End Get
            Set(ByVal value As Double)
                _MMSTop = value
            End Set
        End Property

        Private _MMSWidth As Double
        Public Property MMSWidth() As Double Implements IServer.Assignment.MMSWidth
            Get
                Return _MMSWidth
            End Get
            Set(ByVal value As Double)
                _MMSWidth = value
            End Set
        End Property

        Private _MMSHeight As Double
        Public Property MMSHeight() As Double Implements IServer.Assignment.MMSHeight
            Get
                Return _MMSHeight
            End Get
            Set(ByVal value As Double)
                _MMSHeight = value
            End Set
        End Property

        Private _MMSChannel As String
        Public Property MMSChannel() As String Implements IServer.Assignment.MMSChannel
            Get
                Return _MMSChannel
            End Get
            Set(ByVal value As String)
                _MMSChannel = value
            End Set
        End Property


        ''' <summary>
        ''' Inside this class the property name Ticker hides the nested Ticker class, as TVMode and
        ''' MMSMode hide their enums. A ticker is named here by string, not by a Ticker object or
        ''' its DBID.
        ''' </summary>
        Private _Ticker As String
        Public Property Ticker() As String Implements IServer.Assignment.Ticker
            Get
                Return _Ticker
            End Get
            Set(ByVal value As String)
                _Ticker = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' The first three members borrow PlaylistType numbers, so VideoPlaylist = 1, AudioPlaylist = 2
    ''' and VideoSignal = 3 (PlaylistType.VideoInput). Ticker and StreamingVideo continue at 4 and
    ''' 5. Renumbering PlaylistType moves these three too and can make them collide with 4 or 5.
    ''' PlaylistType.TestDisplay (0) has no counterpart here.
    ''' </summary>
    Enum AssignmentType As Integer
        VideoPlaylist = PlaylistType.VideoPlaylist
        AudioPlaylist = PlaylistType.AudioPlaylist
        VideoSignal = PlaylistType.VideoInput
        Ticker = 4
        StreamingVideo = 5
    End Enum
#End Region

#Region "Assistance Classes"
    ''' <summary>
    ''' Create takes no arguments, so it fits a ThreadStart delegate; all inputs travel in these
    ''' public fields and must be set first.
    ''' </summary>
    Class tCreateFTPThumbnail
        Public Server As String
        Public Folder As String
        Public Username As String
        Public Password As String
        Public Filename As String
        ''' <summary>
        ''' Thumbnail is uploaded byte for byte; nothing here encodes, resizes or checks the image
        ''' data.
        ''' </summary>
        Public Thumbnail() As Byte
        ''' <summary>
        ''' The fields are rewritten in place, so after one call they already hold normalised
        ''' values. A second call on the same instance adds no further prefix or slash.
        ''' </summary>
        Public Sub Create()
            Try
                ' If Folder, Server or Thumbnail is Nothing, the call throws here or below and
                ' lands in the Catch, so a missing field is logged rather than raised.
                If Not Folder.EndsWith("/") Then Folder &= "/"

                If Not Server.ToUpper.StartsWith("FTP://") Then Server = "ftp://" & Server
                If Not Server.EndsWith("/") Then Server &= "/"

                'get the object used to communicate with the server.
                Dim Request As System.Net.FtpWebRequest
                Dim Path As String = Me.Server & Me.Folder & Me.Filename
                ' WebRequest.Create returns the base type. Storing it in an FtpWebRequest is an
                ' implicit narrowing that succeeds only for ftp: URIs.
                Request = System.Net.WebRequest.Create(Path)
                Request.Credentials = New NetworkCredential(Username, Password)
                ' UploadFile sends the FTP STOR command for the full path. The server's own rules
                ' decide what happens when a file of that name already exists.
                Request.Method = WebRequestMethods.Ftp.UploadFile

                'Copy the contents of the file to the request stream.
                Using RequestStream As IO.Stream = Request.GetRequestStream()
                    ' The whole array goes in one write; an empty array uploads a zero-length file.
                    RequestStream.Write(Me.Thumbnail, 0, Me.Thumbnail.Length)
                    RequestStream.Close()
                End Using
            Catch ex As Exception
                ' The error is logged and swallowed; the caller gets no signal that the upload
                ' failed.
                LogEvent("tCreateFTPThumbnail.Create: " & ex.Message, EventLogEntryType.Error, False, Nothing)
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Delete takes no arguments, like Create on the upload class; server, folder, credentials and
    ''' file name must be set in the fields first.
    ''' </summary>
    Class tDeleteFTPThumbnail
        ''' <summary>
        ''' Delete uses the same fields as Create except Thumbnail. One set of settings therefore
        ''' resolves to the same remote path for both upload and delete.
        ''' </summary>
        Public Server As String
        Public Folder As String
        Public Username As String
        Public Password As String
        Public Filename As String
        ''' <summary>
        ''' Delete is synchronous: it blocks in GetResponse until the server answers the DELE
        ''' command or the request fails.
        ''' </summary>
        Public Sub Delete()
            Try
                ' Normalised the same way as the upload, so the same settings build the same path
                ' for both.
                If Not Folder.EndsWith("/") Then Folder &= "/"
                If Not Server.ToUpper.StartsWith("FTP://") Then Server = "ftp://" & Server
                If Not Server.EndsWith("/") Then Server &= "/"
                Dim request As System.Net.FtpWebRequest
                Dim response As System.Net.WebResponse
                Dim Path As String = Me.Server & Me.Folder & Me.Filename

                'Create FTP request.
                request = System.Net.WebRequest.Create(Path)
                request.Credentials = New NetworkCredential(Username, Password)
                request.Method = WebRequestMethods.Ftp.DeleteFile
                ' FtpWebRequest.GetResponse throws a WebException when the server replies with an
                ' FTP error, such as a missing file, and the Catch logs it.
                response = request.GetResponse()
                ' Closing the response frees the connection the request used. It is reached only
                ' when GetResponse returned without throwing.
                response.Close()
            Catch ex As Exception
                ' Logged and swallowed, so a failed delete is invisible to the caller.
                LogEvent("tDeleteFTPThumbnail.Delete: " & ex.Message, EventLogEntryType.Error, False, Nothing)
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' TestDisplay is 0, the value any unset field of this type holds.
    ''' </summary>
    Enum PlaylistType As Integer
        TestDisplay = 0
        VideoPlaylist = 1
        AudioPlaylist = 2
        VideoInput = 3
    End Enum
    Enum PlaylistSelection As Integer
        Files = 1
        Folder = 2
    End Enum
    ''' <summary>
    ''' Members start at 1, so a field left at its default of 0 names none of them. Playlist
    ''' initialises its field of this type to AllOfThisFolder.
    ''' </summary>
    Enum PlaylistFolderFiles As Integer
        AllOfThisFolder = 1
        AllIncludingSubFolders = 2
        LastModified = 3
    End Enum
    Enum TickerDisplayMode As Integer
        FixedText = 1
        DatabaseText = 2
    End Enum
    Enum TickerLocation As Integer
        Top = 1
        Bottom = 2
    End Enum
    Enum TickerDirection As Integer
        LeftToRight = 1
        RightToLeft = 2
    End Enum
    ''' <summary>
    ''' Player.TVInput is converted to this enum. With only 1 and 2 defined, a rounded value of 0 or
    ''' 3 is still stored, though it matches no member.
    ''' </summary>
    Enum TVInput As Integer
        Antenna = 1
        Cable = 2
    End Enum
    ''' <summary>
    ''' The numbers run opposite to the names: Highest is 100 and Lowest is 104. VideoSignal and
    ''' Ticker sit in their own bands at 200 and 300.
    ''' </summary>
    Enum PlaylistPriority As Integer
        ''' <summary>
        ''' Sorted ascending by value, Highest (100) comes first and Ticker (300) last. The gaps
        ''' between bands leave room between Lowest (104) and VideoSignal (200).
        ''' </summary>
        Highest = 100
        Higher = 101
        Medium = 102
        Lower = 103
        Lowest = 104
        VideoSignal = 200
        Ticker = 300
    End Enum
    ''' <summary>
    ''' The names match System.Windows.Forms.PictureBoxSizeMode, but those values run from 0 to 4
    ''' while these run from 1 to 5. A direct cast between the two is off by one.
    ''' </summary>
    Enum PlaylistImageSizeMode As Integer
        Normal = 1
        StretchImage = 2
        AutoSize = 3
        CenterImage = 4
        Zoom = 5
    End Enum
    Enum PlaylistImageAnimation As Integer
        None = 1
        Fade = 2
    End Enum
    Enum PlaylistImageAnimationSpeed As Integer
        Slowest = 1
        Slow = 2
        Normal = 3
        Fast = 4
        Fastest = 5
    End Enum
    ''' <summary>
    ''' Values run from 1 to 3, so 0 names no program type.
    ''' </summary>
    Enum PlayerProgramType As Integer
        DedicatedPlayer = 1
        ManualPlayer = 2
        ScreenSaver = 3
    End Enum
    ''' <summary>
    ''' AllMonitors is 0, so an unset Integer field of this type means all monitors.
    ''' </summary>
    Enum PlayerDisplayMonitor As Integer
        AllMonitors = 0
        FirstMonitor = 1
        SecondMonitor = 2
    End Enum
    ''' <summary>
    ''' AllMonitors here is 2, while PlayerDisplayMonitor.AllMonitors is 0. Values of the two enums
    ''' must not be mixed even where the names agree.
    ''' </summary>
    Enum PlayerScreenCapture As Integer
        ActiveMonitor = 1
        AllMonitors = 2
    End Enum
    ''' <summary>
    ''' These are ordinal codes, not minutes: Every5Minutes is 2 and EveryDay is 10. Turning one
    ''' into an interval needs a lookup, not arithmetic on the value.
    ''' </summary>
    Enum PlayerSynchronizeSchedule As Integer
        ''' <summary>
        ''' RunOnce (11) follows EveryDay in the numbering but describes no repeat interval. Code
        ''' that maps these codes to durations needs its own case for it.
        ''' </summary>
        Every1Minute = 1
        Every5Minutes = 2
        Every15Minutes = 3
        Every30Minutes = 4
        EveryHour = 5
        Every2Hours = 6
        Every3Hours = 7
        Every6Hours = 8
        Every12Hours = 9
        EveryDay = 10
        RunOnce = 11
    End Enum
    ''' <summary>
    ''' TVMode and MMSMode use the same numbers, Full = 1 and Manual = 2, but they remain distinct
    ''' types. Assignment starts both fields at Full.
    ''' </summary>
    Enum TVMode As Integer
        Full = 1
        Manual = 2
    End Enum
    Enum MMSMode As Integer
        Full = 1
        Manual = 2
    End Enum
    ''' <summary>
    ''' None is 1, not 0, so an unset field of this type matches no member.
    ''' </summary>
    Enum FTPUploadPlayersMode As Integer
        None = 1
        All = 2
        UsePlayerSettings = 3
    End Enum

    ''' <summary>
    ''' Runtime state for one ticker, kept apart from the serializable Ticker definition.
    ''' </summary>
    Class TickerRuntime
        ''' <summary>
        ''' DBID is separate from Ticker.DBID, and nothing in this class keeps the two in step.
        ''' </summary>
        Public DBID As Double
        Public Ticker As Server.Ticker
        ''' <summary>
        ''' Starts at 1 January 2000, earlier than any current clock reading, so it counts as
        ''' already passed until first set.
        ''' </summary>
        Public NextRefresh As New DateTime(2000, 1, 1)
        ''' <summary>
        ''' RuntimeText is Nothing until set and is kept apart from Ticker.Text, so changing one
        ''' leaves the other as it was.
        ''' </summary>
        Public RuntimeText As String
    End Class
#End Region

#Region "Logging"
    ''' <summary>
    ''' Each instance carries the values for one usage row. Run inserts that row and retries on
    ''' failure.
    ''' </summary>
    Private Class tUsageLog
        Public ConnectionID As Guid
        Public Player As String
        Public Playlist As String
        ''' <summary>
        ''' Type and Stop are bracketed because both are Visual Basic keywords. The brackets only
        ''' escape the names, and the code still reaches them as Me.Type and Me.Stop.
        ''' </summary>
        Public [Type] As Double
        Public Item As String
        Public Start As DateTime
        Public [Stop] As DateTime
        ''' <summary>
        ''' Run takes no arguments, so, like the FTP helpers, it fits a ThreadStart delegate. All
        ''' inputs are set in the public fields beforehand.
        ''' </summary>
        Public Sub Run()
            ' Up to ten attempts, with a 3-second pause after each failure except the last. The
            ' worst case is nine pauses (27 seconds) plus ten failed inserts, all on the calling
            ' thread. A successful Work leaves the loop at once.
            For I As Double = 1 To 10
                Try
                    Work()
                    Exit For
                Catch ex As Exception
                    If I = 10 Then
                        ' Only the final error is recorded. The exceptions from the first nine
                        ' attempts are discarded once each pause ends.
                        LogDebug("Error in tUsageLog: " & ex.Message)
                        Exit For
                    Else
                        ' Blocks the current thread for 3 seconds before the next attempt.
                        Threading.Thread.Sleep(3000)
                    End If
                End Try
            Next
        End Sub
        Private Sub Work()
            Try
                ' OleDb binds parameters by position, not by name, so the Add calls below must
                ' stay in placeholder order. The INSERT names no columns, so the six values fill
                ' tblusage's columns in table order. Adding or reordering a column in that table
                ' breaks this statement. _UsageConn is reached from a nested class with no
                ' instance, which the language allows only for Shared members, so every tUsageLog
                ' writes through that one shared connection.
                Dim Command As New OleDb.OleDbCommand("Insert into tblusage values (@xPlayer, @xPlaylist, @xType, @xItem, @xStart, @xStop)", _UsageConn)
                ' The source column names here matter only when a data adapter runs the command;
                ' the values are set directly below.
                Command.Parameters.Add("@xPlayer", OleDb.OleDbType.VarChar, 255, "Player")
                Command.Parameters.Add("@xPlaylist", OleDb.OleDbType.VarChar, 255, "Playlist")
                ' The size argument governs variable-length types such as VarChar. Double here,
                ' and Date below, are fixed-length, so 8 and 255 do not limit their values.
                Command.Parameters.Add("@xType", OleDb.OleDbType.Double, 8, "Type")
                Command.Parameters.Add("@xItem", OleDb.OleDbType.VarChar, 255, "Item")
                Command.Parameters.Add("@xStart", OleDb.OleDbType.Date, 255, "Start")
                Command.Parameters.Add("@xStop", OleDb.OleDbType.Date, 255, "Stop")

                With Command
                    ' Cut to 255 characters to match the VarChar size declared for this parameter;
                    ' Playlist and Item are cut the same way.
                    .Parameters("@xPlayer").Value = Left(Me.Player, 255)
                    .Parameters("@xPlaylist").Value = Left(Me.Playlist, 255)
                    ' Passed as the Double field directly, matching the OleDbType.Double
                    ' parameter.
                    .Parameters("@xType").Value = Me.Type
                    .Parameters("@xItem").Value = Left(Me.Item, 255)
                    ' Start and Stop are sent as given. A field never set goes in as
                    ' DateTime.MinValue rather than as a database null.
                    .Parameters("@xStart").Value = Me.Start
                    .Parameters("@xStop").Value = Me.Stop
                    ' Work never opens _UsageConn, so ExecuteNonQuery needs it already open. A
                    ' closed connection throws here on every attempt, and Run retries ten times
                    ' unless the connection is opened in the meantime.
                    .ExecuteNonQuery()
                End With
            Catch ex As Exception
                ' Rethrowing hands the failure back to Run's retry loop. Swallowing it here would
                ' end the loop after the first attempt as if it had succeeded.
                Throw ex
            Finally
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Unlike tUsageLog, this class opens its own connection from the shared _UsageConnstr string
    ''' and makes a single attempt with no retry.
    ''' </summary>
    Private Class tUsageCloseFile
        Public ConnectionID As Guid
        Public Player As String
        Public Playlist As String
        Public [Type] As Double
        Public Item As String
        Public Sub Run()
            Try
                ' Closes the player's open usage record of this item: the newest row of it gets
                ' Stop = now. Parameters are bound by position.
                Using conn As New OleDb.OleDbConnection(_UsageConnstr)
                    ' The connection is disposed at End Using, including when an exception leaves
                    ' the block, so each Run leaves no connection open.
                    conn.Open()
                    ' The nine placeholders are filled in order: first Stop, then Player,
                    ' Playlist, Type and Item for the outer WHERE, then the same four for the
                    ' subquery. If two rows share the newest Start, both get the Stop time. If
                    ' none match, nothing changes and no error is raised.
                    Dim Command As New OleDb.OleDbCommand("UPDATE TblUsage SET [Stop] = ? WHERE Player = ? AND Playlist = ? AND Type = ? AND Item = ? AND Start = " &
                        "(SELECT MAX(Start) FROM TblUsage WHERE Player = ? AND Playlist = ? AND Type = ? AND Item = ?)", conn)
                    ' Now is local time. It lines up with the Start values tUsageLog stored only
                    ' if the caller also set Start in local time.
                    Command.Parameters.AddWithValue("@Stop", Now)
                    ' The loop adds the four values twice so that the subquery gets the same
                    ' values as the outer WHERE. Binding is by position, so the repeated parameter
                    ' names do not matter.
                    For i As Integer = 1 To 2
                        Command.Parameters.AddWithValue("@Player", Me.Player)
                        Command.Parameters.AddWithValue("@Playlist", Me.Playlist)
                        ' Type goes in as a Double, so a row matches only when its stored Type is
                        ' numerically equal to this value.
                        Command.Parameters.AddWithValue("@Type", Me.Type)
                        Command.Parameters.AddWithValue("@Item", Me.Item)
                    Next
                    Command.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' The error is written to the event log under a fixed prefix and swallowed, so the
                ' caller cannot tell that the record stayed open.
                LogEvent("UsageLogfile error: " & ex.Message, EventLogEntryType.Error, False, Nothing)
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Inside Server the name MailMessage refers to this private class. It holds only a connection
    ''' id and a body string.
    ''' </summary>
    Private Class MailMessage
        Public ConnectionID As Guid
        Public Body As String
    End Class


#End Region

End Class
