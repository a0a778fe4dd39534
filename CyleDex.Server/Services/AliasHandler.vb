' Defines named aliases during an import and expands alias references in text through one shared
' PropertyExpander. Import first defines the translation's top-level aliases against the JSON
' root. ImportTask.ImportAliases later calls the list overload with an entity's aliases and its
' own JSON node, and those definitions are added to the same expander. An alias takes either a
' literal value or a string read from a JSON path. Any failure is recorded as a task message and
' then raised as ImportException, which ends the import.
Imports Jade
Imports Jade.Core.Internals
Imports Jade.Services.Tasks

Namespace Services
	Friend NotInheritable Class AliasHandler
		Inherits ImportHandler

		'*****************************************************************************************************
		' Variables
		'*****************************************************************************************************

		Private ReadOnly Property Expander As New PropertyExpander()

		'*****************************************************************************************************
		' Constructors
		'*****************************************************************************************************

		Friend Sub New(task As ImportTask)
			MyBase.New(task)
		End Sub

		'*****************************************************************************************************
		' Methods
		'*****************************************************************************************************

		Friend Function Expand(text As String) As String
			Try
				Return Expander.Expand(text)
			Catch ex As PropertyExpander.CircularReference
				AddError(ex, text, "Circular alias reference.")
			Catch ex As PropertyExpander.UndefinedProperty
				AddError(ex, text, "Undefined alias reference.")
			Catch ex As PropertyExpander.Exception
				AddError(ex, text, ex.Message)
			End Try
			Throw New ImportException()
		End Function

		Friend Sub Import()
			' A translation without aliases adds no log or action messages.
			If (Translation.Aliases.Count = 0) Then Return
			AddInfo("Importing aliases ...")
			SetAction("Importing aliases ...")
			Import(Translation.Aliases, Root)
		End Sub

		Friend Sub Import(items As List(Of Translation.Alias), parent As Newtonsoft.Json.Linq.JToken)
			For Each item In items
				Import(item, parent)
			Next
		End Sub

		''' <summary>
		''' A literal value wins over a path, and an alias with neither defines nothing.
		''' </summary>
		Private Sub Import(item As Translation.Alias, parent As Newtonsoft.Json.Linq.JToken)
			If item.HasValue Then
				If Log.IsDebugEnabled Then Log.DebugFormat("name = [{0}], value = [{1}]", item.Name, item.Value)
				Expander.Define(item.Name, item.Value)
				Return
			End If
			If item.HasPath Then
				' A non-relative path is resolved from the document root, whatever parent the
				' caller passed.
				If Not item.Relative Then
					parent = Root
				End If
				Dim value = SelectToken(parent, item.Path)
				' Fail throws, so a missing token never reaches the conversion below.
				If (value Is Nothing) Then Fail(item, "Alias path not found.")
				Dim svalue As String = value
				If Log.IsDebugEnabled Then Log.DebugFormat("name = [{0}], path = [{1}], value = [{2}]", item.Name, item.Path, svalue)
				Expander.Define(item.Name, svalue)
			End If
		End Sub

		Private Sub Fail(item As Translation.Alias, fmt As String, ParamArray args() As Object)
			AddInfo(item, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
			' ImportProjectTask catches ImportException and only sets Failed, so the message must
			' be recorded before this throw.
			Throw New ImportException()
		End Sub

		Private Overloads Sub AddInfo(item As Translation.Alias, level As TaskMessageLevel, fmt As String, ParamArray args() As Object)
			Dim msg = New TaskMessageDTO(level, fmt, args)
			msg.AddInfo("Name: {0}", item.Name)
			If item.HasPath Then msg.AddInfo("Path: {0}", item.Path)
			If item.HasValue Then msg.AddInfo("Value: {0}", item.Value)
			AddMessage(msg)
		End Sub

		Private Sub AddError(ex As PropertyExpander.Exception, text As String, fmt As String, ParamArray args() As Object)
			Dim msg = Task.CreateError(fmt, args)
			msg.AddInfo("Text: {0}", text)
			msg.AddInfo("Name: {0}", ex.Name)
			' Path is listed only when it differs from Name, so the same text does not appear
			' twice.
			If Not String.Equals(ex.Name, ex.Path) Then msg.AddInfo("Path: {0}", ex.Path)
			AddMessage(msg)
		End Sub

	End Class

End Namespace
