' Binds a WPF skin's named elements to module-level control fields and replaces their captions
' with text from an optional language file. loadLanguageXml fills the shared language document,
' and CurrentSkin supplies the element tree. SetControlVariables then looks up every control
' through getElementByName, which hands each found element to LanguageFix. LanguageFix asks
' getLanguageText for a translation and, when one exists, records the element's original caption
' into langCreate.xml through CreateLangPres before overwriting it. Captions are translated only
' if the language file is loaded before SetControlVariables runs, and a name that is missing or of
' another type leaves its field Nothing without stopping the other lookups.
Imports System.Windows

Public Module Skin
    ''' <summary>
    ''' Shared language document read by getLanguageText. Nothing means no language is active, so
    ''' every caption keeps its skin text.
    ''' </summary>
    Dim xml As Xml.XmlDocument
    ''' <summary>
    ''' Loads the language file used by getLanguageText. Any load error, or a root element not named
    ''' BelbeNo, leaves xml as Nothing, and every lookup then falls back to the caller's
    ''' alternative text.
    ''' </summary>
    Sub loadLanguageXml(filename As String)
        Try
            ' A fresh document is assigned before loading, so a second call discards the previous
            ' language even if this load then fails.
            xml = New Xml.XmlDocument
            ' Clearing the resolver keeps Load from fetching external DTDs or entities referenced
            ' by the file.
            xml.XmlResolver = Nothing
            xml.Load(filename)
            ' Only the root name is checked here; the entries under it are read later by
            ' getLanguageText, one tag name at a time.
            If xml.DocumentElement.Name <> "BelbeNo" Then
                xml = Nothing
            End If
        Catch
            xml = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Root of the loaded skin. Every getElementByName call searches its logical tree, so it must
    ''' be set before SetControlVariables.
    ''' </summary>
    Public CurrentSkin As UIElement
    ''' <summary>
    ''' The fields from here on are filled by SetControlVariables, each from the skin element whose
    ''' Name equals the field name. A field holds Nothing when that element is missing or is not of
    ''' the declared type.
    ''' </summary>
    Public tabMain As Windows.Controls.TabControl
    Public tabSearchLoad As Windows.Controls.TabItem
    Public tabExtFunctions As Windows.Controls.TabItem
    Public tabSettings As Windows.Controls.TabItem
    Public mniFile As Windows.Controls.MenuItem
    Public mniCheckForUpdates As Windows.Controls.MenuItem
    Public mniAvailableSoftware As Windows.Controls.MenuItem
    Public mniAlneVoWebsite As Windows.Controls.MenuItem
    Public mniExit As Windows.Controls.MenuItem
    Public mniExtra As Windows.Controls.MenuItem
    Public mniReconnect As Windows.Controls.MenuItem
    Public mniClearDownloadList As Windows.Controls.MenuItem
    Public mniGoToDownloadDir As Windows.Controls.MenuItem
    Public mniHelp As Windows.Controls.MenuItem
    Public mniCommandLine As Windows.Controls.MenuItem
    Public mniDebugMode As Windows.Controls.MenuItem
    Public mniSupport As Windows.Controls.MenuItem
    Public mniLanguage As Windows.Controls.MenuItem
    Public mniGroovesharkGermany As Windows.Controls.MenuItem
    Public mniFacebook As Windows.Controls.MenuItem
    Public mniDonate As Windows.Controls.MenuItem

    ''' <summary>
    ''' Search and download page controls, filled by SetBasicView.
    ''' </summary>
    Public txtSearch As Windows.Controls.TextBox
    Public btnSearch As Windows.Controls.Button
    Public btnPopularSongs As Windows.Controls.Button
    Public btnSelectAll As Windows.Controls.Button
    Public btnDeselectAll As Windows.Controls.Button
    Public btnInvertSelection As Windows.Controls.Button
    Public btnAddToDownloadList As Windows.Controls.Button
    Public txtResultFilter As Windows.Controls.TextBox
    Public dagSearch As Windows.Controls.DataGrid
    Public pgbDownloadState As Windows.Controls.ProgressBar
    Public btnDownload As Windows.Controls.Button
    Public dagDownload As Windows.Controls.DataGrid
    Public txtDebug As Windows.Controls.TextBox

    ''' <summary>
    ''' Batch search and playlist controls, filled by SetExtFunctionView.
    ''' </summary>
    Public tabExFuncBatch As Windows.Controls.TabItem
    Public tabExFuncPlaylists As Windows.Controls.TabItem
    Public grpBatchSearch As Windows.Controls.GroupBox
    Public txtBatchSearch As Windows.Controls.TextBox
    Public btnBatchSearch As Windows.Controls.Button
    Public btnImportBatch As Windows.Controls.Button
    Public grpLogin As Windows.Controls.GroupBox
    Public txtBatchDescription As Windows.Controls.TextBlock
    Public txtLoginName As Windows.Controls.TextBox
    Public lblLoginName As Windows.Controls.Label
    Public txtLoginPass As Windows.Controls.PasswordBox
    Public lblLoginPass As Windows.Controls.Label
    Public grpPlaylists As Windows.Controls.GroupBox
    Public btnLoginFetchPlaylists As Windows.Controls.Button
    Public grpPlaylistById As Windows.Controls.GroupBox
    Public txtPlaylistId As Windows.Controls.TextBox
    Public btnFetchPlaylistById As Windows.Controls.Button
    Public cmbFetchPlaylists As Windows.Controls.ComboBox
    Public btnFetchPlaylists As Windows.Controls.Button

    ''' <summary>
    ''' Settings page controls, filled by SetSettingsView.
    ''' </summary>
    Public tabConfigList As Windows.Controls.TabControl
    Public tabConfigDownload As Windows.Controls.TabItem
    Public tabConfigVarious As Windows.Controls.TabItem
    Public grpBaseDir As Windows.Controls.GroupBox
    Public txtBaseDir As Windows.Controls.TextBox
    Public btnBaseDir As Windows.Controls.Button
    Public grpPattern As Windows.Controls.GroupBox
    Public cmbPattern As Windows.Controls.ComboBox
    Public lblPatternPreview As Windows.Controls.Label
    Public lblPatternInfo As Windows.Controls.Label
    Public grpExistingFileHandling As Windows.Controls.GroupBox
    Public rbtExistingSkip As Windows.Controls.RadioButton
    Public rbtExistingOverwrite As Windows.Controls.RadioButton
    Public rbtExistingAutoRename As Windows.Controls.RadioButton
    Public grpVarious As Windows.Controls.GroupBox
    Public chkUncheckSearchResults As Windows.Controls.CheckBox
    Public chkAutoCheckUpdates As Windows.Controls.CheckBox
    Public chkMp3Gain As Windows.Controls.CheckBox
    Public lblMp3GainDb As Windows.Controls.Label
    Public sldMp3GainDb As Windows.Controls.Slider
    Public grpProxy As Windows.Controls.GroupBox
    Public tabConfigConnection As Windows.Controls.TabItem
    Public lblProxy As Windows.Controls.Label
    Public txtProxy As Windows.Controls.TextBox
    Public lblProxyUser As Windows.Controls.Label
    Public txtProxyUser As Windows.Controls.TextBox
    Public lblProxyPass As Windows.Controls.Label
    Public txtProxyPass As Windows.Controls.PasswordBox
    Public btnProxyTest As Windows.Controls.Button
    Public btnSave As Windows.Controls.Button

    ''' <summary>
    ''' Resolves every control field in one pass, reading tabMain first and then the three views in
    ''' order. getElementByName reports its own failures, so only an exception that escapes it
    ''' reaches the catch here, such as one from the logical tree search. Every field after the
    ''' failing lookup then keeps its previous value.
    ''' </summary>
    Public Sub SetControlVariables()
        Try
            tabMain = getElementByName(Of Windows.Controls.TabControl)("tabMain")
            SetBasicView()
            SetExtFunctionView()
            SetSettingsView()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each field is set independently. The order of lookups only changes the order in which new
    ''' entries are appended to langCreate.xml.
    ''' </summary>
    Private Sub SetBasicView()
        tabSearchLoad = getElementByName(Of Windows.Controls.TabItem)("tabSearchLoad")
        tabExtFunctions = getElementByName(Of Windows.Controls.TabItem)("tabExtFunctions")
        tabSettings = getElementByName(Of Windows.Controls.TabItem)("tabSettings")
        mniFile = getElementByName(Of Windows.Controls.MenuItem)("mniFile")
        mniCheckForUpdates = getElementByName(Of Windows.Controls.MenuItem)("mniCheckForUpdates")
        mniAvailableSoftware = getElementByName(Of Windows.Controls.MenuItem)("mniAvailableSoftware")
        mniAlneVoWebsite = getElementByName(Of Windows.Controls.MenuItem)("mniAlneVoWebsite")
        mniExit = getElementByName(Of Windows.Controls.MenuItem)("mniExit")
        mniExtra = getElementByName(Of Windows.Controls.MenuItem)("mniExtra")
        mniReconnect = getElementByName(Of Windows.Controls.MenuItem)("mniReconnect")
        mniClearDownloadList = getElementByName(Of Windows.Controls.MenuItem)("mniClearDownloadList")
        mniGoToDownloadDir = getElementByName(Of Windows.Controls.MenuItem)("mniGoToDownloadDir")
        mniLanguage = getElementByName(Of Windows.Controls.MenuItem)("mniLanguage")
        mniHelp = getElementByName(Of Windows.Controls.MenuItem)("mniHelp")
        mniCommandLine = getElementByName(Of Windows.Controls.MenuItem)("mniCommandLine")
        mniDebugMode = getElementByName(Of Windows.Controls.MenuItem)("mniDebugMode")
        mniSupport = getElementByName(Of Windows.Controls.MenuItem)("mniSupport")
        mniGroovesharkGermany = getElementByName(Of Windows.Controls.MenuItem)("mniGroovesharkGermany")
        mniDonate = getElementByName(Of Windows.Controls.MenuItem)("mniDonate")
        mniFacebook = getElementByName(Of Windows.Controls.MenuItem)("mniFacebook")
        txtSearch = getElementByName(Of Windows.Controls.TextBox)("txtSearch")
        btnSearch = getElementByName(Of Windows.Controls.Button)("btnSearch")
        btnPopularSongs = getElementByName(Of Windows.Controls.Button)("btnPopularSongs")
        btnSelectAll = getElementByName(Of Windows.Controls.Button)("btnSelectAll")
        btnDeselectAll = getElementByName(Of Windows.Controls.Button)("btnDeselectAll")
        btnInvertSelection = getElementByName(Of Windows.Controls.Button)("btnInvertSelection")
        btnAddToDownloadList = getElementByName(Of Windows.Controls.Button)("btnAddToDownloadList")
        txtResultFilter = getElementByName(Of Windows.Controls.TextBox)("txtResultFilter")
        dagSearch = getElementByName(Of Windows.Controls.DataGrid)("dagSearch")
        pgbDownloadState = getElementByName(Of Windows.Controls.ProgressBar)("pgbDownloadState")
        btnDownload = getElementByName(Of Windows.Controls.Button)("btnDownload")
        dagDownload = getElementByName(Of Windows.Controls.DataGrid)("dagDownload")
        txtDebug = getElementByName(Of Windows.Controls.TextBox)("txtDebug")
    End Sub
    ''' <summary>
    ''' txtBatchDescription is a TextBlock, so LanguageFix replaces its Text rather than a Content
    ''' or Header.
    ''' </summary>
    Private Sub SetExtFunctionView()
        tabExFuncBatch = getElementByName(Of Windows.Controls.TabItem)("tabExFuncBatch")
        tabExFuncPlaylists = getElementByName(Of Windows.Controls.TabItem)("tabExFuncPlaylists")
        grpBatchSearch = getElementByName(Of Windows.Controls.GroupBox)("grpBatchSearch")
        txtBatchDescription = getElementByName(Of Windows.Controls.TextBlock)("txtBatchDescription")
        txtBatchSearch = getElementByName(Of Windows.Controls.TextBox)("txtBatchSearch")
        btnBatchSearch = getElementByName(Of Windows.Controls.Button)("btnBatchSearch")
        btnImportBatch = getElementByName(Of Windows.Controls.Button)("btnImportBatch")
        grpLogin = getElementByName(Of Windows.Controls.GroupBox)("grpLogin")
        txtLoginName = getElementByName(Of Windows.Controls.TextBox)("txtLoginName")
        lblLoginName = getElementByName(Of Windows.Controls.Label)("lblLoginName")
        txtLoginPass = getElementByName(Of Windows.Controls.PasswordBox)("txtLoginPass")
        lblLoginPass = getElementByName(Of Windows.Controls.Label)("lblLoginPass")
        btnLoginFetchPlaylists = getElementByName(Of Windows.Controls.Button)("btnLoginFetchPlaylists")
        grpPlaylists = getElementByName(Of Windows.Controls.GroupBox)("grpPlaylists")
        cmbFetchPlaylists = getElementByName(Of Windows.Controls.ComboBox)("cmbFetchPlaylists")
        btnFetchPlaylists = getElementByName(Of Windows.Controls.Button)("btnFetchPlaylists")
        grpPlaylistById = getElementByName(Of Windows.Controls.GroupBox)("grpPlaylistById")
        txtPlaylistId = getElementByName(Of Windows.Controls.TextBox)("txtPlaylistId")
        btnFetchPlaylistById = getElementByName(Of Windows.Controls.Button)("btnFetchPlaylistById")
    End Sub

    ''' <summary>
    ''' The Label, RadioButton and CheckBox elements here are translated through their Content.
    ''' TextBox, PasswordBox, ComboBox and Slider have no branch in LanguageFix and come back
    ''' unchanged.
    ''' </summary>
    Private Sub SetSettingsView()
        tabConfigList = getElementByName(Of Windows.Controls.TabControl)("tabConfigList")
        tabConfigDownload = getElementByName(Of Windows.Controls.TabItem)("tabConfigDownload")
        tabConfigVarious = getElementByName(Of Windows.Controls.TabItem)("tabConfigVarious")
        grpBaseDir = getElementByName(Of Windows.Controls.GroupBox)("grpBaseDir")
        txtBaseDir = getElementByName(Of Windows.Controls.TextBox)("txtBaseDir")
        btnBaseDir = getElementByName(Of Windows.Controls.Button)("btnBaseDir")
        grpPattern = getElementByName(Of Windows.Controls.GroupBox)("grpPattern")
        cmbPattern = getElementByName(Of Windows.Controls.ComboBox)("cmbPattern")
        lblPatternPreview = getElementByName(Of Windows.Controls.Label)("lblPatternPreview")
        lblPatternInfo = getElementByName(Of Windows.Controls.Label)("lblPatternInfo")
        grpExistingFileHandling = getElementByName(Of Windows.Controls.GroupBox)("grpExistingFileHandling")
        rbtExistingSkip = getElementByName(Of Windows.Controls.RadioButton)("rbtExistingSkip")
        rbtExistingOverwrite = getElementByName(Of Windows.Controls.RadioButton)("rbtExistingOverwrite")
        rbtExistingAutoRename = getElementByName(Of Windows.Controls.RadioButton)("rbtExistingAutoRename")
        grpVarious = getElementByName(Of Windows.Controls.GroupBox)("grpVarious")
        chkUncheckSearchResults = getElementByName(Of Windows.Controls.CheckBox)("chkUncheckSearchResults")
        chkAutoCheckUpdates = getElementByName(Of Windows.Controls.CheckBox)("chkAutoCheckUpdates")
        chkMp3Gain = getElementByName(Of Windows.Controls.CheckBox)("chkMp3Gain")
        lblMp3GainDb = getElementByName(Of Windows.Controls.Label)("lblMp3GainDb")
        sldMp3GainDb = getElementByName(Of Windows.Controls.Slider)("sldMp3GainDb")
        grpProxy = getElementByName(Of Windows.Controls.GroupBox)("grpProxy")
        tabConfigConnection = getElementByName(Of Windows.Controls.TabItem)("tabConfigConnection")
        lblProxy = getElementByName(Of Windows.Controls.Label)("lblProxy")
        txtProxy = getElementByName(Of Windows.Controls.TextBox)("txtProxy")
        lblProxyUser = getElementByName(Of Windows.Controls.Label)("lblProxyUser")
        txtProxyUser = getElementByName(Of Windows.Controls.TextBox)("txtProxyUser")
        lblProxyPass = getElementByName(Of Windows.Controls.Label)("lblProxyPass")
        txtProxyPass = getElementByName(Of Windows.Controls.PasswordBox)("txtProxyPass")
        btnProxyTest = getElementByName(Of Windows.Controls.Button)("btnProxyTest")
        btnSave = getElementByName(Of Windows.Controls.Button)("btnSave")
    End Sub


    ''' <summary>
    ''' Finds the element by its Name in CurrentSkin's logical tree, applies LanguageFix, then casts
    ''' to T. Example: asking for a Button named txtSearch finds a TextBox, so TryCast yields
    ''' Nothing and no message is shown. A name absent from the skin shows Error: Skin Problem,
    ''' check txtSearch Not found, and also returns Nothing.
    ''' </summary>
    Public Function getElementByName(Of T As DependencyObject)(name As String) As T
        ' The search runs outside the Try, so an exception from FindLogicalNode goes to the caller
        ' instead of to the message box below.
        Dim element As DependencyObject = LogicalTreeHelper.FindLogicalNode(CurrentSkin, name)
        Try
            If element Is Nothing Then
                ' Throwing here routes the missing case through the catch, giving it the same
                ' message and Nothing result as any failure in LanguageFix.
                Throw New Exception("Not found")
            End If
            ' LanguageFix runs inside the Try. An error while writing langCreate.xml therefore
            ' also makes this return Nothing, even though the element exists.
            Return TryCast(LanguageFix(element, name), T)
        Catch ex As Exception
            MsgBox("Error: Skin Problem, check " + name + " " + ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the caption property by control type: Content for Button, Label, RadioButton and
    ''' CheckBox, Header for TabItem, MenuItem and GroupBox, and Text for TextBlock. It returns the
    ''' same object it was given.
    ''' </summary>
    Private Function LanguageFix(element As DependencyObject, name As String) As DependencyObject
        'language Fix
        Dim neuString = getLanguageText(name, "")
        ' The first probe passes an empty alternative. getLanguageText then returns only a
        ' translation, or empty when there is none or no language is loaded, and records nothing.
        ' As a result, langCreate.xml gains entries only for names that already have a non-empty
        ' translation.
        If neuString <> "" Then
            If TypeOf element Is Windows.Controls.Button Then
                Dim btn As Windows.Controls.Button = TryCast(element, Windows.Controls.Button)
                ' The return value is discarded. The call passes the current caption as the
                ' alternative so that getLanguageText records it in langCreate.xml. It must come
                ' before the assignment, because otherwise the translation would be recorded
                ' instead of the skin's own text.
                getLanguageText(name, btn.Content)
                btn.Content = neuString
                Return btn
            End If
            If TypeOf element Is Windows.Controls.TabItem Then
                Dim btn As Windows.Controls.TabItem = TryCast(element, Windows.Controls.TabItem)
                ' This follows the same pattern as the Button branch: record the original Header,
                ' then overwrite it.
                getLanguageText(name, btn.Header)
                btn.Header = neuString
                Return btn
            End If
            If TypeOf element Is Windows.Controls.MenuItem Then
                Dim btn As Windows.Controls.MenuItem = TryCast(element, Windows.Controls.MenuItem)
                getLanguageText(name, btn.Header)
                btn.Header = neuString
                Return btn
            End If
            If TypeOf element Is Windows.Controls.GroupBox Then
                Dim btn As Windows.Controls.GroupBox = TryCast(element, Windows.Controls.GroupBox)
                getLanguageText(name, btn.Header)
                btn.Header = neuString
                Return btn
            End If
            If TypeOf element Is Windows.Controls.TextBlock Then
                Dim btn As Windows.Controls.TextBlock = TryCast(element, Windows.Controls.TextBlock)
                getLanguageText(name, btn.Text)
                btn.Text = neuString
                Return btn
            End If
            If TypeOf element Is Windows.Controls.Label Then
                Dim btn As Windows.Controls.Label = TryCast(element, Windows.Controls.Label)
                getLanguageText(name, btn.Content)
                btn.Content = neuString
                Return btn
            End If
            ' RadioButton and CheckBox derive from ToggleButton, not Button, so the Button branch
            ' above does not catch them.
            If TypeOf element Is Windows.Controls.RadioButton Then
                Dim btn As Windows.Controls.RadioButton = TryCast(element, Windows.Controls.RadioButton)
                getLanguageText(name, btn.Content)
                btn.Content = neuString
                Return btn
            End If
            If TypeOf element Is Windows.Controls.CheckBox Then
                Dim btn As Windows.Controls.CheckBox = TryCast(element, Windows.Controls.CheckBox)
                getLanguageText(name, btn.Content)
                btn.Content = neuString
                Return btn
            End If

        End If


        ' Reached when there is no translation or the type has no branch above, so the element
        ' keeps its skin caption.
        Return element
    End Function

    ''' <summary>
    ''' Returns the string attribute of the first language-file element whose tag equals name, or
    ''' else alternative. Example: with a btnSearch element whose string attribute is Find, calling
    ''' with btnSearch and Search records Search under btnSearch in langCreate.xml and returns Find.
    ''' With no language loaded, the same call returns Search and writes nothing.
    ''' </summary>
    Public Function getLanguageText(name As String, alternative As String) As String
        If xml IsNot Nothing Then
            ' An empty alternative skips recording, which lets LanguageFix ask for a translation
            ' without writing a file.
            If alternative <> "" Then
                CreateLangPres(name, alternative)
            End If
            Try
                ' Tags are matched anywhere in the document, so with duplicate entries the first
                ' in document order wins. A missing tag makes the indexer return Nothing, the next
                ' line then throws, and the empty catch turns that into the alternative.
                Dim xmlElem As Xml.XmlElement = xml.GetElementsByTagName(name)(0)
                ' An element without a string attribute yields an empty string rather than the
                ' alternative.
                Return xmlElem.GetAttribute("string")
            Catch ex As Exception
            End Try
        End If
        Return alternative
    End Function

    ''' <summary>
    ''' Writes the langCreate.xml document with an entry for name holding data. An existing entry of
    ''' that name is replaced, so each name appears once. A new name is appended under the root.
    ''' </summary>
    Public Sub CreateLangPres(name As String, data As String)
        Dim langFile As String = MainWindow.GetAppPathSpecial("", "langCreate.xml")

        ' This local document shadows the module's language document, so recording never changes
        ' the active translation.
        Dim xml As New Xml.XmlDocument()
        xml.XmlResolver = Nothing
        ' The entry is created before Load, but Load keeps the same document object, so the entry
        ' still belongs to xml and can be appended or swapped in below. name must be a valid XML
        ' element name, or CreateElement throws.
        Dim newEntry As Xml.XmlElement = xml.CreateElement(name)
        newEntry.SetAttribute("string", data)

        If IO.File.Exists(langFile) Then
            ' The whole file is read and rewritten on every call, so each recorded caption costs a
            ' full load and save.
            xml.Load(langFile)
            ' The search covers the whole tree, but ReplaceChild only replaces direct children of
            ' the root. A match found deeper than the root's children therefore makes it throw.
            Dim relev As Xml.XmlNodeList = xml.GetElementsByTagName(name)
            If relev.Count = 0 Then
                xml.DocumentElement.AppendChild(newEntry)
            Else
                xml.DocumentElement.ReplaceChild(newEntry, relev(0))
            End If
        Else
            ' A new file starts with the BelbeNo root that loadLanguageXml requires.
            xml.LoadXml("<BelbeNo english=""English"" name=""English"" icon=""english.gif""></BelbeNo>")
            ' The loaded text has no declaration or leading nodes, so FirstChild is the BelbeNo
            ' root.
            xml.FirstChild.AppendChild(newEntry)
        End If
        ' Save overwrites the file in place. Failures here propagate to the caller, which for
        ' LanguageFix ends in getElementByName's catch.
        xml.Save(langFile)
    End Sub



End Module
