' Provides the plugin's service operations for managing translation files: export, import and
' listing. Each operation first resolves the plugin ID, so that every file lookup is limited to
' this plugin. Export reads the stored files inside a core session and transaction and writes them
' to a new file in a server work directory. One requested file is written as is, and several are
' packed into a ZIP archive. Import hands the package to a background task and returns that task's
' DTO. Listing reads each file's metadata XML and returns entries sorted by version.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Xml.Linq
Imports Jade.Data
Imports Jade.Services
Imports Jade.Services.Tasks
Imports Jade.Server.Services
Imports ProspectDirector.Core.Plugins
Imports CyleDex.Services.Manage

Namespace Services.Manage

    Friend NotInheritable Class ManageService : Inherits ServiceHost(Of IManageService, ManageService)
        Implements IManageService

#Region " Export Translations "

        <ServiceOperation>
        Friend Function ExportTranslations(req As ExportRequest) As ServiceResponse(Of ExportDTO) Implements IManageService.ExportTranslations
            ' Nullable .Value throws if the plugin has no ID.
            Dim pluginID As Guid = CyleDexServer.GetPlugin.PluginID.Value

            ' Save to temp directory on server ...
            Dim workPath = CyleDexServer.GetWorkDirectory(2)
            ' Has no effect if the directory already exists.
            Directory.CreateDirectory(workPath)

            ' The base path is a new GUID with no extension, so each request gets its own file;
            ' both branches below add the extension.
            Dim rsp As New ExportDTO() With {
                .FilePath = Path.Combine(workPath, Guid.NewGuid.ToString("D"))
            }

            Using session As New CoreSession, txn As New CoreTransaction
                Dim files As List(Of PluginFile) = PluginFile.LoadFiles(pluginID, CyleDexServer.FILE_TYPE_TRANSLATION, req.FileIDs)
                ' The message depends on how many IDs were requested: zero, one, or several.
                If files.Count = 0 Then
                    If req.FileIDs.Count = 0 Then
                        Throw New ServiceException(ServiceError.OperationFailed, "No translation files found.")
                    ElseIf req.FileIDs.Count = 1 Then
                        Throw New ServiceException(ServiceError.OperationFailed, "Translation file not found.")
                    Else
                        Throw New ServiceException(ServiceError.OperationFailed, "Selected translation files not found.")
                    End If
                End If

                ' The branch depends on the number of requested IDs, not the number of files
                ' loaded. If two IDs are requested and only one is found, the result is a ZIP with
                ' one entry. files(0) is safe because an empty result has already thrown.
                If req.FileIDs.Count = 1 Then
                    ' Single file - do not zip ...
                    Dim transFile = files(0)
                    Dim ext = Path.GetExtension(transFile.FileName)
                    rsp.FileName = transFile.FileName
                    ' Keeps the stored file's extension, so a stored name ending in ".json" gives
                    ' "<guid>.json".
                    rsp.FilePath = Path.ChangeExtension(rsp.FilePath, ext)
                    File.WriteAllBytes(rsp.FilePath, transFile.GetContent)
                Else

                    ' Create ZIP file ...
                    rsp.FileName = $"Translations-{Date.Now:yyyy-MM-dd-hh-mm-ss-tt}.zip"
                    rsp.FilePath = Path.ChangeExtension(rsp.FilePath, ".zip")

                    Using fs As New FileStream(rsp.FilePath, FileMode.Create)
                        ' leaveOpen True leaves fs for the outer Using to close. Disposing the
                        ' archive first writes its central directory before the stream is closed.
                        Using zip As New ZipArchive(fs, ZipArchiveMode.Create, True)
                            For Each file In files
                                Using entry = zip.CreateEntry(file.FileName).Open
                                    Dim buff As Byte() = file.GetContent
                                    entry.Write(buff, 0, buff.Length)
                                End Using
                            Next
                        End Using
                    End Using
                End If

            End Using

            ' The response carries both the server-side path and the suggested download name.
            Return New ServiceResponse(Of ExportDTO)(rsp)

        End Function

#End Region ' Export Translations "

#Region " Import Translations "

        <ServiceOperation>
        Friend Function ImportTranslations(package As PackageDTO) As ServiceResponse(Of TaskDTO) Implements IManageService.ImportTranslations
            Dim pluginID As Guid = CyleDexServer.GetPlugin.PluginID.Value
            ' The import runs as a task, and the caller receives the task's DTO rather than a
            ' result.
            Dim task As TaskDTO = ImportTranslationsTask.Run(pluginID, package)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

#End Region ' Import Translations

#Region " List Translations "

        <ServiceOperation>
        Friend Function ListTranslations() As ServiceResponse(Of TranslationCollection) Implements IManageService.ListTranslations
            Dim pluginID As Guid = CyleDexServer.GetPlugin.PluginID.Value
            Dim rsp As New TranslationCollection

            Using session As New CoreSession, txn As New CoreTransaction
                For Each file As PluginFile In PluginFile.List(pluginID, CyleDexServer.FILE_TYPE_TRANSLATION)

                    Dim xml As XDocument = file.GetMetadataXML()

                    ' One DTO is added per <version> element. A file with several versions is
                    ' listed several times under the same ID, and a file with none is left out.
                    For Each xVer As XElement In xml.Root.Elements("version")

                        Dim dto As New TranslationDTO() With {
                            .ID = file.Id,
                            .Name = file.FileName,
                            .Version = xVer.Value.Trim,
                            .CreatedBy = file.CreatedBy
                        }

                        ' "g" is the short date and time in the server's current culture. .Value
                        ' throws if CreatedDate is not set.
                        dto.CreatedDate = file.CreatedDate.Value.ToString("g")

                        rsp.Add(dto)
                    Next

                Next
            End Using

            ' Versions are sorted as strings, so in descending order "9" comes before "10".
            Return New ServiceResponse(Of TranslationCollection)(
                New TranslationCollection(rsp.OrderByDescending(Function(t) t.Version))
            )

        End Function

#End Region ' List Translations

    End Class

End Namespace
