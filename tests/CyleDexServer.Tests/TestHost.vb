Imports System.IO
Imports HostStandIn
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Plugins
Imports CyleDex.Services
Imports CyleDex.Server.Services
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the host stand-in on a copy of its data file, in a new work folder, and places
''' translation files and project files where the plugin reads them.
''' </summary>
Friend Module TestHost

    Friend WorkDirectory As String

    Friend Sub Start()
        WorkDirectory = Path.Combine(Path.GetTempPath(), "cyledex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(WorkDirectory, "Uploads"))
        Dim data = Path.Combine(WorkDirectory, "host-data.json")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "host-data.json"), data)
        HostRuntime.Start(data, WorkDirectory)
    End Sub

    Friend ReadOnly Property PluginID As Guid
        Get
            Return CyleDexPlugin.GetInstance().PluginID.Value
        End Get
    End Property

    ''' <summary>
    ''' Replaces the stored translation files with the given ones, as a licensed package import
    ''' would.
    ''' </summary>
    Friend Sub PlaceTranslations(ParamArray docs As XElement())
        PluginFile.DeleteFiles(PluginID, CyleDexServer.FILE_TYPE_TRANSLATION)
        For i = 0 To docs.Length - 1
            Dim file As New PluginFile(PluginID, $"Translation{i + 1}.xml", CyleDexServer.FILE_TYPE_TRANSLATION, Nothing)
            file.SetMetadataXML(docs(i).Element("versions"))
            file.SetStringContent(docs(i).ToString())
            file.Persist()
        Next
    End Sub

    Friend Function Upload(name As String, content As String) As String
        Dim filePath = Path.Combine(WorkDirectory, "Uploads", name)
        File.WriteAllText(filePath, content)
        Return filePath
    End Function

    ''' <summary>
    ''' Runs the import behind the licence check, as ProjectService would, into entity 1.
    ''' </summary>
    Friend Function RunImport(translation As XElement, json As String, Optional request As ImportRequest = Nothing) As TaskStatusDTO
        PlaceTranslations(translation)
        request = If(request, New ImportRequest())
        request.EntityID = If(request.EntityID = 0, 1, request.EntityID)
        request.FileName = "project.json"
        request.FilePath = Upload(request.FileName, json)
        Return ServiceTask.GetStatus(ImportTask.Run(PluginID, request).TaskID)
    End Function

    Friend Function Messages(status As TaskStatusDTO) As String
        Return String.Join(Environment.NewLine, status.Messages.Select(Function(m) String.Join(" | ", {m.Message}.Concat(m.Lines.Select(Function(l) l.Message)))))
    End Function

End Module
