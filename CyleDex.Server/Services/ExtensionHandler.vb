' Imports JSON data into extension records as a translation describes them. For each extension
' item the handler loads the extension definition and builds a map of its columns, then writes
' either one property record or one list row per selected token. Each column's value is found by a
' member path, converted according to the column's class, and written through the shared DAO
' field. ImportListData and ImportProperties must set that field before any column is imported.
' One subclass resolves only entity references through the task and keeps existing row data; the
' other handles every column type and clears reused rows first.
Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports CyleDex.Server.Translation
Imports Jade.Services.Tasks
Imports Jade.Data.Entities
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions

Namespace Services
	''' <summary>
	''' Shared import flow for both handlers. Subclasses supply only ImportColumn, which reads
	''' Extension, ColumnMap and DAO as set up by the methods here.
	''' </summary>
	Friend MustInherit Class ExtensionHandlerBase
		Inherits ImportHandler

		''' <summary>
		''' When True, reused list rows are not cleared, so columns missing from the translation
		''' keep their stored values.
		''' </summary>
		Private ReadOnly References As Boolean

		''' <summary>
		''' In list mode this is replaced for every row. In property mode it is set once per
		''' extension. ImportColumn and ImportValue always write to whichever instance is current.
		''' </summary>
		Protected DAO As ExtensionDAO
		Protected Extension As ProspectDirector.Core.Extensions.Extension

		''' <summary>
		''' Keyed by each column's CustomId, ignoring case; columns without a CustomId cannot be
		''' targeted by a translation.
		''' </summary>
		Protected ColumnMap As Dictionary(Of String, ExtensionColumn)

		Friend Sub New(ByVal task As ImportTask, ByVal refs As Boolean)
			MyBase.New(task)
			Me.References = refs
		End Sub

		''' <summary>
		''' InitExtension must run first because both import paths and ImportColumn depend on
		''' Extension and ColumnMap.
		''' </summary>
		Friend Sub ImportExtension(ByVal item As Translation.Extension, ByVal parent As JToken)
			SetAction("Importing {0} ...", item.ID)
			InitExtension(item)

			If Extension.IsList Then
				ImportListData(item, parent)
			Else
				ImportProperties(item, parent)
			End If
		End Sub

		''' <summary>
		''' Pairs the n-th selected token with the n-th existing row id. For example, with 3 stored
		''' rows and 2 tokens, rows 1 and 2 are rewritten and row 3 is deleted. With 4 tokens, the
		''' fourth gets a DAO built with row id 0.
		''' </summary>
		Protected Sub ImportListData(ByVal item As Translation.Extension, ByVal parent As JToken)
			Dim list = GetTokens(item, parent)
			If list IsNot Nothing Then
				Dim idx As Integer = 0
				Dim ids As New List(Of Integer)(ExtensionDAO.ListRowIDs(Me.Extension, DAL.EntId))
				' Skip applies before Take, so Skip 2 and Take 3 over 10 tokens selects the tokens
				' at positions 2 to 4.
				For Each child In list.Skip(item.Base.Skip).Take(item.Base.Take)
					Dim rowid As Integer = 0
					If idx < ids.Count Then
						rowid = ids(idx)
					End If

					DAO = New ExtensionDAO(Me.Extension, DAL.EntId, rowid)

					' Every extension column is cleared, not just the translated ones, so no value
					' from the previous occupant of the row survives. A row id of 0 has nothing to
					' clear.
					If References = False AndAlso rowid <> 0 Then
						' Clear column data
						For Each col In Extension.Columns
							DAO.SetObject(col.Id, Nothing)
						Next
					End If

					For Each col In item.Columns
						' Passing True makes member paths resolve against the row token, never the
						' document root.
						ImportColumn(col, child, True)
					Next

					' Flushed per row because the next iteration replaces DAO.
					DAO.Flush()
					idx += 1
				Next

				' Stored rows left over after the last token are deleted, so the row count ends
				' equal to the number of tokens imported.
				While idx < ids.Count
					ExtensionDAO.Delete(Extension, DAL.EntId, ids(idx))
					idx += 1
				End While
			End If
		End Sub

		''' <summary>
		''' Writes a single record. A missing or null base path leaves all columns untouched. It is
		''' reported only when the base path is Required, and then according to the extension's
		''' error mode.
		''' </summary>
		Protected Sub ImportProperties(ByVal item As Translation.Extension, ByVal parent As JToken)
			If item.Base.HasPath Then
				If item.Base.Relative = False Then
					parent = Me.Root
				End If
				parent = Me.SelectToken(parent, item.Base.Path)
				If parent Is Nothing Then
					If item.Base.Required Then
						OnError(item, "Base path not found.")
					End If
					Return
				End If

				If parent.Type = JTokenType.Null Then
					If item.Base.Required Then
						OnError(item, "Base path value is null.")
					End If
					Return
				End If

				' Fail throws, so the columns below are only imported against an object.
				If parent.Type <> JTokenType.Object Then
					Fail(item, "Base path must refer to an object.")
				End If
			End If

			' Unlike list rows, nothing is flushed here. ExtensionHandler.Import flushes DAL once
			' after all items.
			DAO = DAL.GetDAO(Extension)
			For Each col In item.Columns
				' Passing False lets each column's own Relative flag choose between the base
				' object and the root.
				ImportColumn(col, parent, False)
			Next
		End Sub

		Protected MustOverride Sub ImportColumn(ByVal tc As Translation.Column, ByVal parent As JToken, ByVal alwaysRelative As Boolean)

		''' <summary>
		''' An empty Nullable is stored as Nothing rather than as the type's default value.
		''' </summary>
		Protected Sub ImportValue(Of T As Structure)(ByVal col As ExtensionColumn, ByVal val As Nullable(Of T))
			If val.HasValue Then
				DAO.SetObject(col.Id, val.Value)
			Else
				DAO.SetObject(col.Id, Nothing)
			End If
		End Sub

		''' <summary>
		''' Fail throws, so Extension is never Nothing once this returns. If two columns share a
		''' CustomId, the later one wins the map entry.
		''' </summary>
		Protected Sub InitExtension(ByVal item As Translation.Extension)
			Extension = ProspectDirector.Core.Extensions.Extension.Load(item.ID)
			If Extension Is Nothing Then
				Fail(item, "Extension not found.")
			End If

			ColumnMap = New Dictionary(Of String, ExtensionColumn)(StringComparer.OrdinalIgnoreCase)
			For Each col In Extension.Columns
				If String.IsNullOrWhiteSpace(col.CustomId) = False Then
					ColumnMap(col.CustomId) = col
				End If
			Next
		End Sub

		''' <summary>
		''' The lookup ignores case. Fail throws, so callers never receive Nothing; no column is
		''' passed because none was found.
		''' </summary>
		Protected Function GetColumn(ByVal item As Translation.Column) As ExtensionColumn
			Dim col As ExtensionColumn = Nothing
			If ColumnMap.TryGetValue(item.ID, col) = False Then
				Fail(item, Nothing, "Column not found.")
			End If
			Return col
		End Function

		''' <summary>
		''' With no base path, the caller's parent token is used directly. An array yields its
		''' children as rows, and an object becomes a single row.
		''' </summary>
		Private Function GetTokens(ByVal item As Translation.Extension, ByVal parent As JToken) As IEnumerable(Of JToken)
			If item.Base.HasPath Then
				If item.Base.Relative = False Then
					parent = Me.Root
				End If
				Try
					parent = Me.SelectToken(parent, item.Base.Path)
					If parent Is Nothing Then
						If item.Base.Required Then
							OnError(item, "Base path not found.")
						End If
						Return Nothing
					End If
					If parent.Type = JTokenType.Null Then
						If item.Base.Required Then
							OnError(item, "Base path value is null.")
						End If
						Return Nothing
					End If
				Catch ex As JsonException
					' If the single-token selection raises JsonException, the path is retried as a
					' multi-token selection. Every match then becomes a row, and the missing and
					' null checks above are skipped.
					Return Me.SelectTokens(parent, item.Base.Path)
				End Try
			End If

			' Any other token type, such as a string or number, stops the import through Fail.
			If parent.Type = JTokenType.Array Then
				Return parent
			ElseIf parent.Type = JTokenType.Object Then
				Return New List(Of JToken) From {parent}
			Else
				Fail(item, "Base path must refer to an object or an array.")
				Return Nothing
			End If
		End Function

		#Region " Error Handling  -  Extension "
		''' <summary>
		''' An unset error mode defaults to Fail. Under Warn only a message is recorded, and callers
		''' return so no value is written. Any other mode records nothing.
		''' </summary>
		Protected Sub OnError(ByVal tx As Translation.Extension, ByVal fmt As String, ByVal ParamArray args As Object())
			Dim mode = tx.OnError.GetValueOrDefault(ErrorMode.Fail)
			Select Case mode
				Case ErrorMode.Fail
					Fail(tx, fmt, args)
				Case ErrorMode.Warn
					Warn(tx, fmt, args)
			End Select
		End Sub

		''' <summary>
		''' Records the error and then throws ImportException, so no code after a Fail call runs.
		''' </summary>
		Protected Sub Fail(ByVal item As Translation.Extension, ByVal fmt As String, ByVal ParamArray args As Object())
			AddInfo(item, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
			Throw New ImportException()
		End Sub

		Private Sub Warn(ByVal item As Translation.Extension, ByVal fmt As String, ByVal ParamArray args As Object())
			AddInfo(item, TaskMessageLevel.Warning, "Warning: {0}", String.Format(fmt, args))
		End Sub

		''' <summary>
		''' Every extension-level message carries the extension ID, plus the base path when one is
		''' set.
		''' </summary>
		Private Sub AddInfo(ByVal item As Translation.Extension, ByVal level As TaskMessageLevel, ByVal fmt As String, ByVal ParamArray args As Object())
			Dim msg As New TaskMessageDTO(level, fmt, args)
			msg.AddInfo("Extension ID: {0}", item.ID)
			If item.Base.HasPath Then
				msg.AddInfo("Base Path: {0}", item.Base.Path)
			End If

			Me.AddMessage(msg)
		End Sub
		#End Region

		#Region " Error Handling  -  Column "
		''' <summary>
		''' Same error-mode rules as the extension overload, but read from the column's own OnError
		''' setting.
		''' </summary>
		Protected Sub OnError(ByVal item As Translation.Column, ByVal col As ExtensionColumn, ByVal fmt As String, ByVal ParamArray args As Object())
			Dim mode = item.OnError.GetValueOrDefault(ErrorMode.Fail)
			Select Case mode
				Case ErrorMode.Fail
					Fail(item, col, fmt, args)
				Case ErrorMode.Warn
					Warn(item, col, fmt, args)
			End Select
		End Sub

		Protected Sub Fail(ByVal item As Translation.Column, ByVal col As ExtensionColumn, ByVal fmt As String, ByVal ParamArray args As Object())
			AddInfo(item, col, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
			Throw New ImportException()
		End Sub

		Private Sub Warn(ByVal item As Translation.Column, ByVal col As ExtensionColumn, ByVal fmt As String, ByVal ParamArray args As Object())
			AddInfo(item, col, TaskMessageLevel.Warning, "Warning: {0}", String.Format(fmt, args))
		End Sub

		''' <summary>
		''' col is Nothing when the column lookup itself failed, so the column name is then omitted.
		''' </summary>
		Private Sub AddInfo(ByVal item As Translation.Column, ByVal col As ExtensionColumn, ByVal level As TaskMessageLevel, ByVal fmt As String, ByVal ParamArray args As Object())
			Dim msg As New TaskMessageDTO(level, fmt, args)
			msg.AddInfo("Extension ID: {0}", item.Extension.ID)
			msg.AddInfo("Column ID: {0}", item.ID)
			If col IsNot Nothing Then
				msg.AddInfo("Column Name: {0}", col.Name)
			End If

			Me.AddMessage(msg)
		End Sub
		#End Region

	End Class

	''' <summary>
	''' Fills only entity-reference columns and keeps existing list row data, since it passes True
	''' for refs.
	''' </summary>
	Friend NotInheritable Class ReferenceHandler
		Inherits ExtensionHandlerBase

		Friend Sub New(ByVal task As ImportTask)
			MyBase.New(task, True)
		End Sub

		''' <summary>
		''' A missing member is set to Nothing only when Optional. It is reported when Required.
		''' Otherwise the column is left unchanged.
		''' </summary>
		Protected Overrides Sub ImportColumn(ByVal tc As Translation.Column, ByVal parent As JToken, ByVal alwaysRelative As Boolean)
			Dim col As ExtensionColumn = Me.GetColumn(tc)

			If tc.Member.HasPath = False Then
				Fail(tc, col, "Member path is required.")
			End If

			If alwaysRelative = False AndAlso tc.Member.Relative = False Then
				parent = Me.Root
			End If

			Dim token As JToken = Nothing
			Try
				token = Me.SelectToken(parent, tc.Member.Path)
			Catch ex As JsonException
				Fail(tc, col, ex.Message)
			End Try

			If token Is Nothing Then
				If tc.Member.Optional Then
					DAO.SetObject(col.Id, Nothing)
				ElseIf tc.Member.Required Then
					OnError(tc, col, "Member path not found: {0}", tc.Member.Path)
				End If
			Else
				' Under Warn an unsupported token is skipped and nothing is written.
				If Not IsValidType(token) Then
					OnError(tc, col, "JSON type not supported: {0}", token.Type)
					Return
				End If

				' Any column class other than EntityColumn stops the import, regardless of the
				' error mode.
				If String.Equals(col.ColumnClass, "EntityColumn") = False Then
					Fail(tc, col, "Columns type not supported: {0}", col.ColumnType.Name)
				End If

				ImportEntityRef(tc, token, col)
			End If
		End Sub

		''' <summary>
		''' The trimmed text is resolved through the task's key lookup, and the result is stored as
		''' returned, including a missing result as Nothing.
		''' </summary>
		Private Sub ImportEntityRef(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Integer) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				Dim key As String = CStr(token).Trim()
				val = Task.GetEntityID(key)
				If Log.IsDebugEnabled Then
					Log.DebugFormat("Reference: key = [{0}], entID = [{1}]", key, val)
				End If
			End If

			ImportValue(col, val)
		End Sub
	End Class

	Partial Friend NotInheritable Class ExtensionHandler
		Inherits ExtensionHandlerBase

		''' <summary>
		''' Passes False so reused list rows are cleared before being rewritten.
		''' </summary>
		Friend Sub New(ByVal task As ImportTask)
			MyBase.New(task, False)
		End Sub

		''' <summary>
		''' Each translation item starts from the document root and advances progress by one step.
		''' Pending changes are flushed once at the end. With no items, nothing is logged.
		''' </summary>
		Friend Sub Import()
			If Translation.Extensions.Count = 0 Then
				Exit Sub
			End If
			AddInfo("Importing data ...")
			SetAction("Importing data ...")

			For Each item In Translation.Extensions
				ImportExtension(item, Me.Root)
				NextStep()
			Next

			DAL.Flush()
		End Sub

		#Region " Column Import "
		''' <summary>
		''' Dispatches on the column class name. An unlisted class throws TranslationException
		''' directly, bypassing the error mode and the column message context.
		''' </summary>
		Protected Overrides Sub ImportColumn(ByVal tc As Translation.Column, ByVal parent As JToken, ByVal alwaysRelative As Boolean)
			Dim col As ExtensionColumn = Me.GetColumn(tc)

			If tc.Member.HasPath = False Then
				Fail(tc, col, "Member path is required.")
			End If

			If alwaysRelative = False AndAlso tc.Member.Relative = False Then
				parent = Me.Root
			End If

			Dim token As JToken = Nothing
			Try
				token = Me.SelectToken(parent, tc.Member.Path)
			Catch ex As JsonException
				Fail(tc, col, ex.Message)
			End Try

			If token Is Nothing Then
				If tc.Member.Optional Then
					DAO.SetObject(col.Id, Nothing)
				ElseIf tc.Member.Required Then
					OnError(tc, col, "Member path not found: {0}", tc.Member.Path)
				End If
			Else
				If Not IsValidType(token) Then
					OnError(tc, col, "JSON type not supported: {0}", token.Type)
					Return
				End If

				Select Case col.ColumnClass
					Case "BooleanColumn"
						ImportBoolean(tc, token, col)
					Case "DateTimeColumn"
						ImportDateTime(tc, token, col)
					Case "DecimalColumn"
						ImportDecimal(tc, token, col)
					Case "Int32Column"
						ImportInt32(tc, token, col)
					Case "Int64Column"
						ImportInt64(tc, token, col)
					Case "StringColumn"
						ImportString(tc, token, col)
					Case "SingleSelectListColumn"
						ImportSSL(tc, token, col)
					Case "EntityColumn"
						ImportEntityRef(tc, token, col)
					Case "UserColumn"
						ImportUserRef(tc, token, col)
					Case Else
						Throw New TranslationException($"{col.ColumnType.Name} columns are not supported.")
				End Select
			End If
		End Sub

		''' <summary>
		''' JSON booleans are taken as is. Text is tried first as a BooleanAlias name ignoring case,
		''' so "yes" becomes True and "n" becomes False. It is then tried as an integer, where any
		''' nonzero value such as "2" is True. Numeric text also parses through Enum.TryParse with
		''' the same nonzero result.
		''' </summary>
		Private Sub ImportBoolean(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Boolean) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				If token.Type = JTokenType.Boolean Then
					val = token.ToObject(Of Boolean)()
				Else
					Dim text As String = CStr(token).Trim()
					Dim [alias] As BooleanAlias = Nothing
					If System.Enum.TryParse(text, True, [alias]) Then
						val = Convert.ToBoolean(CInt([alias]))
					Else
						Dim number As Integer = 0
						If Integer.TryParse(text, number) = False Then
							OnError(tc, col, "Invalid boolean value: {0}", text)
							Return
						End If
						val = (number <> 0)
					End If
				End If
			End If

			ImportValue(col, val)
		End Sub

		''' <summary>
		''' Several names share each underlying value, so Convert.ToBoolean of the value gives the
		''' result.
		''' </summary>
		Private Enum BooleanAlias
			[False] = 0
			[True] = 1
			F = 0
			T = 1
			No = 0
			Yes = 1
			N = 0
			Y = 1
		End Enum

		''' <summary>
		''' Text is parsed with the current culture. UTC values are shifted to local time before the
		''' range check.
		''' </summary>
		Private Sub ImportDateTime(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of DateTime) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				If token.Type = JTokenType.Date Then
					val = token.ToObject(Of DateTime)()
				Else
					Dim text As String = CStr(token).Trim()
					Dim dt As DateTime
					If DateTime.TryParse(text, dt) Then
						val = dt
					Else
						OnError(tc, col, "Invalid date value: {0}", text)
						Return
					End If
				End If

				If val.Value.Kind = DateTimeKind.Utc Then
					val = val.Value.ToLocalTime()
				End If

				' Bounds are the SQL Server datetime range. Values outside it follow the error
				' mode and are not written.
				If val.Value < System.Data.SqlTypes.SqlDateTime.MinValue.Value Then
					OnError(tc, col, "Date must not be before {0:d}.", System.Data.SqlTypes.SqlDateTime.MinValue.Value)
					Return
				End If

				If val.Value > System.Data.SqlTypes.SqlDateTime.MaxValue.Value Then
					OnError(tc, col, "Date must not be after {0:d}.", System.Data.SqlTypes.SqlDateTime.MaxValue.Value)
					Return
				End If
			End If

			ImportValue(col, val)
		End Sub

		''' <summary>
		''' Only JSON floats convert directly. A JSON integer such as 42 takes the text path and
		''' parses as "42".
		''' </summary>
		Private Sub ImportDecimal(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Decimal) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				If token.Type = JTokenType.Float Then
					val = token.ToObject(Of Decimal)()
				Else
					Dim text As String = CStr(token).Trim()
					Dim number As Decimal
					' These styles accept, for example, "1.5E3" as 1500, a trailing sign as in
					' "5-" giving -5, and thousands separators as defined by the current culture.
					Const STYLES As NumberStyles = NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
										 NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or
										 NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or
										 NumberStyles.AllowExponent

					If Decimal.TryParse(text, STYLES, CultureInfo.CurrentCulture, number) Then
						val = number
					Else
						OnError(tc, col, "Invalid decimal value: {0}", text)
						Return
					End If
				End If
			End If

			ImportValue(col, val)
		End Sub

		Private Sub ImportInt32(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Integer) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				' AndAlso guarantees the Long casts only run on integer tokens. A value such as
				' 3000000000 fails the range test and falls to the text path.
				If token.Type = JTokenType.Integer AndAlso CType(token, Long) >= Integer.MinValue AndAlso CType(token, Long) <= Integer.MaxValue Then
					val = token.ToObject(Of Integer)()
				Else
					Dim text As String = CStr(token).Trim()
					Dim number As Integer
					' Integers and strings that are out of range, or strings that contain a
					' fractional part, such as "1.0", fail here and follow the column's error mode.
					If Integer.TryParse(text, number) Then
						val = number
					Else
						OnError(tc, col, "Invalid integer value: {0}", text)
						Return
					End If
				End If
			End If

			ImportValue(col, val)
		End Sub

		Private Sub ImportInt64(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Int64) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				' Every token that is not a JSON integer goes through text parsing, so a float
				' such as 1.0 is rejected.
				If token.Type = JTokenType.Integer Then
					val = token.ToObject(Of Int64)()
				Else
					Dim text As String = CStr(token).Trim()
					Dim number As Int64
					If Int64.TryParse(text, number) Then
						val = number
					Else
						OnError(tc, col, "Invalid integer value: {0}", text)
						Return
					End If
				End If
			End If

			ImportValue(col, val)
		End Sub

		''' <summary>
		''' Trimmed text is stored directly without Nullable wrapping, and a null value is written
		''' as Nothing.
		''' </summary>
		Private Sub ImportString(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As String = Nothing

			If HasNullValue(tc.Member, token) = False Then
				val = CStr(token).Trim()
			End If

			DAO.SetObject(col.Id, val)
		End Sub

		Private Sub ImportSSL(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Integer) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				Dim key As String = CStr(token).Trim()
				' The item is matched by name without regard to case. No match follows the error
				' mode.
				Dim item = col.ListItems.FirstOrDefault(Function(li) String.Equals(li.Name, key, StringComparison.OrdinalIgnoreCase))
				If item Is Nothing Then
					OnError(tc, col, "List item not found: {0}", key)
					Return
				End If

				' Stores the list item's Id, not its name. With duplicate names the first match
				' wins.
				val = item.Id
			End If

			ImportValue(col, val)
		End Sub

		''' <summary>
		''' Text is matched to entities of the translation's EntityType. No match follows the error
		''' mode, while more than one match always stops the import.
		''' </summary>
		Private Sub ImportEntityRef(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Integer) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				' Only checked once a non-null value is present, so null values import without an
				' EntityType.
				If String.IsNullOrWhiteSpace(tc.EntityType) Then
					Fail(tc, col, "Entity Type not provided.")
				End If

				Dim key As String = CStr(token).Trim()
				Dim ids As IList(Of Integer) = EntityBase.Find(tc.EntityType, key)
				If ids.Count = 0 Then
					Dim type As EntityType = LoadEntityType(tc, col)
					OnError(tc, col, "{0} not found: {1}", type.Name, key)
					Return
				ElseIf ids.Count > 1 Then
					Dim type As EntityType = LoadEntityType(tc, col)
					Fail(tc, col, "{0} name is not unique: {1}", type.Name, key)
				End If

				val = ids.First()
			End If

			ImportValue(col, val)
		End Sub

		''' <summary>
		''' Resolves users by the trimmed name. Duplicates always stop the import, while a missing
		''' user follows the error mode.
		''' </summary>
		Private Sub ImportUserRef(ByVal tc As Translation.Column, ByVal token As JToken, ByVal col As ExtensionColumn)
			Dim val As Nullable(Of Integer) = Nothing

			If HasNullValue(tc.Member, token) = False Then
				Dim key As String = CStr(token).Trim()
				Dim ids As IList(Of Integer) = ProspectDirector.Core.Security.User.Find(key)
				If ids.Count = 0 Then
					OnError(tc, col, "User not found: {0}", key)
					Return
				ElseIf ids.Count > 1 Then
					Fail(tc, col, "User name is not unique: {0}", key)
				End If

				val = ids.First()
			End If

			ImportValue(col, val)
		End Sub

		''' <summary>
		''' Used only to put the entity type's name into error messages. A missing type stops the
		''' import instead.
		''' </summary>
		Private Function LoadEntityType(ByVal item As Translation.Column, ByVal col As ExtensionColumn) As EntityType
			Dim type As EntityType = EntityType.Load(item.EntityType)
			If type Is Nothing Then
				Fail(item, col, "Entity Type not found: {0}", item.EntityType)
			End If

			Return type
		End Function

		#End Region
	End Class

	''' <summary>
	''' Carries no message because the details are already recorded as task messages before it is
	''' thrown.
	''' </summary>
	Friend NotInheritable Class ImportException
		Inherits Exception

		Public Sub New()
		End Sub
	End Class
End Namespace
