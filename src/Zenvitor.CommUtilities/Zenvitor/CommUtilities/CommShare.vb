' Builds a fixed list of ten social-site share targets, each with a URL-encoded share link and a
' 24x24 icon, and fills a menu item, drop-down button or context menu with clickable entries for
' them. Each public LoadShareTo overload passes its one control to _LoadShareTo and sets the other
' two to Nothing. _LoadShareTo clears that control and sets its caption from the language table.
' It then asks getShare for the targets and adds one ToolStripMenuItem per target; clicking the
' item launches the URL it stores. Language names in English or their native spelling select the
' localized strings, and any other value falls back to English.
Namespace Zenvitor.CommUtilities
Public Class CommShare
    ''' <summary>
    ''' Holds one share target: its display name, its icon and its complete share URL. ToString
    ''' returns Name, so a list control bound to these objects shows the site name.
    ''' </summary>
    Public Class ShareToInfo
        Private _Name, _URL As String
        Private _Image As Image

        ''' <summary>
        ''' Starts with empty strings rather than Nothing, so a target that is never filled in still
        ''' yields "" for Name and URL.
        ''' </summary>
        Public Sub New()
            Name = ""
            Image = Nothing
            URL = ""
        End Sub

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        Public Property Image() As Image
            Get
                Return _Image
            End Get
            Set(ByVal value As Image)
                _Image = value
            End Set
        End Property
        Public Property URL() As String
            Get
                Return _URL
            End Get
            Set(ByVal value As String)
                _URL = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
    ''' <summary>
    ''' Returns the phrase used in item tooltips. Any unlisted value, including Nothing, matches no
    ''' case and gets the English "Share to".
    ''' </summary>
    Private Shared Function getLanguageTextShareTo(ByVal lang As String) As String
        Select Case lang
            Case "French", "Français"
                Return "Partager sur"
            Case "German", "Deutsch"
                Return "Teilen auf"
            Case "Italian"
                Return "Condividi con"
            Case "Spanish", "Español"
                Return "Compartir en"
            Case "PortugueseBrazil", "Portugese"
                Return "Partihar no"
            Case "Dutch", "Nederlands"
                Return "Delen via"
            Case "ChineseSimplified", "ChineseTraditional"
                Return "分享至"
            Case "Japanese"
                Return "Facebook で共有します"
            Case "Polish", "Polski"
                Return "Udostępnij w usłudze"
            Case "Russian", "Русский"
                Return "Отправить в"
            Case "Turkish", "Türkçe"
                Return "ortamında paylaş"
            Case "Ukrainian"
                Return "Опублікувати на"
            Case Else
                Return "Share to"
        End Select
    End Function
    ''' <summary>
    ''' Returns the caption for the share control itself, keyed by the same language names as
    ''' getLanguageTextShareTo.
    ''' </summary>
    Private Shared Function getLanguageTextShare(ByVal lang As String) As String
        Select Case lang
            Case "German", "Deutsch"
                Return "Teilen"
            Case "Spanish", "Español"
                Return "Compartir"
            Case "French", "Français"
                Return "Partager"
            Case "Italian"
                Return "Condividi"
            Case "PortugueseBrazil", "Portugese"
                Return "Partihar"
            Case "Dutch", "Nederlands"
                Return "Delen"
            Case "ChineseSimplified", "ChineseTraditional"
                Return "分享"
            Case "Japanese"
                Return "共有"
            Case "Polish", "Polski"
                Return "Udostępnij"
            Case "Russian", "Русский"
                Return "Поделиться"
            Case "Turkish", "Türkçe"
                Return "Paylaş"
            Case "Ukrainian"
                Return "Опублікувати"
            Case Else
                Return "Share"
        End Select
    End Function
    ''' <summary>
    ''' The three overloads differ only in which argument slot of _LoadShareTo receives the control.
    ''' </summary>
    Public Shared Sub LoadShareTo(ByVal shareButton As ContextMenuStrip, ByVal shareText As String, ByVal shareUrl As String, ByVal lang As String)
        _LoadShareTo(Nothing, Nothing, shareButton, shareText, shareUrl, lang)
    End Sub
    Public Shared Sub LoadShareTo(ByVal shareButton As ToolStripDropDownButton, ByVal shareText As String, ByVal shareUrl As String, ByVal lang As String)
        _LoadShareTo(Nothing, shareButton, Nothing, shareText, shareUrl, lang)
    End Sub
    Public Shared Sub LoadShareTo(ByVal shareButton As ToolStripMenuItem, ByVal shareText As String, ByVal shareUrl As String, ByVal lang As String)
        _LoadShareTo(shareButton, Nothing, Nothing, shareText, shareUrl, lang)
    End Sub

    ''' <summary>
    ''' Through the overloads exactly one control is non-Nothing. Its items are cleared first, so
    ''' calling again, for example after a language change, replaces the entries instead of
    ''' appending duplicates.
    ''' </summary>
    Private Shared Sub _LoadShareTo(ByVal shareButtonMenuItem As ToolStripMenuItem, ByVal shareButtonDropDown As ToolStripDropDownButton, ByVal shareButtonContextMenu As ContextMenuStrip, ByVal shareText As String, ByVal shareUrl As String, ByVal lang As String)
        If shareButtonMenuItem IsNot Nothing Then
            shareButtonMenuItem.DropDownItems.Clear()
            shareButtonMenuItem.Text = getLanguageTextShare(lang)
        End If
        If shareButtonDropDown IsNot Nothing Then
            shareButtonDropDown.DropDownItems.Clear()
            shareButtonDropDown.Text = getLanguageTextShare(lang)
        End If
        If shareButtonContextMenu IsNot Nothing Then
            shareButtonContextMenu.Items.Clear()
            shareButtonContextMenu.Text = getLanguageTextShare(lang)
        End If
        ' getShare runs on every load, so each call builds new bitmaps and a new array.
        For Each data As ShareToInfo In getShare(shareText, shareUrl)
            If data IsNot Nothing Then
                Dim ShareItem As ToolStripMenuItem = New ToolStripMenuItem(data.Name, data.Image)
                ' The click handler reads the URL back from Tag, so Tag must hold this
                ' ShareToInfo.
                ShareItem.Tag = data
                ' None keeps the 24x24 icons at their prepared size instead of rescaling them to
                ' the menu's default image size.
                ShareItem.ImageScaling = ToolStripItemImageScaling.None
                ' Japanese and Turkish put the site name first. For Turkish the tooltip reads
                ' "Facebook ortamında paylaş", while English gives "Share to Facebook".
                If lang <> "Japanese" AndAlso lang <> "Turkish" AndAlso lang <> "Türkçe" Then
                    ShareItem.ToolTipText = [String].Format("{0} {1}", getLanguageTextShareTo(lang), data.Name)
                Else
                    ShareItem.ToolTipText = [String].Format("{1} {0}", getLanguageTextShareTo(lang), data.Name)
                End If
                ' The lambda captures ShareItem and hands its URL to Process.Start. Any exception
                ' from the launch is swallowed, so a failed click raises nothing to the caller.
                AddHandler ShareItem.Click, Sub(s, e)
                                                Try
                                                    Process.Start(DirectCast(ShareItem.Tag, ShareToInfo).URL)
                                                Catch ex As Exception
                                                End Try
                                            End Sub
                ' Only the one non-Nothing control receives the item, so a single
                ' ToolStripMenuItem never has to be owned by two menus.
                If shareButtonMenuItem IsNot Nothing Then shareButtonMenuItem.DropDownItems.Add(ShareItem)
                If shareButtonDropDown IsNot Nothing Then shareButtonDropDown.DropDownItems.Add(ShareItem)
                If shareButtonContextMenu IsNot Nothing Then shareButtonContextMenu.Items.Add(ShareItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resamples into a new bitmap of exactly newSize without keeping the aspect ratio. The source
    ''' resource image is left untouched.
    ''' </summary>
    Private Shared Function ZoomImage(ByVal img As Image, ByVal newSize As Size)
        Return New Bitmap(img, newSize)
    End Function

    ''' <summary>
    ''' Both inputs are escaped before they are placed in any URL. For example, "a b&amp;c" becomes
    ''' "a%20b%26c", so the text cannot break the query string. Passing Nothing for either argument
    ''' makes Uri.EscapeDataString throw.
    ''' </summary>
    Public Shared Function getShare(ByVal appText As String, ByVal appUrl As String) As ShareToInfo()
        appUrl = Uri.EscapeDataString(appUrl)
        appText = Uri.EscapeDataString(appText)
        ' This value is an upper bound, not a count. The array declared with (9) has the ten slots
        ' 0 through 9, and the loop runs to 9 inclusive.
        Dim NumberOfShareSite As Integer = 9
        Dim sz As New Size(24, 24)
        Dim ShareListArray(NumberOfShareSite) As ShareToInfo

        ' Every slot is filled with a fresh object before the With blocks, so no element is
        ' Nothing.
        For i As Integer = 0 To NumberOfShareSite
            ShareListArray(i) = New ShareToInfo
        Next
        ' The array index fixes the order of the entries in the menu. In each format string, {0}
        ' is the escaped URL and {1} is the escaped text.
        With ShareListArray(0)
            .Name = "Facebook"
            .Image = ZoomImage(My.Resources.share_facebook, sz)
            .URL = [String].Format("http://www.facebook.com/sharer/sharer.php?u={0}", appUrl)
        End With
        With ShareListArray(1)
            .Name = "Twitter"
            .Image = ZoomImage(My.Resources.share_twitter, sz)
            .URL = [String].Format("https://twitter.com/intent/tweet?url={0}&text={1}", appUrl, appText)
        End With
        With ShareListArray(2)
            .Name = "Google+"
            .Image = ZoomImage(My.Resources.share_google, sz)
            .URL = [String].Format("https://plusone.google.com/_/+1/confirm?hl=en-US&url={0}", appUrl)
        End With
        With ShareListArray(3)
            .Name = "Tumblr"
            .Image = ZoomImage(My.Resources.share_tumblr, sz)
            .URL = [String].Format("http://www.tumblr.com/share?v=3&u={0}", appUrl)
        End With
        With ShareListArray(4)
            .Name = "Myspace"
            .Image = ZoomImage(My.Resources.share_myspace, sz)
            ' {1} appears first in this string, but the arguments keep the same order: {1} is
            ' still the text and {0} the URL.
            .URL = [String].Format("http://www.myspace.com/Modules/PostTo/Pages/?t={1}&u={0}", appUrl, appText)
        End With
        With ShareListArray(5)
            .Name = "StumbleUpon"
            .Image = ZoomImage(My.Resources.share_stumbleupon, sz)
            .URL = [String].Format("http://www.stumbleupon.com/badge/?url={0}", appUrl, appText)
        End With
        With ShareListArray(6)
            .Name = "LinkedIn"
            .Image = ZoomImage(My.Resources.share_linkedin, sz)
            .URL = [String].Format("http://www.linkedin.com/shareArticle?mini=true&url={0}&title={1}", appUrl, appText)
        End With
        With ShareListArray(7)
            .Name = "Pinterest"
            .Image = ZoomImage(My.Resources.share_pinterest, sz)
            .URL = [String].Format("http://pinterest.com/pin/create/button/?url={0}", appUrl)
        End With
        With ShareListArray(8)
            .Name = "Digg"
            .Image = ZoomImage(My.Resources.share_digg, sz)
            .URL = [String].Format("http://digg.com/submit?phase=2&url={0}&title={1}", appUrl, appText)
        End With
        With ShareListArray(9)
            .Name = "Bebo"
            .Image = ZoomImage(My.Resources.share_bebo, sz)
            .URL = [String].Format("http://www.bebo.com/c/share?Url={0}&Title={1}", appUrl, appText)
        End With
        ' Each call returns a new array with its own ShareToInfo objects and bitmaps.
        Return ShareListArray
    End Function
End Class
End Namespace
