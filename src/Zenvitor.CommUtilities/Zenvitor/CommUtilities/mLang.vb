' Loads localized strings from the XML files of a language directory and answers lookups for the
' current language, optionally falling back to English. Init must run first: it reads the saved
' language name from Config, builds one LangInfo per file, sorts the entries and picks the one
' whose LanguageName matches. Get then resolves a key through GetLangVal, which reads root
' attributes, colon-separated paths or named child elements, and signals a miss with a marker
' string. Setting CurrentLanguageName saves the choice through Config and switches the current
' entry.
Imports System.Xml
Imports System.IO
Imports System.Web
Namespace Zenvitor.CommUtilities
Friend Class mLang
    Private m_curLanguageName As String = String.Empty
    Private m_curLangInfo As LangInfo = Nothing
    Private m_langInfos As LangInfo()
    Private m_langDir As String = String.Empty
    Private m_rootNodeName As String = String.Empty
    ''' <summary>
    ''' Cached on first lookup. It stays Nothing, and is searched for again on each use, while no
    ''' entry is named English in any letter case.
    ''' </summary>
    Private m_englishLangInfo As LangInfo = Nothing
    Private ReadOnly Property EnglishLangInfo() As LangInfo
        Get
            If m_englishLangInfo Is Nothing Then
                For Each info As LangInfo In m_langInfos
                    If info.LanguageName.ToLower() = "english" Then
                        m_englishLangInfo = info
                        Exit For
                    End If
                Next
            End If
            Return m_englishLangInfo
        End Get
    End Property
    Public ReadOnly Property LangInfos() As LangInfo()
        Get
            Return m_langInfos
        End Get
    End Property
    ''' <summary>
    ''' A file that fails to load as XML makes Init throw. A directory with no accepted files leaves
    ''' m_langInfos as Nothing, so later Get calls only log and return an empty string.
    ''' </summary>
    Public Sub Init(Optional LangDir As String = "", Optional ReadImage As Boolean = True)
        m_curLanguageName = Config.GetLang()
        If String.IsNullOrEmpty(LangDir) Then
            LangDir = Path.Combine(Application.StartupPath, "Lang")
        End If
        If Directory.Exists(LangDir) Then
            m_langDir = LangDir
            Dim cnt As Integer = 0
            Dim files As String() = Directory.GetFiles(LangDir, "*.xml", SearchOption.TopDirectoryOnly)
            For Each f As String In files
                Dim xdoc As XmlDocument = New XmlDocument()
                ' With no resolver, external DTDs or entities referenced by a file are not
                ' fetched.
                xdoc.XmlResolver = Nothing
                xdoc.Load(f)
                Dim xRoot As XmlNode = xdoc.SelectSingleNode("/")
                If xRoot.HasChildNodes Then
                    For Each node As XmlNode In xRoot.ChildNodes
                        If (node.NodeType <> XmlNodeType.XmlDeclaration) Then
                            ' Only a top-level element with a LangName attribute becomes an entry;
                            ' files without one are skipped.
                            If node.Attributes("LangName") IsNot Nothing Then
                                ' Overwritten for each entry, so it ends up holding the root name
                                ' of the last file accepted.
                                m_rootNodeName = node.Name
                                ' Grows the array by one element per accepted entry; cnt is the
                                ' next free index.
                                ReDim Preserve m_langInfos(cnt)
                                m_langInfos(cnt) = New LangInfo()
                                ' The file name is the language key: Lang\German.xml gives
                                ' LanguageName German, and German.png or German.jpg is looked for
                                ' beside it.
                                Dim langName As String = Path.GetFileNameWithoutExtension(f)
                                With m_langInfos(cnt)
                                    .XMLDocument = xdoc
                                    .File = f
                                    .LanguageName = langName
                                    .DisplayName = node.Attributes("LangName").Value
                                    .ImageFile = GetCountryImageFile(langName)
                                    If .ImageFile IsNot Nothing Then
                                        Dim strImg2x As String = Path.Combine(Path.GetDirectoryName(.ImageFile), Path.GetFileNameWithoutExtension(.ImageFile) & "@2x.png")
                                        If (File.Exists(strImg2x)) Then
                                            .ImageFile2x = strImg2x
                                        End If
                                    End If
                                    ' With ReadImage False, only the file paths are recorded and
                                    ' the images stay unset.
                                    If ReadImage = True Then
                                        .Image = GetCountryImage(.ImageFile)
                                        If Not String.IsNullOrEmpty(.ImageFile2x) Then
                                            .Image2x = GetCountryImage(.ImageFile2x)
                                        End If
                                    End If
                                    .Attributes = GetAttributesDic(node)
                                End With
                                cnt += 1
                            End If
                        End If
                    Next
                End If
            Next
            If m_langInfos IsNot Nothing Then
                ' The order comes from LangInfo's own comparison.
                Array.Sort(m_langInfos)
            End If
            Me.UpdateCurrentLangInfo()
        Else
            Throw New Exception(String.Format("The '{0}' directory doesn't exist", LangDir))
        End If
    End Sub
    ''' <summary>
    ''' Resolution order: first the current language; if that value is empty and fallback is on,
    ''' English. A miss marker is then either replaced by the English value or turned into the key
    ''' wrapped in hashes, so key "title" gives "#title#". Errors, including a missing English
    ''' entry, are logged and give an empty string.
    ''' </summary>
    Public Function [Get](Key As String, Optional isAttrib As Boolean = False, Optional ReturnEnglishIfDoesnExist As Boolean = False) As String
        Try
            If Me.m_langInfos IsNot Nothing Then
                ' With no current entry the value starts empty, and only the English fallback can
                ' fill it.
                Dim value As String = If(Me.m_curLangInfo IsNot Nothing, GetLangVal(Me.m_curLangInfo, Key, isAttrib), String.Empty)
                If String.IsNullOrEmpty(value) Then
                    If ReturnEnglishIfDoesnExist Then value = GetLangVal(Me.EnglishLangInfo, Key, isAttrib)
                End If

                If Not String.IsNullOrEmpty(value) AndAlso value = "KEY_NOT_EXIST" Then

                    If ReturnEnglishIfDoesnExist Then
                        value = GetLangVal(Me.EnglishLangInfo, Key, isAttrib)
                    Else
                        Return "#" & Key & "#"
                    End If

                End If

                Return value
            Else
                ' Caught just below, so callers get an empty string rather than this exception.
                Throw New Exception("Need to init first")
            End If
        Catch ex As Exception
            Logger.e(ex)
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Looks up one key in one LangInfo and returns "KEY_NOT_EXIST" when nothing matches, so that
    ''' Get can tell a miss from an empty text.
    ''' </summary>
    Private Function GetLangVal(langInfo As LangInfo, key As String, isAttrib As Boolean) As String
        If isAttrib Then
            ' Attribute mode reads the root element's attributes collected during Init, such as
            ' LangName.
            If langInfo.Attributes.ContainsKey(key) Then
                Return langInfo.Attributes(key)
            Else
                Return "KEY_NOT_EXIST"
            End If
        Else
            Try

                Dim rootNode As XmlElement = langInfo.XMLDocument.DocumentElement
                ' A colon path maps to XPath below the root: "menu:file" first tries element
                ' menu/file and returns its text.
                If key.Contains(":") Then
                    Dim nodeText As String = key.Replace(":", "/")
                    Dim node As XmlNode = rootNode.SelectSingleNode(nodeText)
                    If node IsNot Nothing Then
                        Return node.InnerText
                    Else
                        ' Failing that, the last segment is read as an attribute of its parent, so
                        ' "menu:file" then returns attribute file of element menu.
                        Dim attrib As String = nodeText.Substring(nodeText.LastIndexOf("/") + 1)
                        nodeText = nodeText.Substring(0, nodeText.LastIndexOf("/"))

                        node = rootNode.SelectSingleNode(nodeText)
                        If node IsNot Nothing Then
                            If node.Attributes(attrib) IsNot Nothing Then
                                Return node.Attributes(attrib).Value
                            Else
                                Return "KEY_NOT_EXIST"
                            End If
                        Else
                            Return "KEY_NOT_EXIST"
                        End If
                    End If
                Else
                    ' Errors while building the dictionary are ignored; the lookup below then uses
                    ' whatever entries were added.
                    Try
                        ' Built once per LangInfo and cached: each direct child of the root that
                        ' has a name attribute maps that name to its inner text, and for a
                        ' repeated name the first one is kept.
                        If langInfo.Items Is Nothing Then
                            langInfo.Items = New Dictionary(Of String, String)()
                            For Each node As XmlNode In rootNode.ChildNodes
                                If (node.Attributes IsNot Nothing) Then
                                    Dim attrib As XmlAttribute = node.Attributes("name")
                                    If attrib IsNot Nothing Then
                                        If Not langInfo.Items.ContainsKey(attrib.Value) Then
                                            langInfo.Items.Add(attrib.Value, node.InnerText)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                    If langInfo.Items.ContainsKey(key) Then
                        Return langInfo.Items(key)
                    Else

                        Return "KEY_NOT_EXIST"
                    End If
                End If
            Catch ex As Exception
                Logger.e(ex)
                Return String.Empty
            End Try
        End If
    End Function
    Public Property CurrentLanguageName() As String
        Get
            Return m_curLanguageName
        End Get
        Set(value As String)
            ' Only a changed name is saved and re-resolved; assigning the same name does nothing.
            If value <> m_curLanguageName Then
                m_curLanguageName = value
                Config.SetLang(m_curLanguageName)
                UpdateCurrentLangInfo()

            End If

        End Set
    End Property
    Private Sub UpdateCurrentLangInfo()
        ' Runs, once entries are loaded, when there is no current entry or its name differs. If
        ' no entry matches, the previous one stays current.
        If m_langInfos IsNot Nothing AndAlso (m_curLangInfo Is Nothing OrElse m_curLangInfo IsNot Nothing _
AndAlso m_curLangInfo.LanguageName <> m_curLanguageName) Then

            For Each l As LangInfo In m_langInfos
                If l.LanguageName = CurrentLanguageName Then
                    m_curLangInfo = l
                    Return
                End If

            Next
        End If

    End Sub
    Private Function GetCountryImageFile(fileName As String) As String

        ' PNG is tried before JPG; the result is Nothing when neither file exists.
        Dim exts As String() = New String() {"png", "jpg"}
        For Each ext As String In exts
            Dim imgPath As String = Path.Combine(m_langDir, fileName & "." & ext)
            If File.Exists(imgPath) Then
                Return imgPath
            End If
        Next

        Return Nothing
    End Function
    Private Function GetCountryImage(imgPath As String) As Image
        Dim img As Image
        ' A Nothing path fails File.Exists, so the result is Nothing.
        If File.Exists(imgPath) Then
            Using fs As FileStream = File.OpenRead(imgPath)
                Using streamImage As Image = Image.FromStream(fs)
                    ' Copies the image into a new Bitmap so the stream and the decoded image can
                    ' be disposed while the returned copy stays usable.
                    img = New Bitmap(streamImage)
                End Using
            End Using
        Else
            img = Nothing
        End If
        Return img

    End Function
    Private Function GetAttributesDic(node As XmlNode) As Dictionary(Of String, String)
        Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        ' Copies every attribute of the node, LangName included, keyed by attribute name.
        For Each attrib As XmlAttribute In node.Attributes
            Dim key As String = attrib.Name
            Dim value As String = attrib.Value
            dic.Add(key, value)
        Next
        Return dic
    End Function
End Class
End Namespace
