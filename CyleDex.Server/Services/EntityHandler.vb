' Creates platform entities from the imported JSON, as the translation's entity items describe,
' under the import task's current target entity. For each item, a base path selects tokens, and
' each token yields one entity. The creation pass validates type and permissions, names and
' secures the entity, attaches it and records its IDs. The reference pass reloads the same
' entities by item and token path. Each entity is pushed as the task target while its groups and
' child items are processed. Errors become task messages and, in Fail mode, abort with
' ImportException.
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Security
Imports Jade.Services.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Security
Imports CyleDex.Server.Translation

Namespace Services

  Friend NotInheritable Class EntityHandler
    Inherits ImportHandler


    ''' <summary>
    ''' Maps each reference ID to its created entity ID, ignoring case; a later entity with the same
    ''' reference ID overwrites the earlier entry. GetEntityID reads this map.
    ''' </summary>
    Private ReadOnly RefIDs As Dictionary(Of String, Integer)
    ' The reference pass finds each entity by its item and JSON token, as a child item can derive
    ' the same reference ID as its parent.
    Private ReadOnly EntityIDs As New Dictionary(Of Tuple(Of Entity, String), Integer)


    Friend Sub New(task As ImportTask)
      MyBase.New(task)
      Me.RefIDs = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    End Sub


    ''' <summary>
    ''' Returns Nothing for a reference ID that no created entity recorded.
    ''' </summary>
    Friend Function GetEntityID(refID As String) As Integer?

      Dim result As Integer?

      Dim id As Integer
      If Me.RefIDs.TryGetValue(refID, id) Then
        result = id
      End If

      Return result

    End Function


    ''' <summary>
    ''' Runs two passes over the same items. The first creates every entity and records its
    ''' reference ID; the second reloads each entity and imports references, so a reference can
    ''' point to an entity defined later in the file.
    ''' </summary>
    Friend Sub Import()

      ' Returns before any message is logged when there are no entity items.
      If Not Me.Translation.Entities.Any() Then Exit Sub

      ' Import Entities
      AddInfo("Importing entities ...")
      SetAction("Importing entities ...")
      For Each item In Me.Translation.Entities
        ImportEntity(item, Root, False)
        NextStep()
      Next
      ' Flushing after the creation pass writes the created entities before the reference pass
      ' loads them by ID.
      CurrentSession.Flush()
      If Log.IsDebugEnabled Then
        For Each pair In Me.RefIDs
          Log.DebugFormat("{0} = {1}", pair.Key, pair.Value)
        Next
      End If

      ' Import References
      AddInfo("Importing references ...")
      SetAction("Importing references ...")
      For Each item In Me.Translation.Entities
        ImportEntity(item, Root, True)
        NextStep()
      Next

    End Sub

    Private Sub ImportEntity(item As Entity, parent As JToken, refs As Boolean)

      Dim entType = LoadEntityType(item)
      If Not refs Then
        SetAction("Importing {0} ...", entType.Name)
        ' These checks run only in the creation pass, and each failure throws through Fail.
        If Not IsValidChild(entType) Then Fail(item, "{0} is not a valid child type for {1}.", entType.Name, Entity.Type.Name)
        If Not HasPermissions(entType, PermissionTypes.Create) Then Fail(item, "Must have permissions to create {0} entities.", entType.Name)
        If Not Task.HasPermissions(Entity, PermissionTypes.AddChildren) Then Fail(item, "Must have permissions to add children to {0}.", Entity.Name)
      End If

      Dim tokens = GetTokens(item, parent)
      If tokens IsNot Nothing Then
        ' Skip and Take narrow the selected tokens; for example, Skip 1 and Take 2 over five array
        ' elements import the second and third.
        For Each token In tokens.Skip(item.Base.Skip).Take(item.Base.Take)
          ImportEntity(item, token, entType, refs)
        Next
      End If

    End Sub

    Private Sub ImportEntity(item As Entity, parent As JToken, entType As EntityType, refs As Boolean)

      If Not refs Then
        AddInfo("Importing {0} ...", entType.Name)
        SetAction("Importing {0} ...", entType.Name)
      End If

      ' Aliases are imported for every token in both passes, before the ID is resolved.
      Task.ImportAliases(item, parent)

      Dim ent As EntityBase
      Dim refID = GetID(item, parent)
      If refs Then
        ' Load entity for reference import
        Dim entID As Integer
        ' Reached only in the reference pass; a missing ID means the creation pass recorded no
        ' entity for this item and token.
        If Not Me.EntityIDs.TryGetValue(Tuple.Create(item, parent.Path), entID) Then Fail(item, "Failed to determine Entity ID.")
        ent = EntityBase.Load(entID)
        If ent Is Nothing Then Fail(item, "Entity not found: {0}", entID)
      Else
        ' Create and save entity
        Dim name = GetName(item, parent, entType)
        Dim description = GetDescription(item, parent)
        ent = entType.CreateEntity(name)
        ent.Description = description
        SetSecurity(ent, Entity)
        Entity.Components.Add(ent)
        Me.RefIDs(refID) = ent.Id
        ' The key uses the token path, so one item spread over items[0] and items[1] gets a
        ' separate entry for each.
        Me.EntityIDs(Tuple.Create(item, parent.Path)) = ent.Id
      End If

      ' Finally makes sure PopTarget matches PushTarget even when a group or child import throws.
      Try
        Task.PushTarget(ent)

        ' Import Groups
        For Each group In item.Groups

          ' Validate Base Path
          Dim groupParent = parent
          If group.Base.HasPath Then
            ' A non-relative group path resolves from the root, and a relative one resolves from
            ' the entity's own token.
            If Not group.Base.Relative Then groupParent = Me.Root
            groupParent = SelectToken(groupParent, group.Base.Path)
            If groupParent Is Nothing Then
              ' A missing or null base skips the group; if required, OnError also reports it, and
              ' in Fail mode that throws.
              If Not group.Base.Required Then Continue For
              OnError(group, "Base path not found.")
              Continue For
            End If
            If groupParent.Type = JTokenType.Null Then
              If Not group.Base.Required Then Continue For
              OnError(group, "Base path value is null.")
              Continue For
            End If
          End If

          ' Import Group
          If refs Then
            ' The reference pass imports references and the creation pass imports extensions, both
            ' against the same group base token.
            Task.ImportReferences(group.Group, groupParent)
          Else
            Task.ImportExtensions(group.Group, groupParent)
          End If

        Next
        ' Group data is flushed before child entities are created.
        DAL.Flush()

        ' Import Child
        For Each child In item.Entities
          ' Children are resolved against this entity's token, not the group base.
          ImportEntity(child, parent, refs)
        Next

      Finally
        Task.PopTarget()
      End Try

    End Sub

    ''' <summary>
    ''' The reference ID is the trimmed text at the ID path. A blank value falls back to that
    ''' token's path. A missing path, or no ID path, falls back to the path of the token the lookup
    ''' started from, which is the root for absolute paths.
    ''' </summary>
    Private Function GetID(item As Entity, parent As JToken) As String

      If item.ID.HasPath Then
        If Not item.ID.Relative Then parent = Me.Root
        Dim baseToken = SelectToken(parent, item.ID.Path)
        If baseToken Is Nothing Then
          ' Reported only when the path is required and not optional; otherwise the code falls
          ' back without a message.
          If Not item.ID.Optional AndAlso item.ID.Required Then
            OnError(item, "ID path not found: {0}", item.ID.Path)
          End If
        Else
          Dim valueText = CType(baseToken, String)
          If Not String.IsNullOrWhiteSpace(valueText) Then
            Return valueText.Trim()
          Else
            Return baseToken.Path
          End If
        End If
      End If

      Return parent.Path

    End Function

    Private Function GetName(item As Entity, parent As JToken, entType As EntityType) As String

      If item.Name.HasPath Then
        If Not item.Name.Relative Then parent = Me.Root
        Dim baseToken = SelectToken(parent, item.Name.Path)
        If baseToken Is Nothing Then
          If Not item.Name.Optional AndAlso item.Name.Required Then
            OnError(item, "Name path not found: {0}", item.Name.Path)
          End If
        Else
          Dim valueText = CType(baseToken, String)
          If Not String.IsNullOrWhiteSpace(valueText) Then
            valueText = valueText.Trim()
            ' Cut to 250 characters, then trimmed again so a cut that lands after spaces leaves no
            ' trailing space; without a usable value the name is "New " plus the type name.
            Return valueText.Substring(0, Math.Min(valueText.Length, 250)).Trim()
          End If
        End If
      End If

      Return $"New {entType.Name}"

    End Function

    Private Function GetDescription(item As Entity, parent As JToken) As String

      If item.Description.HasPath Then
        If Not item.Description.Relative Then parent = Me.Root
        Dim baseToken = SelectToken(parent, item.Description.Path)
        If baseToken Is Nothing Then
          If Not item.Description.Optional AndAlso item.Description.Required Then
            OnError(item, "Description path not found: {0}", item.Description.Path)
          End If
        Else
          Dim valueText = CType(baseToken, String)
          If Not String.IsNullOrWhiteSpace(valueText) Then
            valueText = valueText.Trim()
            ' Descriptions are cut to 1000 characters the same way, and without a usable value the
            ' description is Nothing.
            Return valueText.Substring(0, Math.Min(valueText.Length, 1000)).Trim()
          End If
        End If
      End If

      Return Nothing

    End Function

    ''' <summary>
    ''' Returns an array's elements, a single object wrapped in a list, or Nothing when an optional
    ''' base is missing or null.
    ''' </summary>
    Private Function GetTokens(item As Entity, parent As JToken) As IEnumerable(Of JToken)

      If item.Base.HasPath Then
        ' Determine Base Tokens
        If Not item.Base.Relative Then parent = Me.Root
        Try
          parent = SelectToken(parent, item.Base.Path)
          If parent Is Nothing Then
            If item.Base.Required Then OnError(item, "Base path not found.")
            Return Nothing
          End If
          If parent.Type = JTokenType.Null Then
            If item.Base.Required Then OnError(item, "Base path value is null.")
            Return Nothing
          End If
        Catch ex As JsonException
          ' A path that SelectToken rejects with JsonException is retried with SelectTokens, which
          ' can return several matches.
          Return SelectTokens(parent, item.Base.Path)
        End Try
      End If
      ' Primitive tokens such as strings or numbers fall through to Fail.
      If parent.Type = JTokenType.Array Then
        Return parent
      ElseIf parent.Type = JTokenType.Object Then
        Return New List(Of JToken) From {parent}
      End If
      Fail(item, "Base path must refer to an object or an array.")

      Return Nothing

    End Function

    Private Function HasPermissions(entType As EntityType, perms As PermissionTypes) As Boolean
      Return entType.ACL.HasPermissions(perms, Task.CurrentUser)
    End Function

    Private Function IsValidChild(entType As EntityType) As Boolean
      ' Valid when any parent type of the new type shares the CustomId of the current target's
      ' type.
      Return entType.GetParentTypes().Any(Function(pt) String.Equals(pt.CustomId, Me.Entity.Type.CustomId))
    End Function

    Private Function LoadEntityType(item As Entity) As EntityType
      Dim result = ElementWithCustomId(Of EntityType, Integer).Load(item.Type)
      If result Is Nothing Then Fail(item, "Entity Type not found.")
      Return result
    End Function

    ''' <summary>
    ''' Applies only to securable types: it copies the parent's ACEs when the type copies parent
    ''' security, then grants the current user the type's creator rights.
    ''' </summary>
    Private Sub SetSecurity(ent As EntityBase, parent As EntityBase)
      If ent.Type.IsSecurable Then
        If ent.Type.IsParentSecurityCopied Then
          For Each ace In parent.ACL
            If ent.Type.ACL.Contains(ace.Identity) Then
              ' Only add the target's ACE if the identity has an existing ACE in the entity type's ACL.
              ent.ACL.Add(ace.Identity, ace.Allowed, ace.Denied)
            Else
              ' Only add the ACE directly if the identity has an existing direct ACE in the ACL.
              If ace.ACL.Type = ACLType.Direct Then ent.ACL.Add(ace.Identity, ace.Allowed, ace.Denied)
            End If
          Next
        End If
        If ent.Type.IsCreatorAdded Then
          ent.ACL.Add(Task.CurrentUser, ent.Type.CreatorAllowed, ent.Type.CreatorDenied)
        End If
      End If
    End Sub

    Private Sub OnError(item As Entity, fmt As String, ParamArray args() As Object)
      ' An item without an error mode defaults to Fail, which throws; Warn logs and continues, and
      ' any other mode does nothing.
      Select Case item.OnError.GetValueOrDefault(ErrorMode.Fail)
        Case ErrorMode.Fail : Fail(item, fmt, args)
        Case ErrorMode.Warn : Warn(item, fmt, args)
      End Select
    End Sub

    Private Sub Fail(item As Entity, fmt As String, ParamArray args() As Object)
      AddInfo(item, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
      Throw New ImportException()
    End Sub

    Private Sub Warn(item As Entity, fmt As String, ParamArray args() As Object)
      AddInfo(item, TaskMessageLevel.Warning, "Warning: {0}", String.Format(fmt, args))
    End Sub

    ''' <summary>
    ''' Messages carry the entity type and, when set, the base path as context lines.
    ''' </summary>
    Private Overloads Sub AddInfo(item As Entity, level As TaskMessageLevel, fmt As String, ParamArray args() As Object)
      Dim msg As New TaskMessageDTO(level, fmt, args)
      msg.AddInfo("Entity Type: {0}", item.Type)
      If item.Base.HasPath Then
        msg.AddInfo("Base Path: {0}", item.Base.Path)
      End If
      AddMessage(msg)
    End Sub

    ''' <summary>
    ''' Group overloads follow the entity ones, but tag messages with the extensions ID instead of
    ''' the entity type.
    ''' </summary>
    Private Sub OnError(item As GroupReference, fmt As String, ParamArray args() As Object)
      Select Case item.OnError.GetValueOrDefault(ErrorMode.Fail)
        Case ErrorMode.Fail : Fail(item, fmt, args)
        Case ErrorMode.Warn : Warn(item, fmt, args)
      End Select
    End Sub

    Private Sub Fail(item As GroupReference, fmt As String, ParamArray args() As Object)
      AddInfo(item, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
      Throw New ImportException()
    End Sub

    Private Sub Warn(item As GroupReference, fmt As String, ParamArray args() As Object)
      AddInfo(item, TaskMessageLevel.Warning, "Warning: {0}", String.Format(fmt, args))
    End Sub

    Private Overloads Sub AddInfo(item As GroupReference, level As TaskMessageLevel, fmt As String, ParamArray args() As Object)
      Dim msg As New TaskMessageDTO(level, fmt, args)
      msg.AddInfo("Extensions ID: {0}", item.ID)
      If item.Base.HasPath Then
        msg.AddInfo("Base Path: {0}", item.Base.Path)
      End If
      AddMessage(msg)
    End Sub

  End Class

End Namespace
