' Turns an XML translation document into an object model. Populate reads the root's alias,
' validate, extension, entity-group, entity and context-variable elements into lists of nested
' node objects. Extension groups go into a case-insensitive map first, because each entity
' resolves its group references against that map while it is being built. Path, member and base
' nodes each read either an attribute or a child element and fall back to defaults when the
' element is missing. Schema validation and version metadata read the stored document directly, so
' they do not need Populate.
Imports Jade.Data
Imports Jade.Core.Extensions
Imports System.Text.RegularExpressions

Friend NotInheritable Class Translation

    ''' <summary>
    ''' Used by GetVersionPath when the versions element has no path attribute or only whitespace in
    ''' it.
    ''' </summary>
    Friend Const DEFAULT_VERSION_PATH As String = "CyleDex_Version"

    'The XML translation.
    Private ReadOnly Document As XDocument

    'A dictionary of the extension group definitions to provide reference
    Private ReadOnly GroupMap As New Dictionary(Of String, ExtensionGroup)(StringComparer.OrdinalIgnoreCase)

    'Logger
    Private Shared ReadOnly Log As Jade.Logging.ILog = Jade.Logging.LogManager.GetLogger(GetType(Translation))

    'Properties
    Friend ReadOnly Property Name As String
    ''' <summary>
    ''' Populate appends to these lists without clearing them, so calling it twice duplicates every
    ''' entry.
    ''' </summary>
    Friend ReadOnly Property Aliases As New List(Of [Alias])
    Friend ReadOnly Property Entities As New List(Of Entity)
    Friend ReadOnly Property Extensions As New List(Of Extension)
    Friend ReadOnly Property Validations As New List(Of Validation)
    Friend ReadOnly Property Variables As New List(Of Variable)

    'Constructor
    Friend Sub New(doc As XDocument, name As String)
        ' The name is stored as given and is not read from the document.
        Me.Document = doc
        Me._Name = name
    End Sub

    'Get the raw XML content.
    Friend Function GetContent() As String
        ' Returns the XML as one unindented string, without the whitespace that formatting would
        ' add.
        Return Me.Document.ToString(SaveOptions.DisableFormatting)
    End Function

    'Get the metadata node.
    Friend Function GetMetadata() As XElement
        ' First throws InvalidOperationException when the root has no versions child, so
        ' GetVersionPath and GetVersions fail on such a document.
        Return Me.Document.Root.<versions>.First()
    End Function

    'Get the version path.
    Friend Function GetVersionPath() As String
        ' The attribute shortcut gives Nothing when the attribute is absent; both that case and a
        ' blank value fall back to the default.
        Dim path As String = Me.GetMetadata().@path
        If (String.IsNullOrWhiteSpace(path)) Then path = DEFAULT_VERSION_PATH
        Return path
    End Function

    'Marshall the top-level elements of the translation.
    Friend Sub Populate()

        'Create the aliases.
        For Each e In Me.Document.Root.<aliases>.<alias>
            Me.Aliases.Add(New [Alias](e))
        Next

        'Create the validation rules.
        For Each e In Me.Document.Root.<validate>
            Me.Validations.Add(New Validation(e))
        Next

        'Create the extensions.
        For Each e In Me.Document.Root.<extension>
            Me.Extensions.Add(New Extension(e))
        Next

        'Create the extension group definitions.
        For Each e In Me.Document.Root.<entities>.<extensions>
            Me.AddGroup(New ExtensionGroup(e))
        Next

        'Create the entity definitions.
        For Each e In Me.Document.Root.<entities>.<entity>
            Me.Entities.Add(New Entity(e, Me))
        Next

        'Create the content variables.
        For Each e In Me.Document.Root.<context>.<map>.<var>
            Me.Variables.Add(New Variable(e))
        Next

    End Sub

    'Validate the translation.
    Friend Sub Validate(handler As Xml.Schema.ValidationEventHandler)
        ' The handler receives the schema validation events raised for the stored document.
        SchemaValidator.ValidateTranslation(Me.Document, handler)
    End Sub


    'Add the group.
    Private Sub AddGroup(grp As ExtensionGroup)
        ' Assigning through the indexer means a repeated ID replaces the earlier group instead of
        ' throwing. Because the map ignores case, "Grp" and "grp" count as the same group.
        Me.GroupMap(grp.ID) = grp
    End Sub

    'Represents an entity definition in the translation.
    Friend NotInheritable Class Entity : Inherits OnErrorNode
        Friend ReadOnly Property Type As String
        Friend ReadOnly Property Base As BasePath
        Friend ReadOnly Property ID As Member
        Friend ReadOnly Property Name As Member
        Friend ReadOnly Property Description As Member
        Friend ReadOnly Property Aliases As New List(Of [Alias])
        Friend ReadOnly Property Groups As New List(Of GroupReference)
        Friend ReadOnly Property Entities As New List(Of Entity)
        ''' <summary>
        ''' Missing id, name, description or base elements reach their constructors as Nothing and
        ''' leave defaults. Nested entity elements recurse with the same translation, so their group
        ''' references resolve against the same map.
        ''' </summary>
        Friend Sub New(e As XElement, translation As Translation)
            MyBase.New(e)
            Me._Type = e.@type
            Me._Base = New BasePath(e.<base>.FirstOrDefault)
            Me._ID = New Member(e.<id>.FirstOrDefault)
            Me._Name = New Member(e.<name>.FirstOrDefault)
            Me._Description = New Member(e.<description>.FirstOrDefault)
            For Each aliasElem In e.<alias>
                Me.Aliases.Add(New [Alias](aliasElem))
            Next
            For Each grpElem In e.<extensions>
                Me.Groups.Add(New GroupReference(grpElem, Me, translation))
            Next
            For Each entElem In e.<entity>
                Me.Entities.Add(New Entity(entElem, translation))
            Next
        End Sub
    End Class

    'Represents an extension group reference in the translation.
    Friend NotInheritable Class GroupReference : Inherits OnErrorNode
        Friend ReadOnly Property ID As String
        Friend ReadOnly Property Base As BasePath
        Friend ReadOnly Property Group As ExtensionGroup
        Friend ReadOnly Property Entity As Entity
        Friend Sub New(e As XElement, entity As Entity, translation As Translation)
            MyBase.New(e)
            Me._ID = e.@id
            Me._Base = New BasePath(e.<base>.FirstOrDefault)
            ' Throws KeyNotFoundException when no group with this id was defined, and
            ' ArgumentNullException when the id attribute is missing.
            Me._Group = translation.GroupMap(Me.ID)
            Me._Entity = entity
        End Sub

    End Class

    'Represents an extension group definition.
    Friend NotInheritable Class ExtensionGroup
        Friend ReadOnly Property ID As String
        Friend ReadOnly Property Extensions As New List(Of Extension)
        Friend ReadOnly Property References As New List(Of Extension)
        ''' <summary>
        ''' Plain extensions and those listed under references are built the same way, as Extension
        ''' objects.
        ''' </summary>
        Friend Sub New(e As XElement)
            Me._ID = e.@id
            For Each extElem In e.<extension>
                Me.Extensions.Add(New Extension(extElem))
            Next
            For Each refElem In e.<references>.<extension>
                Me.References.Add(New Extension(refElem))
            Next
        End Sub
    End Class

    'Represents an extension in the translation.
    Friend NotInheritable Class Extension : Inherits OnErrorNode
        Friend ReadOnly Property ID As String
        Friend ReadOnly Property Base As BasePath
        Friend ReadOnly Property Columns As New List(Of Column)
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Me._ID = e.@id
            Me._Base = New BasePath(e.<base>.FirstOrDefault)
            ' Each column keeps a back-reference to the extension that owns it.
            For Each colElem In e.<map>.<column>
                Me.Columns.Add(New Column(colElem, Me))
            Next
        End Sub
    End Class

    'Represents a node in the translation with a processing error policy.
    Friend MustInherit Class OnErrorNode
        Friend ReadOnly Property OnError As ErrorMode?
        Protected Sub New(e As XElement)
            Me._OnError = GetErrorMode(e)
        End Sub
        Friend Shared Function GetErrorMode(e As XElement) As ErrorMode?
            ' Bracket syntax is needed for the hyphenated attribute name. A missing or blank value
            ' returns Nothing, meaning this node sets no policy.
            Dim text As String = e.@<on-error>
            If (String.IsNullOrWhiteSpace(text)) Then Return Nothing Else Return text.ToEnum(Of ErrorMode)(True)
        End Function

    End Class

    'Represents a node in the translation with a content mapping.
    Friend MustInherit Class MapNode : Inherits OnErrorNode
        Friend ReadOnly Property ID As String
        Friend ReadOnly Property Member As Member
        Protected Sub New(e As XElement)
            MyBase.New(e)
            Me._ID = e.@id
            ' The member comes from the parent's first member element, not from this element. All
            ' columns under one map therefore get equal Member objects. First throws when the
            ' parent has no member child.
            Me._Member = New Member(e.Parent.<member>.First)
        End Sub
    End Class

    'Represents a column in the translation.
    Friend NotInheritable Class Column : Inherits MapNode
        Friend ReadOnly Property EntityType As String
        Friend ReadOnly Property Extension As Extension
        Friend Sub New(e As XElement, ext As Extension)
            MyBase.New(e)
            ' The value is Nothing when the attribute is absent.
            Me._EntityType = e.@<ent-type>
            Me._Extension = ext
        End Sub
    End Class

    'Represents a variable in the translation.
    Friend NotInheritable Class Variable : Inherits MapNode
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
    End Class

    'Represents a node in the translation with a path.
    Friend MustInherit Class PathNode
        Friend ReadOnly Property Path As String
        ''' <summary>
        ''' Relative and Required stay True when the element or its attribute is missing.
        ''' </summary>
        Friend ReadOnly Property Relative As Boolean = True
        Friend ReadOnly Property Required As Boolean = True
        Friend ReadOnly Property HasPath As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.Path)
            End Get
        End Property
        ''' <summary>
        ''' The element may be Nothing because callers pass FirstOrDefault results. Path then stays
        ''' Nothing and HasPath is False.
        ''' </summary>
        Protected Sub New(e As XElement)
            If (e IsNot Nothing) Then
                Me._Path = GetPath(e)
                ' Boolean.Parse accepts only "true" or "false" in any letter case. Text such as
                ' "1" or "yes" throws FormatException.
                If (e.@relative IsNot Nothing) Then Me._Relative = Boolean.Parse(e.@relative)
                If (e.@required IsNot Nothing) Then Me._Required = Boolean.Parse(e.@required)
            End If
        End Sub

        'Get the optional member path.
        Private Shared Function GetPath(e As XElement) As String
            Dim path As String = Nothing
            ' The attribute takes precedence over a child path element. Only the child's text is
            ' trimmed, and whitespace-only input yields Nothing.
            If (e.@path IsNot Nothing) Then
                path = e.@path
            Else
                path = e.<path>.FirstOrDefault()?.Value.Trim()
            End If
            If (String.IsNullOrWhiteSpace(path)) Then Return Nothing Else Return path
        End Function


    End Class

    Friend NotInheritable Class [Alias] : Inherits PathNode
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As String
        Friend ReadOnly Property HasValue As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.Value)
            End Get
        End Property
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Me._Name = e.@name
            ' The value is read only when there is no path, so an alias that has both keeps only
            ' its path.
            If (Not Me.HasPath) Then Me._Value = GetValue(e)
        End Sub

        'Get the optional value.
        Private Shared Function GetValue(e As XElement) As String
            Dim value As String = Nothing
            ' Same precedence and trimming as GetPath: the attribute first, then the trimmed text
            ' of the first value child.
            If (e.@value IsNot Nothing) Then
                value = e.@value
            Else
                value = e.<value>.FirstOrDefault()?.Value.Trim()
            End If
            If (String.IsNullOrWhiteSpace(value)) Then Return Nothing Else Return value
        End Function


    End Class

    'Represents a base path in the translation.
    Friend NotInheritable Class BasePath : Inherits PathNode
        Friend ReadOnly Property Skip As Integer
        ''' <summary>
        ''' The defaults, Skip 0 and Take Integer.MaxValue, leave the sequence unlimited when no
        ''' attributes are given.
        ''' </summary>
        Friend ReadOnly Property Take As Integer = Integer.MaxValue
        Friend Sub New(e As XElement)
            MyBase.New(e)
            If (e IsNot Nothing) Then
                ' Integer.Parse throws FormatException for non-numeric text.
                If (e.@skip IsNot Nothing) Then Me._Skip = Integer.Parse(e.@skip)
                If (e.@take IsNot Nothing) Then Me._Take = Integer.Parse(e.@take)
            End If
        End Sub
    End Class

    'Represents a member in the translation.
    Friend NotInheritable Class Member : Inherits PathNode
        Friend ReadOnly Property [Optional] As Boolean
        ''' <summary>
        ''' This stays Nothing when the member element is missing, but is an empty set when the
        ''' element exists without nulls, so callers see both cases.
        ''' </summary>
        Friend ReadOnly Property NullValues As HashSet(Of String)
        Friend Sub New(e As XElement)
            MyBase.New(e)
            If (e IsNot Nothing) Then
                If (e.@optional IsNot Nothing) Then Me._Optional = Boolean.Parse(e.@optional)
                Me._NullValues = GetNullValues(e)
            End If
        End Sub

        'Get the provided nulls.
        Private Shared Function GetNullValues(e As XElement) As HashSet(Of String)
            Dim nvalues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            'Check the nulls.
            Dim text As String = Nothing
            If (e.@nulls IsNot Nothing) Then
                text = e.@nulls
            Else
                text = e.<nulls>.FirstOrDefault()?.Value
            End If
            If (Not String.IsNullOrWhiteSpace(text)) Then
                ' For example, " N/A, null ,,-" gives the set {"N/A", "null", "-"}: empty parts
                ' are dropped, each part is trimmed, and later lookups ignore case.
                For Each nval In text.Trim().Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                    If (Not String.IsNullOrWhiteSpace(nval)) Then nvalues.Add(nval.Trim())
                Next
            End If

            Return nvalues

        End Function

    End Class

    'Represents a validation in the translation.
    Friend NotInheritable Class Validation : Inherits PathNode
        ''' <summary>
        ''' Validation derives from PathNode rather than OnErrorNode, so it reads its error mode
        ''' through the shared GetErrorMode.
        ''' </summary>
        Friend ReadOnly Property OnError As ErrorMode?
        Friend ReadOnly Property Patterns As New List(Of Regex)
        ''' <summary>
        ''' The set uses the default comparer, so matching is case-sensitive, unlike NullValues.
        ''' Values are stored without trimming.
        ''' </summary>
        Friend ReadOnly Property Values As New HashSet(Of String)
        ''' <summary>
        ''' This property is not assigned here and starts as Nothing.
        ''' </summary>
        Friend Property Rogue As HashSet(Of String)
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Me._OnError = Translation.OnErrorNode.GetErrorMode(e)
            ' Patterns are compiled untrimmed, so surrounding spaces must match literally. Blank
            ' patterns are skipped.
            For Each p As String In e.<pattern>.Select(Function(x) x.Value)
                If (Not String.IsNullOrWhiteSpace(p)) Then Me.Patterns.Add(ToRegex(p))
            Next
            For Each v As String In e.<value>.Select(Function(x) x.Value)
                If (Not String.IsNullOrWhiteSpace(v)) Then Me.Values.Add(v)
            Next
        End Sub
        Private Shared Function ToRegex(p As String) As Regex
            ' Only * and ? are converted, to .* and . respectively. All other characters are
            ' escaped, so a '.' matches only itself. Anchors force a whole-value, case-sensitive
            ' match, for example "AB*" becomes "^AB.*$" and matches "ABC" but not "xABC".
            Return New Regex("^" & Regex.Escape(p).Replace("\*", ".*").Replace("\?", ".") & "$")
        End Function
    End Class

    'Given PEP schemas are static as of right now Get the schema versions.
    ''' <summary>
    '''     Returns a collection of versions associated with the translation file if they are present in it.
    ''' </summary>
    ''' <returns>The IEnumerable of version strings found in the translation file.</returns>
    Friend Iterator Function GetVersions() As IEnumerable(Of String)
        ' As an iterator, this calls GetMetadata only on first enumeration, so a missing versions
        ' element throws at that point rather than at the call. Each version's text is trimmed.
        For Each e In Me.GetMetadata().<version>
            Yield e.Value.Trim()
        Next
    End Function

    'Valid error-handling modes.
    Friend Enum ErrorMode
        ''' <summary>
        ''' Fail is the first member, so it is the value of an uninitialised ErrorMode. OnError
        ''' properties use a nullable type so that "not set" stays distinct from it.
        ''' </summary>
        Fail
        Warn
        Ignore
    End Enum

End Class
