' Imports a zip package of XML translation files for one plugin as a background service task. Run
' creates the task and hands its worker to RunTask. The worker opens a session and a transaction,
' then counts the package's .xml entries to size the progress bar and enforce the license limit.
' It then streams each entry through unpacking, validation and saving. The plugin's existing
' translation files are deleted only after the first file has validated, and version keys are
' tracked across every file in the package.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Linq
Imports Jade.Data
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports Jade.Core.Internals
Imports ProspectDirector.Core.Plugins
Imports CyleDex.Services.Manage
Imports CyleDex.Server.My.Resources

Namespace Services.Manage

    Friend NotInheritable Class ImportTranslationsTask : Inherits ServiceTask

#Region " Member Variables "

        Private ReadOnly PluginID As Guid
        Private ReadOnly Package As PackageDTO
        ''' <summary>
        ''' Holds keys of the form versionPath|version for the whole run, so a duplicate is caught
        ''' even when it sits in another file; matching ignores case, so "a|1.0" and "A|1.0"
        ''' collide.
        ''' </summary>
        Private ReadOnly Versions As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#End Region

        Private Sub New(pluginID As Guid, package As PackageDTO)
            Me.PluginID = pluginID
            Me.Package = package
        End Sub

        Friend Shared Function Run(pluginID As Guid, package As PackageDTO) As TaskDTO
            Dim task As New ImportTranslationsTask(pluginID, package)
            ' The state argument is unused by the worker. The caller gets back only a TaskDTO
            ' built from the task Id.
            task.RunTask(AddressOf task.ImportTranslations, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub ImportTranslations(state As Object)
            Try
                Using New CoreSession
                    Using New CoreTransaction
                        ImportTranslations()
                    End Using
                End Using
            Catch x As TranslationException
                AddError(x.Message)
                Failed = True
            End Try
        End Sub

        Private Sub ImportTranslations()
            ' Three steps per file, advanced after unpacking, after validation and after saving; a
            ' package with 4 .xml files gives 12 steps. Counting reads the archive once, and
            ' UnPackFiles opens it a second time.
            AddSteps(CountTranslationFiles() * 3)
            Dim delete As Boolean = True
            For Each translation As Translation In UnPackFiles()
                NextStep(1)
                Validate(translation)
                NextStep(1)
                ' The flag makes the old files be deleted exactly once, after the first file has
                ' passed validation and just before it is saved. If the first file is invalid,
                ' nothing is deleted.
                If delete Then
                    DeleteTranslations()
                    delete = False
                End If
                SaveTranslation(translation)
                NextStep(1)
            Next
        End Sub

        Private Function CountTranslationFiles() As Integer
            Dim count As Integer = 0
            Using stream As New FileStream(Package.FilePath, FileMode.Open, FileAccess.Read)
                Using zip As New ZipArchive(stream, ZipArchiveMode.Read, True)
                    For Each entry As ZipArchiveEntry In zip.Entries
                        If IsTranslationFile(entry) Then
                            count += 1
                        End If
                    Next
                End Using
            End Using
            ' An archive whose entries are all folders or non-.xml files ends up here. The license
            ' check is skipped when HasUnlimited is true, and a count equal to the maximum is
            ' still allowed.
            If count = 0 Then
                Throw New TranslationException("No translation files found.")
            End If
            If Not MaxTranslationValidator.HasUnlimited() Then
                Dim max As Integer = MaxTranslationValidator.GetMax()
                If count > max Then
                    Throw New TranslationException("Package contains more translations files than your license allows.")
                End If
            End If
            Return count
        End Function

        Private Function UnPackTranslation(entry As ZipArchiveEntry) As Translation
            SetAction(UNPACKING_TRANSLATION_FILE, entry.FullName)
            Dim translation As Translation
            Using input As Stream = entry.Open()
                ' SetLineInfo keeps line numbers so validation messages can report them.
                ' PreserveWhitespace keeps text content exactly as it appears in the file.
                Dim doc As XDocument = XDocument.Load(input, LoadOptions.SetLineInfo Or LoadOptions.PreserveWhitespace)
                translation = New Translation(doc, entry.Name)
            End Using
            Return translation
        End Function

        Private Function IsTranslationFile(entry As ZipArchiveEntry) As Boolean
            ' Folder entries in a zip have an empty Name, so they are skipped. Name excludes the
            ' folder path, so .xml files in subfolders count too, and the extension check ignores
            ' case.
            If String.IsNullOrWhiteSpace(entry.Name) Then
                Return False
            ElseIf Not String.Equals(Path.GetExtension(entry.Name), ".xml", StringComparison.OrdinalIgnoreCase) Then
                Return False
            Else
                Return True
            End If
        End Function

        Private Sub DeleteTranslations()
            PluginFile.DeleteFiles(PluginID, CyleDexServer.FILE_TYPE_TRANSLATION)
        End Sub

        Private Sub SaveTranslation(translation As Translation)
            Dim file As New PluginFile(PluginID, translation.Name, CyleDexServer.FILE_TYPE_TRANSLATION, Nothing)
            file.SetMetadataXML(translation.GetMetadata())
            file.SetStringContent(translation.GetContent())
            file.Persist()
        End Sub

        Private Sub Validate(translation As Translation)
            AddInfo(VALIDATION_TRANSLATION, translation.Name)
            SetAction(VALIDATION_TRANSLATION, translation.Name)
            Dim errorCount As Integer = 0
            ' The handler counts warnings as well as errors, so a file with a single warning still
            ' fails with "Found 1 validation error."
            translation.Validate(Sub(sender As Object, e As ValidationEventArgs)
                                     Select Case e.Severity
                                         Case XmlSeverityType.Warning
                                             AddWarn("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
                                         Case XmlSeverityType.Error
                                             AddError("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
                                     End Select
                                     errorCount += 1
                                 End Sub)
            If errorCount > 0 Then
                AddError("Found {0} validation error{1}.", errorCount, If(errorCount = 1, "", "s"))
                Throw New TranslationException(INVALID_TRANSLATION_FILE)
            End If
            ' Runs only after schema validation succeeds, so every version is checked against the
            ' key set shared across files.
            Dim key As String = translation.GetVersionPath()
            For Each version As String In translation.GetVersions()
                Dim fullVersion As String = String.Concat(key, "|", version)
                If Not Versions.Add(fullVersion) Then
                    AddError("Duplication version: {0}", version)
                    Throw New TranslationException(INVALID_TRANSLATION_FILE)
                End If
            Next
            Try
                translation.Populate()
            Catch x As PropertyExpander.Exception
                Dim msg As TaskMessageDTO = CreateError("Error: {0}", x.Message)
                msg.AddInfo("Name: {0}", x.Name)
                msg.AddInfo("Path: {0}", x.Path)
                AddMessage(msg)
                Throw New TranslationException(INVALID_TRANSLATION_FILE)
            End Try
        End Sub

        ''' <summary>
        ''' A lazy iterator: each entry is unpacked only when the loop in ImportTranslations asks
        ''' for it, and the archive stays open until that loop finishes or throws.
        ''' </summary>
        Private Iterator Function UnPackFiles() As IEnumerable(Of Translation)
            AddInfo(UNPACKING_TRANSLATION_FILES)
            SetAction(UNPACKING_TRANSLATION_FILES)
            Using stream As New FileStream(Package.FilePath, FileMode.Open, FileAccess.Read)
                Using zip As New ZipArchive(stream, ZipArchiveMode.Read, True)
                    For Each entry As ZipArchiveEntry In zip.Entries
                        If IsTranslationFile(entry) Then
                            Yield UnPackTranslation(entry)
                        End If
                    Next
                End Using
            End Using
        End Function

    End Class

End Namespace
