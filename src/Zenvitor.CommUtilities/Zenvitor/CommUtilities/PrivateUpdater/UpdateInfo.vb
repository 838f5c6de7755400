' Holds the details of one update offer as a mutable record: fifteen text values for names, paths,
' the download address, a hash, changelog, advertisement and display language, plus the available
' and installed versions. Each property only reads or writes its own backing field, with no checks
' or side effects, so callers may set them in any order and read them back unchanged. The
' constructor gives every string a non-null start value, so those read as empty text rather than
' Nothing until a caller assigns otherwise. The two Version values are the exception and start as
' Nothing. Friend scope keeps the type inside its own assembly.
Namespace Zenvitor.CommUtilities.PrivateUpdater
    Friend Class UpdateInfo
        Private _Title As String
        Private _AppType As String
        Private _AppName As String
        Private _AppLocalizedName As String
        Private _ExecutablePath As String
        Private _Zip7Path As String
        Private _DownloadURL As String
        Private _MD5 As String
        Private _FullUpdate As String
        Private _Changelog As String
        Private _Advertisement As String
        ''' <summary>
        ''' The constructor leaves this as Nothing, so code must check for Nothing before calling
        ''' members on it, for example before comparing it with InstalledVersion.
        ''' </summary>
        Private _AvalibleVersion As Version
        ''' <summary>
        ''' Also Nothing after construction, so comparisons need the same check as for the available
        ''' version.
        ''' </summary>
        Private _InstalledVersion As Version
        Private _DisplayLanguageName As String
        Private _DisplayLanguageCode As String
        Private _InstallType As String
        Private _OpenURL As String

        ''' <summary>
        ''' Sets each string through its property so no string field starts as Nothing. All but two
        ''' start empty; FullUpdate and InstallType get non-empty defaults.
        ''' </summary>
        Public Sub New()
            Me.Title = String.Empty
            Me.AppType = String.Empty
            Me.AppName = String.Empty
            Me.AppLocalizedName = String.Empty
            Me.ExecutablePath = String.Empty
            Me.Zip7Path = String.Empty
            Me.DownloadURL = String.Empty
            Me.MD5 = String.Empty
            ' FullUpdate is text, not a Boolean, and starts as "1". The setter does no parsing, so
            ' any other text, such as "0" or "yes", is stored exactly as given.
            Me.FullUpdate = "1"
            Me.Changelog = String.Empty
            Me.Advertisement = String.Empty
            Me.DisplayLanguageName = String.Empty
            Me.DisplayLanguageCode = String.Empty
            ' InstallType starts as "normal", and any other value is kept unchanged because the
            ' setter applies no list of allowed values.
            Me.InstallType = "normal"
            Me.OpenURL = String.Empty
        End Sub

        Property Title() As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        Property AppType() As String
            Get
                Return _AppType
            End Get
            Set(value As String)
                _AppType = value
            End Set
        End Property

        Property AppName() As String
            Get
                Return _AppName
            End Get
            Set(value As String)
                _AppName = value
            End Set
        End Property

        Property AppLocalizedName() As String
            Get
                Return _AppLocalizedName
            End Get
            Set(value As String)
                _AppLocalizedName = value
            End Set
        End Property

        Property ExecutablePath() As String
            Get
                Return _ExecutablePath
            End Get
            Set(value As String)
                _ExecutablePath = value
            End Set
        End Property

        Property Zip7Path() As String
            Get
                Return _Zip7Path
            End Get
            Set(value As String)
                _Zip7Path = value
            End Set
        End Property

        Property DownloadURL() As String
            Get
                Return _DownloadURL
            End Get
            Set(value As String)
                _DownloadURL = value
            End Set
        End Property

        ''' <summary>
        ''' The hash is plain text, and the setter checks neither length, case nor format, so any
        ''' comparison must handle those itself.
        ''' </summary>
        Property MD5() As String
            Get
                Return _MD5
            End Get
            Set(value As String)
                _MD5 = value
            End Set
        End Property

        Property FullUpdate() As String
            Get
                Return _FullUpdate
            End Get
            Set(value As String)
                _FullUpdate = value
            End Set
        End Property

        Property Changelog() As String
            Get
                Return _Changelog
            End Get
            Set(value As String)
                _Changelog = value
            End Set
        End Property

        Property Advertisement() As String
            Get
                Return _Advertisement
            End Get
            Set(value As String)
                _Advertisement = value
            End Set
        End Property

        ''' <summary>
        ''' The setter accepts Nothing, which puts the property back into its unset state after
        ''' construction.
        ''' </summary>
        Property AvalibleVersion() As Version
            Get
                Return _AvalibleVersion
            End Get
            Set(value As Version)
                _AvalibleVersion = value
            End Set
        End Property

        Property InstalledVersion() As Version
            Get
                Return _InstalledVersion
            End Get
            Set(value As Version)
                _InstalledVersion = value
            End Set
        End Property

        Property DisplayLanguageName() As String
            Get
                Return _DisplayLanguageName
            End Get
            Set(value As String)
                _DisplayLanguageName = value
            End Set
        End Property

        Property DisplayLanguageCode() As String
            Get
                Return _DisplayLanguageCode
            End Get
            Set(value As String)
                _DisplayLanguageCode = value
            End Set
        End Property

        ''' <summary>
        ''' Because the default is "normal" rather than empty, a caller can't tell from the value
        ''' alone whether an install type was ever supplied.
        ''' </summary>
        Property InstallType() As String
            Get
                Return _InstallType
            End Get
            Set(value As String)
                _InstallType = value
            End Set
        End Property

        ''' <summary>
        ''' An empty value is also the constructor default, so it can't be told apart from an empty
        ''' string that a caller assigned.
        ''' </summary>
        Property OpenURL() As String
            Get
                Return _OpenURL
            End Get
            Set(value As String)
                _OpenURL = value
            End Set
        End Property

    End Class
End Namespace
