' Provides two service operations for the CyleDex plugin, and each first requires the plugin to be
' installed, enabled and licensed. ImportProjectFile starts an import task for the request and
' returns its task DTO. GetProjectFile loads an entity's project file for this plugin inside a
' session and transaction, then returns its file name and repository path, or DataNotFound if
' there is none.
Imports Newtonsoft.Json.Linq
Imports CyleDex.Services
Imports Jade
Imports Jade.Client.Services
Imports Jade.Data
Imports Jade.Security
Imports Jade.Server.Services
Imports Jade.Services
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Plugins

Namespace Services

  '
  ' ProjectService Class
  '

  Friend NotInheritable Class ProjectService
    Inherits ServiceHost(Of IProjectService, ProjectService)
    Implements IProjectService


    ''' <summary>
    ''' Imports a project file.
    ''' </summary>
    <ServiceOperation()>
    Friend Function ImportProjectFile(req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements IProjectService.ImportProjectFile

      ' Requirements
      Dim pluginID = CyleDexServer.GetPlugin(True).PluginID
      Dim task = ImportTask.Run(pluginID.Value, req)

      ' Return Response
      Return New ServiceResponse(Of TaskDTO)(task)

    End Function


    ''' <summary>
    ''' Gets an existing project file.
    ''' </summary>
    <ServiceOperation()>
    Friend Function GetProjectFile(entID As Integer) As ServiceResponse(Of ProjectFileDTO) Implements IProjectService.GetProjectFile

      ' Requirements
      Dim pluginID = CyleDexServer.GetPlugin(True).PluginID.Value
      Dim file As EntityFile

      Using New CoreSession
        Using New CoreTransaction
          ' The lookup is scoped by entity, the project file type and this plugin's ID, so
          ' translation files and files of other plugins are not matched.
          file = EntityFile.Load(entID, CyleDexServer.FILE_TYPE_PROJECT, pluginID)
          If file Is Nothing Then Throw New ServiceException(ServiceErrorCode.DataNotFound, "File not found.")

          ' Return Response
          Dim dto As New ProjectFileDTO()
          dto.FileName = file.FileName
          dto.FilePath = file.RepositoryPath

          ' The DTO is filled while the session is still open, before the Using blocks close it.
          Return New ServiceResponse(Of ProjectFileDTO)(dto)
        End Using
      End Using

    End Function

  End Class

End Namespace
