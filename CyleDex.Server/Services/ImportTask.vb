' Runs a plugin import of a JSON project file into an entity as a service task. Run builds the
' task and hands ImportProjectTask to RunTask, which executes an ordered list of steps inside one
' CoreSession and CoreTransaction. Early steps fill the shared Root and Translation fields. The
' alias, validation, extension, entity and variable handlers read that state through the task
' passed to them. When before or after rule scripts are configured, Args.Context carries the JSON,
' translation name and saved file id to the rules. The before script may also replace Root before
' extensions and entities are imported. Rule results are collected in Response and published in
' the task status once the task completes or fails.
Imports System.Collections.Generic
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Rules
Imports Jade.Security
Imports Jade.Server.Services.Tasks
Imports Jade.Server.Validation.ErrorHandling
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Explorer
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Files
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Rules
Imports ProspectDirector.Core.Security
Imports ProspectDirector.Services.Rules
Imports CyleDex.Services

Namespace Services
	Friend NotInheritable Class ImportTask
		Inherits ImportTaskBase

		''' <summary>
		''' Set by LoadProjectFile. The before-rules step may replace it with JSON returned by its
		''' script.
		''' </summary>
		Friend Root As Newtonsoft.Json.Linq.JObject
		Friend Translation As Translation

		''' <summary>
		''' Left as Nothing when neither script is requested, so every write to Args.Context checks
		''' for it first.
		''' </summary>
		Friend ReadOnly Args As EntityContextArgs
		Friend ReadOnly CurrentUser As User
		Private ReadOnly PluginID As Guid

		Private ReadOnly Request As ImportRequest
		Private ReadOnly Response As New ScriptResponse()

		''' <summary>
		''' VB runs field initializers after MyBase.New and before the constructor body, so these
		''' handlers are built before PluginID, Request and Args are set.
		''' </summary>
		Private ReadOnly Aliases As New AliasHandler(Me)
		Private ReadOnly Entities As New EntityHandler(Me)
		Private ReadOnly Extensions As New ExtensionHandler(Me)
		Private ReadOnly References As New ReferenceHandler(Me)
		Private ReadOnly Validations As New ValidationHandler(Me)
		Private ReadOnly Variables As New VariableHandler(Me)

		Private Shared ReadOnly Log As Jade.Logging.ILog = Jade.Logging.LogManager.GetLogger(GetType(ImportTask))

		'*****************************************************************************************************
		' Constructor
		'*****************************************************************************************************

		Private Sub New(pluginID As Guid, request As ImportRequest)
			MyBase.New(request.EntityID)
			Me.PluginID = pluginID
			Me.Request = request
			If (request.BeforeScriptID IsNot Nothing OrElse request.AfterScriptID IsNot Nothing) Then
				Me.Args = New EntityContextArgs(Me) With {
					.EntityID = request.EntityID,
					.Context = New Dictionary(Of String, Object)()
				}
			End If
			' Captured once at construction and used by HasPermissions throughout the run.
			Me.CurrentUser = User.GetCurrentUser()
		End Sub

		'*****************************************************************************************************
		' Request Methods
		'*****************************************************************************************************

		Friend Shared Function Run(pluginID As Guid, request As ImportRequest) As TaskDTO
			Dim task = New ImportTask(pluginID, request)
			task.RunTask(AddressOf task.ImportProjectTask, Nothing)
			Return New TaskDTO(task.Id)
		End Function

		Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
			' The serialized rule response is attached only to a final status, successful or
			' failed.
			If (status.Complete OrElse status.Failed) Then
				status.Tags("response") = ToJSON(Response)
			End If
		End Sub

		'*****************************************************************************************************
		' Project Methods
		'*****************************************************************************************************

		Private Sub ImportProjectTask(state As Object)
			Try
				Using New CoreSession()
					Using New CoreTransaction()
						ImportProject()
					End Using
				End Using
			Catch ex As ImportException
				Failed = True
			Catch ex As TranslationException
				AddError(ex.Message)
				Failed = True
			End Try
		End Sub

		Private Sub ImportProject()

			' Create the list of steps.
			Dim steps As New List(Of Action)
			steps.Add(AddressOf InitEntity)
			steps.Add(AddressOf LoadProjectFile)
			steps.Add(AddressOf LoadTranslation)
			steps.Add(AddressOf Aliases.Import)
			steps.Add(AddressOf Validations.Process)
			If (Request.BeforeScriptID IsNot Nothing) Then
				steps.Add(AddressOf ExecuteRulesBefore)
			End If
			steps.Add(AddressOf Extensions.Import)
			steps.Add(AddressOf Entities.Import)
			steps.Add(AddressOf SaveProjectFile)
			If (Request.AfterScriptID IsNot Nothing) Then
				steps.Add(AddressOf Variables.Import)
				steps.Add(AddressOf ExecuteRulesAfter)
			End If

			' Run the list of steps.
			AddSteps(steps.Count)
			For Each [step] In steps
				[step]()
				NextStep(1)
			Next

		End Sub

		Private Sub InitEntity()
			LoadEntity(Request.EntityID)
			If Not HasPermissions(Entity, PermissionTypes.Modify) Then
				Throw New TranslationException("You do not have permissions to import data.")
			End If
		End Sub

		Private Sub LoadProjectFile()

			AddInfo("Loading file ...")
			SetAction("Loading file ...")

			' Load the file.
			Try
				' Any read failure, malformed JSON or a top-level value that is not an object
				' becomes a TranslationException.
				Root = Newtonsoft.Json.Linq.JObject.Parse(System.IO.File.ReadAllText(Request.FilePath))
			Catch ex As Exception
				Log.Error("Failed to load file.", ex)
				Throw New TranslationException(ex, "Failed to load file.")
			End Try

			' Compact JSON is passed to the rules. The before script can hand an edited copy back
			' under the same key.
			If (Args IsNot Nothing) Then Args.Context("cyledex-json") = Root.ToString(Newtonsoft.Json.Formatting.None)

		End Sub

		Private Sub LoadTranslation()

			AddInfo("Loading translation file ...")
			SetAction("Loading translation file ...")

			' Find the matching file.
			Translation = SelectTranslation(Root)
			Translation.Populate()
			If (Args IsNot Nothing) Then Args.Context("cyledex-translation") = Translation.Name
			AddInfo("Using {0} ...", Translation.Name)

			' Update the number of steps.
			AddSteps(Translation.Extensions.Count)
			AddSteps(Translation.Entities.Count)

		End Sub

		''' <summary>
		''' Returns the first plugin translation file, in list order, whose version matches and
		''' whose requirements hold. Example: with no path attribute, {"CyleDex_Version":" 2.1 "}
		''' gives "2.1", which matches a version element of "2.1".
		''' </summary>
		Private Function SelectTranslation(source As Newtonsoft.Json.Linq.JObject) As Translation

			' Check each translation file.
			For Each pf In PluginFile.List(PluginID, CyleDexServer.FILE_TYPE_TRANSLATION)
				Dim meta = pf.GetMetadataXML().Root

				' Get the version.
				Dim path = meta.@path
				' A file without a path attribute reads its version from the default path.
				If String.IsNullOrWhiteSpace(path) Then path = Translation.DEFAULT_VERSION_PATH
				Dim value As Newtonsoft.Json.Linq.JToken = source.SelectToken(path)
				' A document without the version token cannot match this file, so the next file is
				' tried.
				If (value Is Nothing) Then Continue For
				Dim version = CType(value, String)
				' A JSON null converts to Nothing, which the null-conditional Trim keeps as
				' Nothing.
				version = version?.Trim()
				If String.IsNullOrWhiteSpace(version) Then Continue For

				' Check for a match.
				For Each v In meta.<version>.Select(Function(e) e.Value.Trim())

					' Determine if the file supports the given version, and does not require other properties to be defined.
					If version.Equals(v) AndAlso ValidateTranslation(meta, source) Then
						' Comparison is exact and case-sensitive after trimming, so "2.10" does
						' not match "2.1".
						Return New Translation(pf.GetDocument(), pf.FileName)
					End If

				Next
			Next

			' No match.
			Throw New TranslationException("No matching translation files found.")

		End Function

		''' <summary>
		''' Every requires element must resolve its path in the document. A blank value checks only
		''' presence. Example: path="A.B" value="x" passes for {"A":{"B":"x"}} and fails for "X" or
		''' a missing B.
		''' </summary>
		Private Function ValidateTranslation(meta As System.Xml.Linq.XElement, source As Newtonsoft.Json.Linq.JObject) As Boolean

			For Each e In meta.<requires>

				' Get path.
				Dim path As String = e.@path.Trim()
				Dim v As Newtonsoft.Json.Linq.JToken = source.SelectToken(path)
				If (v Is Nothing) Then Return False

				' Get value.
				Dim value As String = e.@value?.Trim()
				If String.IsNullOrWhiteSpace(value) Then Continue For
				Dim sv As String = v
				If (Not value.Equals(sv)) Then Return False

			Next

			' All requirements met.
			Return True

		End Function

		Private Sub SaveProjectFile()

			' Get or Create the File.
			Dim pf = SaveEntityFile()

			' Load the Folder.
			Dim folder = LoadFolder(Request.FolderID)
			' Without a folder, the entity file is still saved, but no document is filed and
			' cyledex-file-id stays unset.
			If (folder Is Nothing) Then Return

			' Add or update the File.
			Dim fileID = SaveProjectFile(pf, folder)
			' The after-rules script receives the id of the document that was added or replaced.
			If (Args IsNot Nothing) Then Args.Context("cyledex-file-id") = fileID

		End Sub

		''' <summary>
		''' The entity keeps one project file per plugin: an existing one has its content replaced,
		''' otherwise a new one is created from the upload.
		''' </summary>
		Private Function SaveEntityFile() As EntityFile

			' Load the Plugin File.
			Dim pf = EntityFile.Load(Entity.Id, CyleDexServer.FILE_TYPE_PROJECT, PluginID)
			If (pf Is Nothing) Then
				pf = EntityFile.Create(Request.FilePath, Request.FileName, CyleDexServer.FILE_TYPE_PROJECT, Request.EntityID, PluginID)
			Else
				pf.Replace(Request.FilePath, Request.FileName, CyleDexServer.FILE_TYPE_PROJECT)
			End If

			Return pf

		End Function

		''' <summary>
		''' The entity file's metadata file attribute links it to an explorer document. A
		''' checked-out document is replaced in place. In every other case a new document is added
		''' to the folder and its id is written back to the metadata.
		''' </summary>
		Private Function SaveProjectFile(ef As EntityFile, folder As ExplorerFolder) As Integer

			' Check for existing document.
			Dim metadata = ef.GetMetadataXML()
			Dim currentFile = LoadFile(metadata)

			' Check for project snapshot.
			Dim fileName As String = Nothing
			Dim filePath = GetProjectFile(fileName)

			' Update the file.
			Dim pf As File
			Try
				If (currentFile IsNot Nothing) AndAlso (currentFile.Status = EntityStatus.Checkout) Then
					ReplaceFile(currentFile, fileName, filePath)
					pf = currentFile
				Else
					pf = AddFile(folder, fileName, filePath)
					' First-time metadata starts as an empty metadata element.
					If (metadata Is Nothing) Then metadata = System.Xml.Linq.XDocument.Parse("<metadata/>")
					metadata.Root.@file = pf.Id.ToString()
					ef.SetMetadataXML(metadata)
				End If
			Finally
				' Remove temporary file.
				If (Not String.Equals(filePath, Request.FilePath, StringComparison.OrdinalIgnoreCase)) Then
					System.IO.File.Delete(filePath)
				End If
			End Try

			' Return the Document ID.
			Return pf.Id

		End Function

		''' <summary>
		''' When the JSON has an object-valued Prospect_Snapshot, that object is filed instead of
		''' the whole upload. It is written to a uniquely named temporary file, and its name comes
		''' from Data.Metadata.Name. Otherwise the upload's own path and name are returned.
		''' </summary>
		Private Function GetProjectFile(ByRef fileName As String) As String

			Dim snapshot = Root.SelectToken("Prospect_Snapshot")
			If (snapshot Is Nothing) OrElse Not (snapshot.Type = Newtonsoft.Json.Linq.JTokenType.Object) Then
				fileName = Request.FileName
				Return Request.FilePath
			End If

			' Extract file name.
			fileName = snapshot.SelectToken("Data.Metadata.Name")
			If String.IsNullOrWhiteSpace(fileName) Then fileName = Request.FileName
			' For example, "Plan.json" becomes "Plan.cyledex".
			fileName = System.IO.Path.ChangeExtension(fileName, ".cyledex")

			' Create temporary file.
			Dim dir = CyleDexServer.GetWorkDirectory(-1)
			' A new GUID name keeps temporary files from colliding.
			Dim tmpName = System.IO.Path.Combine(dir, Guid.NewGuid().ToString("D"))
			System.IO.Directory.CreateDirectory(dir)
			System.IO.File.WriteAllText(tmpName, snapshot.ToString())
			Return tmpName

		End Function

		Private Function AddFile(folder As ExplorerFolder, fileName As String, filePath As String) As File
			Dim repos = FileRepository.Load()
			Dim docType = LoadDocumentType(Request.DocumentTypeID)
			Return repos.AddFile(fileName, Entity, folder, docType, filePath)
		End Function

		Private Sub ReplaceFile(file As File, fileName As String, filePath As String)
			file.DocType = LoadDocumentType(Request.DocumentTypeID)
			FileRepository.ReplaceFile(filePath, file)
			' With no name, the file path is used as the document's name.
			file.Rename(If(fileName, filePath))
		End Sub

		Private Function LoadFile(metadata As System.Xml.Linq.XDocument) As File
			If (metadata Is Nothing) Then Return Nothing
			Dim fileID As Integer = 0
			' A missing or non-numeric file attribute means no linked document, so a new one is
			' added.
			If Not Integer.TryParse(metadata.Root.@file, fileID) Then Return Nothing
			Return File.Load(fileID)
		End Function

		Private Function LoadFolder(folderID As String) As ExplorerFolder
			If String.IsNullOrWhiteSpace(folderID) Then Return Nothing
			Dim id As Integer

			' Load the folder.
			Dim folder As ExplorerFolder
			' A numeric id loads the folder directly. Any other text is a custom id looked up for
			' the entity's type.
			If Integer.TryParse(folderID, id) Then
				folder = ExplorerFolder.Load(id)
			Else
				folder = ExplorerFolder.Load(Entity.Type.CustomId, folderID)
			End If

			' Check for errors.
			If (folder Is Nothing) Then
				AddWarn("Explorer Folder not found: {0}", folderID)
				Return Nothing
			End If
			' Warnings here skip filing without failing the import.
			If Not (TypeOf folder.Form Is FileFolderForm) Then
				AddWarn("Explorer Folder must be a Document Folder.")
				Return Nothing
			End If

			Return folder

		End Function

		Private Function LoadDocumentType(docTypeID As String) As DocumentType
			Dim docType As DocumentType = Nothing

			' Load the document type.
			If Not String.IsNullOrWhiteSpace(docTypeID) Then
				' An unknown id only warns, and the import continues with a default.
				docType = ElementWithCustomId(Of DocumentType, Integer).Load(docTypeID)
				If (docType Is Nothing) Then AddWarn("Document Type not found: {0}", docTypeID)
			End If
			' Fallback order: the requested type, then the entity type's default, then the global
			' default.
			Return If(docType, If(Entity.Type.DefaultDocType, DocumentType.LoadDefault()))

		End Function

		Private Sub ExecuteRulesAfter()
			ExecuteRules(Request.AfterScriptID)
		End Sub

		Private Sub ExecuteRulesBefore()
			ExecuteRules(Request.BeforeScriptID, True)
		End Sub

		Private Sub ExecuteRules(scriptID As Guid, Optional updateJson As Boolean = False)

			AddInfo("Executing rules ...")
			SetAction("Executing rules ...")

			' Load the rule set.
			Dim rs = GetRuleSet(scriptID)
			If Log.IsDebugEnabled Then Log.DebugFormat("Executing '{0}' rules ...", rs.ScriptName)

			' Create the context.
			Dim ctx As New EntityContext(Args)
			' The target entity's state is captured before execution, so GetChanges reports only
			' what the rules changed.
			Dim ent = ctx.GetTargetEntity(0)
			Dim state = New EntityState(ent)

			' Execute the rule set.
			Try
				rs.Execute(ctx)
			Catch ex As Exception
				Throw New TranslationException(ex, ex.Message)
			End Try

			' Initialize response.
			Response.EventName = ctx.EventName
			Response.Context = New ContextValueCollection(ctx.Values)
			Response.Prompt = ctx.GetPrompt()
			Response.Redirect = ctx.GetRedirect()

			' Check for errors.
			If ctx.HasErrors Then
				Response.ScriptErrors = New ScriptErrors(ctx.Errors)
				For Each err In ctx.Errors
					AddError(err)
				Next
				Throw New TranslationException("Failed to import due to errors in rules.")
			End If

			' Check for rollback.
			If Response.Prompt?.Rollback Then
				Throw New TranslationException("Unable to import because a rules prompt forced a rollback.")
			End If

			' Save any changes to global variables.
			ctx.Flush()

			' Check for alerts.
			If ctx.HasAlerts Then
				Response.ScriptAlerts = New ScriptAlerts(ctx.Alerts)
				For Each a In ctx.Alerts
					AddInfo(a)
				Next
			End If

			' Check for changes.
			Dim changes = state.GetChanges()
			If (changes.Count > 0) Then Response.EntityChanges = changes

			' Update the JSON.
			If updateJson Then
				Dim json As String = ctx.Values.GetValue("cyledex-json")
				If Not String.IsNullOrWhiteSpace(json) Then
					Try
						Root = Newtonsoft.Json.Linq.JObject.Parse(json)
					Catch ex As Exception
						Log.Error("Failed to parse JSON.", ex)
						Throw New TranslationException(ex, "Failed to parse JSON.")
					End Try
				End If
			End If

		End Sub

		Private Function GetRuleSet(scriptID As Guid) As RuleSet
			Try
				Return RuleSetCache.Instance.GetRuleSet(scriptID)
			Catch ex As Exception
				Throw New TranslationException(ex, ex.Message)
			End Try
		End Function

		'*****************************************************************************************************
		' Internal Methods
		'*****************************************************************************************************

		Friend Function ExpandAliases(text As String) As String
			' Resolves against every alias defined so far: top-level ones and any added by entity
			' imports.
			Return Aliases.Expand(text)
		End Function

		Friend Function GetEntityID(refID As String) As Integer?
			Return Entities.GetEntityID(refID)
		End Function

		Friend Function HasPermissions(ent As EntityBase, perms As Integer) As Boolean
			Return ent.ACL.HasPermissions(perms, CurrentUser)
		End Function

		''' <summary>
		''' Entity-level aliases resolve relative paths from the given node rather than the root.
		''' </summary>
		Friend Sub ImportAliases(item As Translation.Entity, parent As Newtonsoft.Json.Linq.JToken)
			Aliases.Import(item.Aliases, parent)
		End Sub

		Friend Sub ImportExtensions(item As Translation.ExtensionGroup, parent As Newtonsoft.Json.Linq.JToken)
			For Each e In item.Extensions
				Extensions.ImportExtension(e, parent)
			Next
		End Sub

		Friend Sub ImportReferences(item As Translation.ExtensionGroup, parent As Newtonsoft.Json.Linq.JToken)
			For Each e In item.References
				References.ImportExtension(e, parent)
			Next
		End Sub

	End Class

End Namespace
