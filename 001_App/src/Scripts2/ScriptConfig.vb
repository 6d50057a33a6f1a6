' Loads a folder of settings files into ConfigEntry objects and uses each entry to change a ped:
' it may swap the player's model, create prop parts and attach them to bones, and apply a colour
' list and a Section value. LoadDirectory lists the matching files and can create a default file,
' then passes each path to LoadFile. LoadFile reads the name, the source, the flags, the key, the
' Section, up to 99 parts and up to 99 colours into a new entry. ScanDirectory builds lighter
' entries from the same kind of file. Spawn saves the player's current model in the shared
' _playerModel before swapping it, and Cleanup later restores that model and deletes the props
' Spawn created. Save and ReadValue reopen an entry's file through its Category path, using the
' same section and key text ids that LoadFile reads.
Imports GTA
Imports System.Windows.Forms

Namespace Scripts2
    ''' <summary>
    ''' Owns the loaded entries and the set of file names already accepted. The model fields are
    ''' Shared, so every instance and every ConfigEntry.Spawn and Cleanup call works on one copy of
    ''' them.
    ''' </summary>
    Public Class ScriptConfig
        ''' <summary>
        ''' Filled in load order by LoadFile and ScanDirectory. Index and Id of a LoadFile entry are
        ''' its 1-based position at the time it was added.
        ''' </summary>
        Public Entries As New List(Of ConfigEntry)
        ''' <summary>
        ''' Holds the player model that Cleanup restores. It is set here in the constructor and
        ''' replaced by Spawn just before Spawn swaps the player model. Each new ScriptConfig
        ''' overwrites it.
        ''' </summary>
        Private Shared _playerModel As GTA.Model = Nothing
        Private Shared _firstCharacterModel As GTA.Model
        Private Shared _secondCharacterModel As GTA.Model
        Private Shared _thirdCharacterModel As GTA.Model
        ''' <summary>
        ''' Holds the PathText file-name value of each file LoadFile accepted. LoadDirectory
        ''' consults it so that a file with the same name is not loaded twice. Rejected files are
        ''' not added, so they are tried again on the next load.
        ''' </summary>
        Public FileNames As New List(Of String)

        ''' <summary>
        ''' Builds the three character models from text ids and passes each to ModelLoader, then
        ''' records the player's current model. If that model matches none of the three, the second
        ''' character model is recorded instead.
        ''' </summary>
        Public Sub New()
            _firstCharacterModel = New GTA.Model(Localizer.Text(40562, Localizer.TextTableKey))
            ModelLoader.Invoke(_firstCharacterModel, ModelLoader.Request)
            _secondCharacterModel = New GTA.Model(Localizer.Text(40656, Localizer.TextTableKey))
            ModelLoader.Invoke(_secondCharacterModel, ModelLoader.Request)
            _thirdCharacterModel = New GTA.Model(Localizer.Text(40748, Localizer.TextTableKey))
            ModelLoader.Invoke(_thirdCharacterModel, ModelLoader.Request)
            _playerModel = PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel)
            ' The match is done by model hash. For example, a player whose hash equals the first
            ' character model's hash keeps the current model, while any fourth model is replaced
            ' by _secondCharacterModel.
            If Not (ModelHash.Invoke(_playerModel, ModelHash.Hash) = ModelHash.Invoke(_firstCharacterModel, ModelHash.Hash) OrElse ModelHash.Invoke(_playerModel, ModelHash.Hash) = ModelHash.Invoke(_secondCharacterModel, ModelHash.Hash) OrElse ModelHash.Invoke(_playerModel, ModelHash.Hash) = ModelHash.Invoke(_thirdCharacterModel, ModelHash.Hash)) Then
                _playerModel = _secondCharacterModel
            End If
        End Sub

        ''' <summary>
        ''' Only changes pDescriptor when the entry is not selectable. In that case both colours are
        ''' set to the disabled colour and text id 19246 is appended to the existing text.
        ''' Selectable entries leave the descriptor untouched.
        ''' </summary>
        Public Sub FillDescriptor(pEntry As ConfigEntry, ByRef pDescriptor As Scripts.Document.DescriptionElement)
            If Not EntryQuery.Invoke(pEntry, EntryQuery.IsSelectable) Then
                pDescriptor.TextColor = ColorFactory2.Invoke(ColorFactory2.Disabled)
                pDescriptor.HighlightColor = ColorFactory2.Invoke(ColorFactory2.Disabled)
                Writer.Invoke(pDescriptor, ExceptionText.Invoke(pDescriptor, ExceptionText.Text) & Localizer.Text(19246, Localizer.TextTableKey), Writer.SetText)
            End If
        End Sub

        ''' <summary>
        ''' Linear search that returns the first entry bound to pKey, or Nothing if none is. Entries
        ''' with no key default to Keys.None, so a search for Keys.None returns the first unbound
        ''' entry.
        ''' </summary>
        Public Function FindByKey(pKey As System.Windows.Forms.Keys) As ConfigEntry
            For Each entry In Entries
                If entry.Key = pKey Then
                    Return entry
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Matches against Category, which LoadFile and ScanDirectory set to the file's full path,
        ''' not against Name. Both sides are normalised the same way before comparison. The first
        ''' match wins and Nothing is returned when there is none.
        ''' </summary>
        Public Function FindByName(pName As String) As ConfigEntry
            For Each entry In Entries
                If ExceptionText.Invoke(entry.Category, ExceptionText.Normalize) = ExceptionText.Invoke(pName, ExceptionText.Normalize) Then
                    Return entry
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes one new settings file in pFolder and appends its full path to pFiles.
        ''' LoadDirectory relies on the new path being the last item in the list.
        ''' </summary>
        Private Sub CreateDefaultFile(pFolder As String, pPattern As String, ByRef pFiles As List(Of String))
            Dim filePath As String
            Dim stream As IO.StreamWriter
            Dim settings As ScriptNamespace.ScriptHandle
            filePath = pFolder
            ' Makes sure the folder ends in a directory separator before the file name is
            ' appended. A folder given as Data becomes Data plus the separator, and one already
            ' ending in it is left unchanged.
            If Not PromptState.Invoke(filePath, Hasher.Invoke(IO.Path.DirectorySeparatorChar, Hasher.ToText), PromptState.EndsWith) Then
                filePath = filePath & Hasher.Invoke(IO.Path.DirectorySeparatorChar, Hasher.ToText)
            End If
            ' The file name is pPattern with text id 75734 replaced by text id 79512, so the
            ' created file is named after the same pattern used to search for files.
            filePath = filePath & StringReplacer.Invoke(pPattern, Localizer.Text(75734, Localizer.TextTableKey), Localizer.Text(79512, Localizer.TextTableKey), StringReplacer.Replace)
            ' StreamWriter creates the file, or empties it when a file of that name already
            ' exists. One line (text id 79548) is written, flushed and closed before the file is
            ' reopened.
            stream = New IO.StreamWriter(filePath)
            Writer.Invoke(stream, Localizer.Text(79548, Localizer.TextTableKey), Writer.WriteLine)
            ObjectActions.Invoke(stream, ObjectActions.Flush)
            ObjectActions.Invoke(stream, ObjectActions.Close)
            ' The file is reopened through a ScriptHandle, and four keys under section text 142
            ' are requested with the True flag and fixed defaults. These are the same section and
            ' key ids that LoadFile later requests.
            settings = New ScriptNamespace.ScriptHandle(filePath, "")
            ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(79570, Localizer.TextTableKey), True, ArgumentBuilder.ReadString)
            ' Default text id 19230 for key 18792 is the marker that LoadFile turns into an empty
            ' Name and that LoadDirectory searches for.
            ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(19230, Localizer.TextTableKey), True, ArgumentBuilder.ReadString)
            ArgumentBuilder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(25880, Localizer.TextTableKey), True, ArgumentBuilder.ReadString)
            EntityChecker.Invoke(settings, Localizer.Text(79626, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), False, True, EntityChecker.ReadBool)
            pFiles.Add(filePath)
        End Sub

        ''' <summary>
        ''' Loads every matching file not already accepted. With pCreateDefault set, it makes sure
        ''' that some entry carries the empty-name marker, creating and loading a default file if no
        ''' entry does. All errors are caught and reported through DebugOutput and DirectoryHelper,
        ''' so nothing is thrown to the caller.
        ''' </summary>
        Public Sub LoadDirectory(pFolder As String, pPattern As String, pName As String, Optional pCreateDefault As Boolean = True, Optional pSearchOption As IO.SearchOption = IO.SearchOption.TopDirectoryOnly)
            Dim folderInfo As IO.DirectoryInfo
            Dim fileInfos As IO.FileInfo()
            Dim found As Boolean
            Dim files As List(Of String)
            Try
                ' A missing folder is created first, so a first run with no folder yields an empty
                ' listing rather than an exception.
                If Not PathCheck.Invoke(pFolder, PathCheck.DirectoryExists) Then
                    PathCreator.Invoke(pFolder, PathCreator.CreateDirectory)
                End If
                folderInfo = New IO.DirectoryInfo(pFolder)
                files = New List(Of String)
                fileInfos = FileLister.Invoke(folderInfo, pPattern, pSearchOption, FileLister.GetFiles)
                For Each fileItem In fileInfos
                    files.Add(ExceptionText.Invoke(fileItem, ExceptionText.FullName))
                Next
                ' found records whether a default file was already created in this call, so the
                ' later check does not create a second one.
                found = False
                ' When the folder has no matching files, a default file is created and its path
                ' joins the list, so the loop below loads it like any other file.
                If pCreateDefault AndAlso files.Count = 0 Then
                    found = True
                    CreateDefaultFile(pFolder, pPattern, files)
                End If
                ErrorReporter.Invoke(ErrorReporter.Refresh)
                For Each file In files
                    Try
                        ' Each file is preceded by a 250 ms pause, so ten files take at least 2.5
                        ' s. A failure in one file is reported and the loop moves on to the next.
                        Pause.Invoke(250, Pause.Sleep)
                        ' Only the file name is compared, not the full path. With AllDirectories,
                        ' a second file of the same name in another subfolder is therefore
                        ' skipped.
                        If Not FileNames.Contains(PathText.Invoke(file, PathText.FileName)) Then
                            LoadFile(file)
                        End If
                    Catch ex As Exception
                        DebugOutput.Invoke(Localizer.Text(79690, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DebugOutput.Print)
                        DirectoryHelper.Invoke(Localizer.Text(79690, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DirectoryHelper.ShowMessage)
                    End Try
                Next
                ' The marker check runs only when no default file was made above. It looks for any
                ' entry whose Name is empty or equals text id 19230.
                If pCreateDefault Then
                    If Not found Then
                        For Each entry In Entries
                            If CStr(entry.Name) = "" OrElse CStr(entry.Name) = Localizer.Text(19230, Localizer.TextTableKey) Then
                                found = True
                                Exit For
                            End If
                        Next
                    End If
                    ' No entry carries the marker, so another default file is created and loaded
                    ' directly. CreateDefaultFile appended its path last, which is why
                    ' files(files.Count - 1) is used.
                    If Not found Then
                        CreateDefaultFile(pFolder, pPattern, files)
                        LoadFile(files(files.Count - 1))
                    End If
                End If
            Catch ex As Exception
                DebugOutput.Invoke(Localizer.Text(79690, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DebugOutput.Print)
                DirectoryHelper.Invoke(Localizer.Text(79690, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DirectoryHelper.ShowMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Reads one settings file and appends an entry only when the file passes the acceptance
        ''' test. Exceptions are not caught here; LoadDirectory catches them per file.
        ''' </summary>
        Public Sub LoadFile(pPath As String)
            Dim entry As ConfigEntry
            Dim settings As ScriptNamespace.ScriptHandle
            Dim modelName As String
            Dim partIndex As Short
            Dim rgb As ConfigEntry.RgbColor
            settings = New ScriptNamespace.ScriptHandle(pPath, "")
            ' The model name comes from key 18792 in section 142. An empty result falls back to
            ' key 42614 in section 42602, read with the False flag.
            modelName = ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), "", True, ArgumentBuilder.ReadString)
            If modelName = "" Then
                modelName = ArgumentBuilder.Invoke(settings, Localizer.Text(42602, Localizer.TextTableKey), Localizer.Text(42614, Localizer.TextTableKey), "", False, ArgumentBuilder.ReadString)
                If modelName <> "" Then
                    ' When the fallback supplies a name, it is written to both 18792 and 18780
                    ' under section 142, and 18806 is requested with its default. The file then
                    ' carries the values the acceptance test below expects.
                    Logger.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), modelName, Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), modelName, Logger.WriteString)
                    ArgumentBuilder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(25880, Localizer.TextTableKey), True, ArgumentBuilder.ReadString)
                End If
            End If
            ' The file is accepted only if all of these hold: the name is non-empty, the 18806
            ' value differs from its own default text 42642, and the 18780 value is non-empty.
            ' Otherwise nothing is added and the file name is not recorded.
            If modelName <> "" AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(42642, Localizer.TextTableKey), False, ArgumentBuilder.ReadString) <> Localizer.Text(42642, Localizer.TextTableKey) AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), "", False, ArgumentBuilder.ReadString) <> "" Then
                FileNames.Add(PathText.Invoke(pPath, PathText.FileName))
                ' The text 19230 is the marker for an entry with no model, and it is kept in
                ' memory as an empty Name. Save writes it back as the marker.
                If modelName = Localizer.Text(19230, Localizer.TextTableKey) Then
                    modelName = ""
                End If
                ' Id and Index are both Entries.Count + 1. With two entries already loaded, the
                ' new entry gets 3, and its default source text is text id 79736 followed by the
                ' text for 3.
                entry = New ConfigEntry(modelName, ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(79736, Localizer.TextTableKey) & Localizer.Text(Entries.Count + 1, Localizer.NumberKey), True, ArgumentBuilder.ReadString), Entries.Count + 1)
                entry.ConfigFile = settings
                entry.Parent = Me
                entry.Index = Entries.Count + 1
                ' The entry joins Entries before the remaining fields are read. If a later read
                ' throws, the entry stays in the list with whatever fields were already set.
                Entries.Add(entry)
                ' Category holds the full file path. Save, ReadValue and FindByName depend on it.
                entry.Category = pPath
                ' Each of these reads passes the field's current value as the default. A key
                ' missing from the file therefore keeps the field initialiser's value, for example
                ' False, True, Keys.None or "".
                entry.Toggled = EntityChecker.Invoke(settings, Localizer.Text(79766, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), entry.Toggled, True, EntityChecker.ReadBool)
                entry.IsEnabled = EntityChecker.Invoke(settings, Localizer.Text(79626, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), entry.IsEnabled, True, EntityChecker.ReadBool)
                entry.Key = KeyBinder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), entry.Key, True, KeyBinder.ReadKey)
                entry.Section = ArgumentBuilder.Invoke(settings, Localizer.Text(79808, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), CStr(entry.Section), True, ArgumentBuilder.ReadString)

                ' Parts are numbered from 1 and read until the first empty model name, up to
                ' number 99. For example, if parts 1 and 2 exist and 3 is empty, two parts are
                ' read and partIndex ends at 3; a part 4 after that gap is not read.
                partIndex = 1
                ' The key for part n is text id 79844 followed by the text for n. Section 18792
                ' holds the model name, 79860 the bone, 79876, 79904 and 79932 the offset, and
                ' 79960, 79988 and 80016 the rotation. Save writes to the same keys.
                While partIndex < 100 AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString) <> ""
                    entry.AddPart(ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString),
                                  StringWriter.Invoke(settings, Localizer.Text(79860, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger),
                                  New GTA.Math.Vector3(CSng(IntegerWriter.Invoke(settings, Localizer.Text(79876, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)),
                                                       CSng(IntegerWriter.Invoke(settings, Localizer.Text(79904, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)),
                                                       CSng(IntegerWriter.Invoke(settings, Localizer.Text(79932, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble))),
                                  New GTA.Math.Vector3(CSng(IntegerWriter.Invoke(settings, Localizer.Text(79960, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)),
                                                       CSng(IntegerWriter.Invoke(settings, Localizer.Text(79988, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)),
                                                       CSng(IntegerWriter.Invoke(settings, Localizer.Text(80016, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble))))
                    ' IsFrozen is True only when the value read equals text id 196. A missing
                    ' value defaults to text id 160.
                    entry.Parts(entry.Parts.Count - 1).IsFrozen = ArgumentBuilder.Invoke(settings, Localizer.Text(80044, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), Localizer.Text(160, Localizer.TextTableKey), True, ArgumentBuilder.ReadString) = Localizer.Text(196, Localizer.TextTableKey)
                    entry.Parts(entry.Parts.Count - 1).Description = ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString)
                    partIndex += 1S
                End While
                ' When no part was found, each part-1 key the loop reads is requested once more
                ' with the same defaults and the True flag, and the results are discarded. The
                ' entry still has no parts.
                If partIndex = 1 AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString) = "" Then
                    ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString)
                    StringWriter.Invoke(settings, Localizer.Text(79860, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger)
                    IntegerWriter.Invoke(settings, Localizer.Text(79876, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)
                    IntegerWriter.Invoke(settings, Localizer.Text(79904, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)
                    IntegerWriter.Invoke(settings, Localizer.Text(79932, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)
                    IntegerWriter.Invoke(settings, Localizer.Text(79960, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)
                    IntegerWriter.Invoke(settings, Localizer.Text(79988, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)
                    IntegerWriter.Invoke(settings, Localizer.Text(80016, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0.0, True, IntegerWriter.ReadDouble)
                    ArgumentBuilder.Invoke(settings, Localizer.Text(80044, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), Localizer.Text(160, Localizer.TextTableKey), True, ArgumentBuilder.ReadString)
                    ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString)
                End If

                ' IsBlank follows the same rule as IsFrozen: it is True only when the value equals
                ' text id 196, and the default is text id 160.
                entry.IsBlank = ArgumentBuilder.Invoke(settings, Localizer.Text(80084, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(160, Localizer.TextTableKey), True, ArgumentBuilder.ReadString) = Localizer.Text(196, Localizer.TextTableKey)

                partIndex = 1
                ' Colour n is present when key 80140 plus n in section 80118 is non-empty. The
                ' same key supplies red from section 80118, green from 80160 and blue from 80182,
                ' each read as an integer. Reading stops at the first gap or at 99.
                While partIndex < 100 AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(80118, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString) <> ""
                    rgb = New ConfigEntry.RgbColor(StringWriter.Invoke(settings, Localizer.Text(80118, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger),
                                                   StringWriter.Invoke(settings, Localizer.Text(80160, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger),
                                                   StringWriter.Invoke(settings, Localizer.Text(80182, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger))
                    entry.Colors.Add(rgb)
                    partIndex += 1S
                End While
                ' With no colours, the three colour-1 keys are requested with default 0 and the
                ' True flag, and the results are discarded.
                If partIndex = 1 AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(80118, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), "", True, ArgumentBuilder.ReadString) = "" Then
                    StringWriter.Invoke(settings, Localizer.Text(80118, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger)
                    StringWriter.Invoke(settings, Localizer.Text(80160, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger)
                    StringWriter.Invoke(settings, Localizer.Text(80182, Localizer.TextTableKey), Localizer.Text(80140, Localizer.TextTableKey) & Localizer.Text(partIndex, Localizer.NumberKey), 0, True, StringWriter.ReadInteger)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lists matching files and adds a light entry for each file that passes the same
        ''' acceptance test LoadFile uses. It does not check or update FileNames, creates no default
        ''' file, and does not read parts, colours or flags. Errors are caught per file and overall.
        ''' </summary>
        Public Sub ScanDirectory(pFolder As String, pPattern As String, Optional pSearchOption As IO.SearchOption = IO.SearchOption.TopDirectoryOnly)
            Dim entry As ConfigEntry
            Dim folderInfo As IO.DirectoryInfo
            Dim fileInfos As List(Of IO.FileInfo)
            Dim settings As ScriptNamespace.ScriptHandle
            Dim modelName As String
            Try
                If Not PathCheck.Invoke(pFolder, PathCheck.DirectoryExists) Then
                    PathCreator.Invoke(pFolder, PathCreator.CreateDirectory)
                End If
                folderInfo = New IO.DirectoryInfo(pFolder)
                fileInfos = New List(Of IO.FileInfo)
                ' The folder is created when missing, and each file is preceded by a 250 ms pause,
                ' as in LoadDirectory.
                fileInfos.AddRange(FileLister.Invoke(folderInfo, pPattern, pSearchOption, FileLister.GetFiles))
                ErrorReporter.Invoke(ErrorReporter.Refresh)
                For Each fileItem In fileInfos
                    Try
                        Pause.Invoke(250, Pause.Sleep)
                        settings = New ScriptNamespace.ScriptHandle(ExceptionText.Invoke(fileItem, ExceptionText.FullName), "")
                        ' This fallback is the same as LoadFile's: key 42614 in section 42602 is
                        ' used when 18792 is empty, and if it supplies a name that name is written
                        ' to 18792 and 18780.
                        modelName = ArgumentBuilder.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), "", True, ArgumentBuilder.ReadString)
                        If modelName = "" Then
                            modelName = ArgumentBuilder.Invoke(settings, Localizer.Text(42602, Localizer.TextTableKey), Localizer.Text(42614, Localizer.TextTableKey), "", False, ArgumentBuilder.ReadString)
                            If modelName <> "" Then
                                Logger.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), modelName, Logger.WriteString)
                                Logger.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), modelName, Logger.WriteString)
                                ArgumentBuilder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(25880, Localizer.TextTableKey), True, ArgumentBuilder.ReadString)
                            End If
                        End If
                        If modelName <> "" AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(42642, Localizer.TextTableKey), False, ArgumentBuilder.ReadString) <> Localizer.Text(42642, Localizer.TextTableKey) AndAlso ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), "", False, ArgumentBuilder.ReadString) <> "" Then
                            ' The name is cleared before the entry is built, so every entry this
                            ' method adds has an empty Name. Id is Entries.Count + 1, while Index,
                            ' Parent and ConfigFile keep their initial values.
                            modelName = ""
                            entry = New ConfigEntry(modelName, ArgumentBuilder.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Localizer.Text(79736, Localizer.TextTableKey) & Localizer.Text(Entries.Count + 1, Localizer.NumberKey), True, ArgumentBuilder.ReadString), Entries.Count + 1)
                            entry.Category = ExceptionText.Invoke(fileItem, ExceptionText.FullName)
                            entry.Key = KeyBinder.Invoke(settings, Localizer.Text(18806, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), entry.Key, True, KeyBinder.ReadKey)
                            Entries.Add(entry)
                        End If
                    Catch ex As Exception
                        DebugOutput.Invoke(Localizer.Text(80210, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DebugOutput.Print)
                        DirectoryHelper.Invoke(Localizer.Text(80210, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DirectoryHelper.ShowMessage)
                    End Try
                Next
            Catch ex As Exception
                DebugOutput.Invoke(Localizer.Text(80210, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DebugOutput.Print)
                DirectoryHelper.Invoke(Localizer.Text(80210, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), DirectoryHelper.ShowMessage)
            End Try
        End Sub

        ''' <summary>
        ''' One loaded settings file: its model name, its parts, its colours and its flags. It also
        ''' holds the ped it was last applied to. Most methods act on TargetPed, which Spawn sets.
        ''' </summary>
        Public Class ConfigEntry
            ''' <summary>
            ''' Filled by GetModel from the player when the entry has no model of its own. GetIndex
            ''' and CheckCooldown read it.
            ''' </summary>
            Private _model As GTA.Model
            ''' <summary>
            ''' Empty means no model of its own. LoadFile maps the 19230 marker to empty, and Save
            ''' maps empty back to the marker.
            ''' </summary>
            Public Name As Object = ""
            ''' <summary>
            ''' 1-based position in Entries set by LoadFile. GetIndex returns it for default-model
            ''' entries.
            ''' </summary>
            Public Index As Integer = 0 'index
            ''' <summary>
            ''' The value read from key 18780, or text id 79736 plus a number when the key is empty.
            ''' Save writes it back to the same key.
            ''' </summary>
            Public SourcePath As Object
            Public IsActive As Boolean = False
            ''' <summary>
            ''' Applied by ApplyColors in list order. LoadFile fills it from the numbered colour
            ''' keys.
            ''' </summary>
            Public Colors As New List(Of RgbColor)
            ''' <summary>
            ''' Set by Spawn to the ped passed in, and replaced by the player's character after a
            ''' model swap. ApplyColors, RemoveFromPed, Cleanup and DetachProps act on it.
            ''' </summary>
            Public TargetPed As Object = Nothing
            Public Toggled As Boolean = False
            Public Key As System.Windows.Forms.Keys = System.Windows.Forms.Keys.None
            Public IsEnabled As Boolean = True
            ''' <summary>
            ''' Set to the owning ScriptConfig by LoadFile. Entries built by ScanDirectory leave it
            ''' as Nothing.
            ''' </summary>
            Public Parent As Object = Nothing
            Public Section As Object = ""
            ''' <summary>
            ''' The handle LoadFile opened. Save and ReadValue open a fresh handle from Category
            ''' instead.
            ''' </summary>
            Public ConfigFile As Object = Nothing
            ''' <summary>
            ''' Each part keeps its own Model and Entity between Spawn and Cleanup, so the same
            ''' entry object must be used for both calls.
            ''' </summary>
            Public Parts As New List(Of EntryPart)
            ''' <summary>
            ''' When True, Spawn and DetachProps unfreeze the target and call extra actions on it.
            ''' </summary>
            Public IsBlank As Boolean = False
            Public Id As Integer = 0
            ''' <summary>
            ''' Full path of the source file. Save and ReadValue throw when it is empty.
            ''' </summary>
            Public Category As Object = ""

            ''' <summary>
            ''' Does nothing for an empty Section. Otherwise the Section text is requested as a clip
            ''' set, followed by a wait of 0, then passed to MovementStyle with 1.0 for the ped.
            ''' </summary>
            Public Sub ApplyTo(pPed As GTA.Ped)
                If CStr(Section) <> "" Then
                    DirectoryHelper.Invoke(CStr(Section), DirectoryHelper.RequestClipSet)
                    DelayHelper.Invoke(0, DelayHelper.Wait)
                    MovementStyle.Invoke(pPed, CStr(Section), 1.0, MovementStyle.Apply)
                End If
            End Sub

            ''' <summary>
            ''' Replaces _model with the player's current model when the entry counts as the default
            ''' model or has no model. It then dispatches PrepareModel and waits pDelay before
            ''' returning _model. With the default pDelay of 0, the wait is called with 0.
            ''' </summary>
            Public Function GetModel(Optional pDelay As Short = 0) As GTA.Model
                If AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) OrElse Not AmbientEffects.Invoke(Me, AmbientEffects.HasModel) Then
                    _model = PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel)
                End If
                Dispatcher.Invoke(Me, Dispatcher.PrepareModel)
                DelayHelper.Invoke(pDelay, DelayHelper.Wait)
                Return _model
            End Function

            ''' <summary>
            ''' Does nothing when the list is empty. Otherwise the outfit is reset once, then after
            ''' 100 ms each colour is offered to a native check on TargetPed.
            ''' </summary>
            Public Sub ApplyColors()
                If Colors.Count > 0 Then
                    Dispatcher.Invoke(Me, Dispatcher.ResetOutfit)
                    DelayHelper.Invoke(100, DelayHelper.Wait)
                    For Each rgb In Colors
                        ' The second native call, with an extra 0, runs only for colours the first
                        ' call returned True for. The colours are handled in list order.
                        If GTA.Native.Function.Call(Of Boolean)(CType(16728047655949133597UL, GTA.Native.Hash), CType(TargetPed, GTA.Ped), rgb.Red, rgb.Green, rgb.Blue) Then
                            GTA.Native.Function.Call(CType(2750315038012726912UL, GTA.Native.Hash), CType(TargetPed, GTA.Ped), rgb.Red, rgb.Green, rgb.Blue, 0)
                        End If
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Acts only when IsEnabled is set: it waits 100 ms and then makes one native call on
            ''' TargetPed.
            ''' </summary>
            Public Sub RemoveFromPed()
                If IsEnabled Then
                    DelayHelper.Invoke(100, DelayHelper.Wait)
                    GTA.Native.Function.Call(CType(5039218013098765667UL, GTA.Native.Hash), CType(TargetPed, GTA.Ped))
                End If
            End Sub

            Public Function HasParts() As Boolean
                Return (Parts.Count > 0)
            End Function

            ''' <summary>
            ''' Each call creates a new EntryPart, so parts are separate objects kept in the order
            ''' added. Save uses that order for the part numbers.
            ''' </summary>
            Public Sub AddPart(pModelName As String, pBoneIndex As Integer, pOffset As GTA.Math.Vector3, pRotation As GTA.Math.Vector3)
                Dim vB = New EntryPart
                vB.ModelName = pModelName
                vB.BoneIndex = pBoneIndex
                vB.Offset = pOffset
                vB.Rotation = pRotation

                Parts.Add(vB)
            End Sub

            ''' <summary>
            ''' True when the entry counts as the default model or its name is a model number.
            ''' </summary>
            Public Function IsReady() As Boolean
                Return (AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) OrElse AmbientEffects.Invoke(Me, AmbientEffects.IsModelNumber))
            End Function

            ''' <summary>
            ''' Applies the entry to pPed and returns False only when the entry has no model or the
            ''' ped does not exist. Otherwise it returns True, even when the prop step failed and
            ''' was reported.
            ''' </summary>
            Public Function Spawn(pPed As GTA.Ped, Optional pReuseProps As Boolean = False, Optional pFadeOut As Boolean = False, Optional pFadeIn As Boolean = False, Optional pUnfreeze As Boolean = False, Optional pDelay As Integer = 100) As Boolean
                Dim pitch As Double
                Dim heading As Double
                ' pDelay is reused for every pause in the player-swap branch, so 0 skips all of
                ' them.
                If pDelay > 0 Then
                    DelayHelper.Invoke(pDelay, DelayHelper.Wait)
                End If
                ' With no model, a message built from Name is shown for 10000 ms, then the method
                ' waits 2000 ms and returns before TargetPed is changed.
                If Not AmbientEffects.Invoke(Me, AmbientEffects.HasModel) Then
                    DelayRunner.Invoke(Localizer.Text(108486, Localizer.TextTableKey) & CStr(Name) & Localizer.Text(108550, Localizer.TextTableKey), 10000, DelayRunner.Show)
                    DelayHelper.Invoke(2000, DelayHelper.Wait)
                    Return False
                End If

                ' TargetPed is set before the existence check, so a missing ped still replaces the
                ' previous target.
                TargetPed = pPed
                If Not PedQuery.Invoke(CType(TargetPed, GTA.Entity), PedQuery.Exists) Then
                    Return False
                End If
                ' The target is frozen and its tasks are cleared before any change. Cleanup
                ' freezes it again, and it is unfrozen here only by pUnfreeze or IsBlank.
                VehicleFlags.Invoke(TargetPed, True, VehicleFlags.Freeze)
                ObjectActions.Invoke(TargetPed, ObjectActions.ClearTasks)
                If pFadeOut Then
                    DelayHelper.Invoke(100, DelayHelper.FadeOut)
                    DelayHelper.Invoke(200, DelayHelper.Wait)
                End If

                ' The model swap happens only when the target is the player's character and the
                ' entry changes the player. Spawning onto any other ped skips straight to the
                ' props.
                If ControlOps.Invoke(TargetPed, ControlOps.Handle) = ControlOps.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), ControlOps.Handle) AndAlso AmbientEffects.Invoke(Me, AmbientEffects.ChangesPlayer) Then
                    ' The player's current model is saved in the shared field before the swap, and
                    ' Cleanup restores that model. A second Spawn before Cleanup replaces it with
                    ' the already-swapped model.
                    ScriptConfig._playerModel = PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel)
                    PlayerModelSync.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), ModelHash.Invoke(PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel), ModelHash.Hash), PlayerModelSync.BeforeChange)
                    PlayerModelSync.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), ModelHash.Invoke(PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel), ModelHash.Hash), PlayerModelSync.AfterChange)
                    If pDelay > 0 Then
                        DelayHelper.Invoke(pDelay, DelayHelper.Wait)
                    End If
                    ' The camera pitch and heading are captured before the native model call and
                    ' written back after the refresh, so the view keeps its angle across the swap.
                    pitch = CameraAngles.Invoke(CameraAngles.Pitch)
                    heading = CameraAngles.Invoke(CameraAngles.Heading)
                    GTA.Native.Function.Call(CType(45540521788082230UL, GTA.Native.Hash), ModelHashes.Invoke(ModelHashes.Player), EntityDistance.Invoke(Me, EntityDistance.ModelHash))
                    PedUpdater.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), 2000, PedUpdater.Refresh)
                    CameraControl.Invoke(CSng(heading), CameraControl.SetHeading)
                    CameraControl.Invoke(CSng(pitch), CameraControl.SetPitch)
                    If pUnfreeze Then
                        VehicleFlags.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), False, VehicleFlags.Freeze)
                    End If
                    If pDelay > 0 Then
                        DelayHelper.Invoke(pDelay, DelayHelper.Wait)
                    End If
                    ' After the swap, TargetPed is fetched again from the player, so the props
                    ' below attach to the ped the player now has.
                    TargetPed = ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character)
                    Dispatcher.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), Dispatcher.SetupPlayer)
                End If

                Try
                    Dim missing = New List(Of String)
                    ' Without reuse, parts are handled in three passes. All models are requested
                    ' first, with a 500 ms timeout each, and objects within 1.5 of the ped are
                    ' cleared. The props are then created near the player, and finally they are
                    ' attached.
                    If Not pReuseProps Then
                        For Each part In Parts
                            part.Model = New GTA.Model(CStr(part.ModelName))
                            ModelRequester.Invoke(part.Model, 500, ModelRequester.RequestWithTimeout)
                            Try
                                Dim position = PositionUtil.Invoke(TargetPed, PositionUtil.Position)
                                ' A failure while clearing one part's area is ignored, so the
                                ' remaining parts still get their models.
                                AreaCleaner.Invoke(part.Model, position, 1.5, Nothing, AreaCleaner.ClearObjects)
                            Catch ex As Exception
                            End Try
                        Next
                        DelayHelper.Invoke(10, DelayHelper.Wait)
                        For Each part In Parts
                            If Not ModelState.Invoke(part.Model, ModelState.IsLoaded) Then
                                missing.Add(Localizer.Text(108614, Localizer.TextTableKey) & CStr(part.ModelName))
                            End If
                            ' The prop is created even when its model did not load within the
                            ' timeout. The next pass attaches only props that exist.
                            part.Entity = PropFactory.Invoke(part.Model, PositionFactory.Invoke(15.0, 15.0, True, PositionFactory.NearPlayer), False, False, PropFactory.CreateProp)
                        Next
                        DelayHelper.Invoke(10, DelayHelper.Wait)
                        For Each part In Parts
                            If PedQuery.Invoke(CType(part.Entity, GTA.Entity), PedQuery.Exists) Then
                                part.attach(CType(TargetPed, GTA.Ped))
                            Else
                                missing.Add(Localizer.Text(108654, Localizer.TextTableKey) & CStr(part.ModelName))
                            End If
                        Next
                    Else
                        ' Reuse assumes part.Model was set by an earlier Spawn without
                        ' pReuseProps. Each existing prop is detached and deleted, and a new one
                        ' is created from that model.
                        For Each part In Parts
                            If PedQuery.Invoke(CType(part.Entity, GTA.Entity), PedQuery.Exists) Then
                                PlayerSetter.Invoke(part.Entity, PlayerSetter.Detach)
                                PlayerSetter.Invoke(part.Entity, PlayerSetter.Delete)
                                part.Entity = Nothing
                            End If
                            part.Entity = PropFactory.Invoke(part.Model, PositionFactory.Invoke(15.0, 15.0, True, PositionFactory.NearPlayer), False, False, PropFactory.CreateProp)
                            If PedQuery.Invoke(CType(part.Entity, GTA.Entity), PedQuery.Exists) Then
                                part.attach(CType(TargetPed, GTA.Ped))
                            End If
                        Next
                    End If
                    ' Blank entries unfreeze the target, make a native call with 0 and 0, and
                    ' dispatch ReleaseProps before the outfit is reset and applied.
                    If IsBlank Then
                        VehicleFlags.Invoke(TargetPed, False, VehicleFlags.Freeze)
                        GTA.Native.Function.Call(CType(4945100874290747328UL, GTA.Native.Hash), CType(TargetPed, GTA.Ped), 0, 0)
                        Dispatcher.Invoke(Me, Dispatcher.ReleaseProps)
                    End If
                    Dispatcher.Invoke(Me, Dispatcher.ResetOutfit)
                    Dispatcher.Invoke(Me, Dispatcher.ApplyOutfit)
                Catch ex As Exception
                    ' Any exception in the prop and outfit steps is shown through Notifier. The
                    ' fade-in still runs, and the method returns True.
                    Notifier.Invoke(Localizer.Text(108690, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), True, True, True, "", 0, Notifier.Show)
                End Try

                ' The fade-in is wrapped in 200 ms waits on both sides, so pFadeIn adds at least
                ' 400 ms plus the fade.
                If pFadeIn Then
                    DelayHelper.Invoke(200, DelayHelper.Wait)
                    DelayHelper.Invoke(100, DelayHelper.FadeIn)
                    DelayHelper.Invoke(200, DelayHelper.Wait)
                End If
                Return True
            End Function

            ''' <summary>
            ''' Undoes Spawn. If the target is the player and the entry changes the player, the
            ''' model stored in _playerModel is restored. Every existing part entity is deleted, and
            ''' the target ends frozen with its tasks cleared.
            ''' </summary>
            Public Sub Cleanup(Optional pFadeOut As Boolean = False, Optional pFadeIn As Boolean = False)
                Dim pitch As Double
                Dim heading As Double
                If pFadeOut Then
                    DelayHelper.Invoke(100, DelayHelper.FadeOut)
                    DelayHelper.Invoke(200, DelayHelper.Wait)
                End If
                ' TargetPed set by Spawn decides whether the player's model is restored. A
                ' TargetPed of Nothing, or any non-player ped, skips the restore.
                If EntityMatcher.Invoke(CType(TargetPed, GTA.Entity), ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), EntityMatcher.IsSame) Then
                    If AmbientEffects.Invoke(Me, AmbientEffects.ChangesPlayer) Then
                        pitch = CameraAngles.Invoke(CameraAngles.Pitch)
                        heading = CameraAngles.Invoke(CameraAngles.Heading)
                        ' The restore needs the saved model loaded within 1000 ms. Otherwise a
                        ' notice is shown and the player keeps the swapped model, while the props
                        ' are still removed.
                        If ModelRequester.Invoke(ScriptConfig._playerModel, 1000, ModelRequester.RequestWithTimeout) Then
                            GTA.Native.Function.Call(CType(45540521788082230UL, GTA.Native.Hash), ModelHashes.Invoke(ModelHashes.Player), ModelHash.Invoke(ScriptConfig._playerModel, ModelHash.Hash))
                            CameraControl.Invoke(CSng(heading), CameraControl.SetHeading)
                            CameraControl.Invoke(CSng(pitch), CameraControl.SetPitch)
                            DelayHelper.Invoke(500, DelayHelper.Wait)
                            ' The two PlayerModelSync calls run only after a successful restore,
                            ' in the order BeforeRestore then AfterRestore, mirroring the pair
                            ' Spawn makes after its swap.
                            PlayerModelSync.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), ModelHash.Invoke(PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel), ModelHash.Hash), PlayerModelSync.BeforeRestore)
                            PlayerModelSync.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), ModelHash.Invoke(PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel), ModelHash.Hash), PlayerModelSync.AfterRestore)
                        Else
                            Notifier.Invoke(Localizer.Text(108730, Localizer.TextTableKey), True, True, True, "", 0, Notifier.Show)
                        End If
                    End If
                End If

                ' Each part is detached, unfrozen and deleted inside its own Try, so one failure
                ' does not stop the rest. Part.Entity itself is not cleared.
                Try
                    For Each part In Parts
                        Try
                            If PedQuery.Invoke(CType(part.Entity, GTA.Entity), PedQuery.Exists) Then
                                PlayerSetter.Invoke(part.Entity, PlayerSetter.Detach)
                                VehicleFlags.Invoke(part.Entity, False, VehicleFlags.Freeze)
                                PlayerSetter.Invoke(part.Entity, PlayerSetter.Delete)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                    DelayRunner.Invoke(Localizer.Text(108824, Localizer.TextTableKey) & ExceptionText.Invoke(ex, ExceptionText.Message), 10000, DelayRunner.Show)
                End Try

                ' The target is frozen again and its tasks cleared only if it still exists.
                If PedQuery.Invoke(CType(TargetPed, GTA.Entity), PedQuery.Exists) Then
                    VehicleFlags.Invoke(TargetPed, True, VehicleFlags.Freeze)
                    ObjectActions.Invoke(TargetPed, ObjectActions.ClearTasks)
                End If
                If pFadeIn Then
                    DelayHelper.Invoke(200, DelayHelper.Wait)
                    DelayHelper.Invoke(100, DelayHelper.FadeIn)
                    DelayHelper.Invoke(200, DelayHelper.Wait)
                End If
            End Sub

            ''' <summary>
            ''' Ids of zero or below are replaced by a positive value. SourcePath is stored as
            ''' given.
            ''' </summary>
            Public Sub New(pName As String, pSourcePath As String, Optional pId As Integer = 0)
                Name = pName
                Id = pId
                If Id <= 0 Then
                    If Parent IsNot Nothing Then
                        Id = DirectCast(Parent, ScriptConfig).Entries.Count + 1
                    Else
                        Id = 1
                    End If
                End If
                SourcePath = pSourcePath
            End Sub

            ''' <summary>
            ''' True for an empty Name or for a Name whose normalised form equals the 19230 marker.
            ''' </summary>
            Private Function HasNoModel() As Boolean
                Return (CStr(Name) = "" OrElse ExceptionText.Invoke(Name, ExceptionText.Normalize) = Localizer.Text(19230, Localizer.TextTableKey))
            End Function

            ''' <summary>
            ''' True for a default-model entry or for a Name that PathCheck accepts as a number.
            ''' </summary>
            Private Function IsKnownModel() As Boolean
                Return (AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) OrElse PathCheck.Invoke(CStr(Name), PathCheck.IsNumber))
            End Function

            ''' <summary>
            ''' Shared helper that takes the entry as Object and returns a Boolean boxed as Object.
            ''' Nothing for pEntry returns True without any prompt.
            ''' </summary>
            Public Shared Function CreateOverlay(pEntry As Object, pText As Object, pDocument As Object) As Object
                Dim entryModel As GTA.Model
                If pEntry IsNot Nothing Then
                    ' The entry's model is requested with a 500 ms timeout before the prompt,
                    ' whether or not the prompt is then shown.
                    entryModel = ModelGetter.Invoke(pEntry, 0, ModelGetter.FromObject)
                    ModelRequester.Invoke(entryModel, 500, ModelRequester.RequestWithTimeout)
                    If Not AmbientEffects.Invoke(pEntry, AmbientEffects.SkipsPrompt) Then
                        ' The dialog text is text id 108882, then the entry's Name, then text id
                        ' 108936. When the dialog result converts to True, the method returns
                        ' False; otherwise it returns True.
                        If BoolConverter.Invoke(EntityLookup.Invoke(DialogInvoker.Invoke(Localizer.Text(108882, Localizer.TextTableKey) & CStr(CType(pEntry, ConfigEntry).Name) & Localizer.Text(108936, Localizer.TextTableKey), CStr(pText), True, Localizer.Text(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.Text(17452, Localizer.TextTableKey), 0, DialogInvoker.Show), EntityLookup.Result), BoolConverter.ToBoolean) Then
                            If pDocument IsNot Nothing Then
                                ' AnimationStartTime is stamped on both dialog outcomes when a
                                ' document is given, so the caller's animation restarts after the
                                ' prompt.
                                CType(pDocument, Scripts.Document).AnimationStartTime = GameClock.Invoke(GameClock.Now)
                            End If
                            Return False
                        End If
                        If pDocument IsNot Nothing Then
                            CType(pDocument, Scripts.Document).AnimationStartTime = GameClock.Invoke(GameClock.Now)
                        End If
                    End If
                End If
                Return True
            End Function

            ''' <summary>
            ''' Acts only when the entry is not the default model and _model still compares equal to
            ''' Nothing. A numeric Name becomes a model hash requested for 1000 ms. Any other name
            ''' shows a dialog for 3000 ms and falls back to the player's model, requested for 200
            ''' ms.
            ''' </summary>
            Private Sub EnsureModel()
                If Not AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) AndAlso ModelComparer.Invoke(_model, Nothing, ModelComparer.AreEqual) Then
                    If AmbientEffects.Invoke(Me, AmbientEffects.IsModelNumber) Then
                        _model = New GTA.Model(NumberParser.Invoke(CStr(Name), NumberParser.ToHash))
                        ModelRequester.Invoke(_model, 1000, ModelRequester.RequestWithTimeout)
                    Else
                        DialogInvoker.Invoke(Localizer.Text(109110, Localizer.TextTableKey), "", False, Localizer.Text(18758, Localizer.TextTableKey), True, 0.3, 0, 80, Localizer.Text(17452, Localizer.TextTableKey), 3000, DialogInvoker.Show)
                        _model = PedModel.Invoke(ModelFactory.Invoke(ModelHashes.Invoke(ModelHashes.Player), ModelFactory.Character), PedModel.GetModel)
                        ModelRequester.Invoke(_model, 200, ModelRequester.RequestWithTimeout)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Returns numbers from two sources: Index for default-model entries and the model hash
            ''' for all others. An entry with Index 3 and the default model returns 3.
            ''' </summary>
            Public Function GetIndex() As Integer
                Dispatcher.Invoke(Me, Dispatcher.PrepareModel)
                If AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) Then
                    Return Index
                End If
                Return ModelHash.Invoke(_model, ModelHash.Hash)
            End Function

            ''' <summary>
            ''' Returns True when the model looks usable after up to two PrepareModel attempts.
            ''' Failing that, it spawns a test ped and waits up to 10 s for it to exist. The test
            ''' ped is deleted once it exists.
            ''' </summary>
            Public Function CheckCooldown() As Boolean
                Dim isValid As Boolean
                Dim testPed As GTA.Ped
                Dim startTime As DateTime
                Dim testModel As GTA.Model
                Dispatcher.Invoke(Me, Dispatcher.PrepareModel)
                isValid = AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) OrElse (AmbientEffects.Invoke(Me, AmbientEffects.HasModel) AndAlso ModelState.Invoke(_model, ModelState.IsLoaded))
                If Not isValid Then
                    ' PrepareModel is dispatched a second time and the same test repeated before
                    ' the slower spawn test is tried.
                    Dispatcher.Invoke(Me, Dispatcher.PrepareModel)
                    isValid = AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel) OrElse (AmbientEffects.Invoke(Me, AmbientEffects.HasModel) AndAlso ModelState.Invoke(_model, ModelState.IsLoaded))
                End If
                If Not isValid Then
                    DirectoryHelper.Invoke(Localizer.Text(109254, Localizer.TextTableKey), DirectoryHelper.ShowMessage)
                    testModel = ModelGetter.Invoke(Me, 0, ModelGetter.FromEntry)
                    ModelLoader.Invoke(testModel, ModelLoader.Request)
                    ' The test ped is created near the player from the model obtained through
                    ' ModelGetter, after that model is passed to ModelLoader.
                    testPed = PedSpawner.Invoke(ModelGetter.Invoke(Me, 0, ModelGetter.FromEntry), PositionFactory.Invoke(50.0, 15.0, True, PositionFactory.NearPlayer), PedSpawner.CreatePed)
                    startTime = GameClock.Invoke(GameClock.Now)
                    ' The loop ends when the ped exists, when 10 seconds have elapsed, or when
                    ' Backspace is held. Each pass shows the elapsed seconds rounded with 0
                    ' digits, waits 0, and pumps ErrorReporter.
                    Do While Not PedQuery.Invoke(testPed, PedQuery.Exists) AndAlso SpanCalculator.Invoke(ElapsedCalculator.Invoke(GameClock.Invoke(GameClock.Now), startTime, ElapsedCalculator.Subtract), SpanCalculator.TotalSeconds) < 10.0
                        DirectoryHelper.Invoke(Localizer.Text(109352, Localizer.TextTableKey) & DoubleText.Invoke(Rounder.Invoke(SpanCalculator.Invoke(ElapsedCalculator.Invoke(GameClock.Invoke(GameClock.Now), startTime, ElapsedCalculator.Subtract), SpanCalculator.TotalSeconds), 0, Rounder.Round), DoubleText.Format) & Localizer.Text(109448, Localizer.TextTableKey), DirectoryHelper.ShowMessage)
                        If KeyState.Invoke(System.Windows.Forms.Keys.Back, KeyState.IsPressed) Then
                            Exit Do
                        End If
                        DelayHelper.Invoke(0, DelayHelper.Wait)
                        ErrorReporter.Invoke(ErrorReporter.Pump)
                    Loop
                    ' Only a ped that exists after the loop makes the result True, so a timeout or
                    ' a Backspace abort returns False.
                    If PedQuery.Invoke(testPed, PedQuery.Exists) Then
                        PlayerSetter.Invoke(testPed, PlayerSetter.Delete)
                        isValid = True
                    End If
                    ' Shows an empty message, replacing the countdown text shown in the loop.
                    DirectoryHelper.Invoke("", DirectoryHelper.ShowMessage)
                End If
                Return isValid
            End Function

            ''' <summary>
            ''' The opposite of IsDefaultModel: True for every entry with a model of its own.
            ''' </summary>
            Public Function IsInactive() As Boolean
                Return Not AmbientEffects.Invoke(Me, AmbientEffects.IsDefaultModel)
            End Function

            ''' <summary>
            ''' Releases the props without deleting them. Blank entries first unfreeze the target
            ''' and set its state to 0. Each existing prop is then frozen and gets the same native
            ''' call with False that attach makes, with per-part errors ignored.
            ''' </summary>
            Public Sub DetachProps()
                If IsBlank Then
                    VehicleFlags.Invoke(TargetPed, False, VehicleFlags.Freeze)
                    PedActions.Invoke(TargetPed, 0, PedActions.SetState)
                End If
                For Each part In Parts
                    Try
                        If PedQuery.Invoke(CType(part.Entity, GTA.Entity), PedQuery.Exists) Then
                            VehicleFlags.Invoke(part.Entity, True, VehicleFlags.Freeze)
                            GTA.Native.Function.Call(CType(2980682187891773776UL, GTA.Native.Hash), CType(part.Entity, GTA.Prop), False)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End Sub

            ''' <summary>
            ''' Reads one value from the entry's file in the form pType asks for and returns it as
            ''' text. The default is parsed as an integer for tpInteger and tpKey and as a double
            ''' for tpFloat, so pDefault must be numeric text in those cases.
            ''' </summary>
            Public Function ReadValue(pSection As String, pKey As String, pDefault As String, pType As TConfigType) As String
                Dim settings As ScriptNamespace.ScriptHandle
                ' Entries without a Category have no file to read, so the method throws with text
                ' id 109512.
                If CStr(Category) = "" Then
                    Throw New Exception(Localizer.Text(109512, Localizer.TextTableKey))
                End If
                settings = New ScriptNamespace.ScriptHandle(CStr(Category), "")
                If pType = TConfigType.tpInteger Then
                    Return Localizer.Text(StringWriter.Invoke(settings, pSection, pKey, NumberParser.Invoke(pDefault, NumberParser.ToInteger), True, StringWriter.ReadInteger), Localizer.NumberKey)
                ElseIf pType = TConfigType.tpFloat Then
                    Return DoubleText.Invoke(IntegerWriter.Invoke(settings, pSection, pKey, DoubleParser.Invoke(pDefault, DoubleParser.ToDouble), True, IntegerWriter.ReadDouble), DoubleText.Format)
                ElseIf pType = TConfigType.tpKey Then
                    ' Keys are stored as their integer value, so a pDefault of "0" means
                    ' Keys.None, and the result is the number as text.
                    Return Localizer.Text(CInt(KeyBinder.Invoke(settings, pSection, pKey, CType(NumberParser.Invoke(pDefault, NumberParser.ToInteger), System.Windows.Forms.Keys), True, KeyBinder.ReadKey)), Localizer.NumberKey)
                Else
                    ' tpString and any value outside the enum are read as plain strings.
                    Return ArgumentBuilder.Invoke(settings, pSection, pKey, pDefault, True, ArgumentBuilder.ReadString)
                End If
            End Function

            ''' <summary>
            ''' Writes the entry back to the file at Category under the same section and key ids
            ''' LoadFile reads, so a saved file loads with the same Name, source, flags, Section,
            ''' parts and IsBlank. Key and Colors are not written here.
            ''' </summary>
            Public Sub Save()
                Dim settings As ScriptNamespace.ScriptHandle
                If CStr(Category) = "" Then
                    Throw New Exception(Localizer.Text(109612, Localizer.TextTableKey))
                End If
                settings = New ScriptNamespace.ScriptHandle(CStr(Category), "")
                ' An empty Name is the marker LoadFile read, and is written back as that marker.
                Logger.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), If(CStr(Name) = "", Localizer.Text(19230, Localizer.TextTableKey), CStr(Name)), Logger.WriteString)
                ' SourcePath goes to key 18780, the value LoadFile's acceptance test requires to
                ' be non-empty.
                Logger.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), CStr(SourcePath), Logger.WriteString)
                FileWriter.Invoke(settings, Localizer.Text(79766, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), Toggled, FileWriter.WriteBool)
                FileWriter.Invoke(settings, Localizer.Text(79626, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), IsEnabled, FileWriter.WriteBool)
                Logger.Invoke(settings, Localizer.Text(79808, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), CStr(Section), Logger.WriteString)
                ' Parts are numbered from IndexOf + 1, which matches the 1-based numbering
                ' LoadFile reads, provided each part appears in the list only once.
                For Each part In Parts
                    Logger.Invoke(settings, Localizer.Text(18780, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), CStr(part.Description), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(18792, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), CStr(part.ModelName), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(79860, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), Localizer.Text(part.BoneIndex, Localizer.NumberKey), Logger.WriteString)
                    ' IsFrozen is written as a boolean, while LoadFile compares the text it reads
                    ' with text id 196.
                    FileWriter.Invoke(settings, Localizer.Text(80044, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), part.IsFrozen, FileWriter.WriteBool)
                    ' Offset and rotation components are written as formatted text, and LoadFile
                    ' reads them back as doubles.
                    Logger.Invoke(settings, Localizer.Text(79876, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), FloatText.Invoke(part.Offset.X, FloatText.Format), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(79904, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), FloatText.Invoke(part.Offset.Y, FloatText.Format), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(79932, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), FloatText.Invoke(part.Offset.Z, FloatText.Format), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(79960, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), FloatText.Invoke(part.Rotation.X, FloatText.Format), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(79988, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), FloatText.Invoke(part.Rotation.Y, FloatText.Format), Logger.WriteString)
                    Logger.Invoke(settings, Localizer.Text(80016, Localizer.TextTableKey), Localizer.Text(79844, Localizer.TextTableKey) & Localizer.Text(Parts.IndexOf(part) + 1, Localizer.NumberKey), FloatText.Invoke(part.Rotation.Z, FloatText.Format), Logger.WriteString)
                Next
                FileWriter.Invoke(settings, Localizer.Text(80084, Localizer.TextTableKey), Localizer.Text(142, Localizer.TextTableKey), IsBlank, FileWriter.WriteBool)
            End Sub

            ''' <summary>
            ''' One colour as three integers, passed unchanged to the native calls in ApplyColors.
            ''' The values are not checked or clamped.
            ''' </summary>
            Public Class RgbColor
                Public Red As Integer
                Public Green As Integer
                Public Blue As Integer

                Public Sub New(pRed As Integer, pGreen As Integer, pBlue As Integer)
                    Red = pRed
                    Green = pGreen
                    Blue = pBlue
                End Sub
            End Class

            ''' <summary>
            ''' One prop of an entry. ModelName and the vectors come from the file, while Model and
            ''' Entity are filled in by Spawn.
            ''' </summary>
            Public Class EntryPart
                ''' <summary>
                ''' Written back by Save under section 18780 for this part.
                ''' </summary>
                Public Description As Object = ""
                Public ModelName As Object
                Public Model As GTA.Model 'Model of prop if cmd is spawning one. 
                Public Entity As Object = Nothing 'Actual prop object when created. 
                Public Offset As GTA.Math.Vector3
                Public Rotation As GTA.Math.Vector3 'Rotation vector. 
                Public BoneIndex As Integer 'bone index
                Public Ped As Object = Nothing ' player prop is attached to. 
                Public IsFrozen As Boolean = False

                ''' <summary>
                ''' Entity must already hold a created prop. The bone is looked up from BoneIndex on
                ''' the ped, and new copies of Offset and Rotation are passed to EntityAttacher with
                ''' fixed flags.
                ''' </summary>
                Public Sub attach(pUser As GTA.Ped)
                    Ped = pUser

                    'Attach prop. 
                    EntityAttacher.Invoke(CType(Entity, GTA.Entity), CType(Ped, GTA.Entity), 0, BoneLookup.Invoke(CType(Ped, GTA.Ped), BoneIndex, BoneLookup.GetBoneIndex), New GTA.Math.Vector3(Offset.X, Offset.Y, Offset.Z), New GTA.Math.Vector3(Rotation.X, Rotation.Y, Rotation.Z), False, False, False, False, True, False, EntityAttacher.Attach)
                    GTA.Native.Function.Call(CType(2980682187891773776UL, GTA.Native.Hash), CType(Entity, GTA.Prop), False)
                End Sub
            End Class

            ''' <summary>
            ''' Selects the parsing in ReadValue. Only tpInteger, tpFloat and tpKey have their own
            ''' branches.
            ''' </summary>
            Public Enum TConfigType As Integer
                tpInteger = 1
                tpFloat = 2
                tpString = 3
                tpKey = 4
            End Enum
        End Class
    End Class
End Namespace
