' Base class for handlers that work on the JSON document of an import task. The task owns the
' arguments, data layer, entity, parsed root and translation rules, and the handler only reads
' them through its properties. Paths are resolved by first expanding the task's aliases and then
' running them against Json.NET, with two special forms handled by SelectToken. Messages, progress
' steps and the current action text are all forwarded to the same task, so a subclass reports
' through the task rather than keeping state of its own.
Imports System.Collections.Generic
Imports Jade.Logging
Imports Jade.Services.Tasks
Imports Newtonsoft.Json.Linq
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Rules
Imports ProspectDirector.Core.Extensions

Namespace Services

    Friend MustInherit Class ImportHandler

#Region " Base "

        Protected ReadOnly Task As ImportTask
        ''' <summary>
        ''' Me.GetType() returns the runtime subclass, so log entries carry the concrete handler's
        ''' type.
        ''' </summary>
        Protected ReadOnly Log As ILog = LogManager.GetLogger(Me.GetType())

        Protected Sub New(task As ImportTask)
            Me.Task = task
        End Sub

#End Region ' Base

#Region " Properties "

        Protected ReadOnly Property Args As EntityContextArgs
            Get
                Return Task.Args
            End Get
        End Property

        Protected ReadOnly Property DAL As ExtensionDAL
            Get
                Return Task.DAL
            End Get
        End Property

        Protected ReadOnly Property Entity As EntityBase
            Get
                Return Task.Entity
            End Get
        End Property

        Protected ReadOnly Property Root As JObject
            Get
                Return Task.Root
            End Get
        End Property

        Protected ReadOnly Property Translation As Translation
            Get
                Return Task.Translation
            End Get
        End Property

#End Region ' Properties

#Region " Helpers "

        ''' <summary>
        ''' A token counts as null if it is a JSON null, if its text is blank, or if its trimmed
        ''' text is listed in the member's NullValues; for example, " N/A " is null when NullValues
        ''' contains "N/A".
        ''' </summary>
        Protected Function HasNullValue(tm As Translation.Member, token As JToken) As Boolean
            If token.Type = JTokenType.Null Then Return True
            Dim text As String = CStr(token)
            If String.IsNullOrWhiteSpace(text) Then Return True
            If (tm.NullValues.Contains(text.Trim)) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Enum values are stored as Integer, which is why IsValidType casts token.Type with CInt;
        ''' only scalar kinds are listed, so objects, arrays and properties are rejected.
        ''' </summary>
        Private Shared ReadOnly ValidTypes As HashSet(Of Integer) = New HashSet(Of Integer) From {
            JTokenType.Null,
            JTokenType.Date,
            JTokenType.Float,
            JTokenType.Integer,
            JTokenType.String,
            JTokenType.Boolean
        }

        Protected Function IsValidType(token As JToken) As Boolean
            Return ValidTypes.Contains(CInt(token.Type))
        End Function

        ''' <summary>
        ''' "@" returns the parent itself, and "^." climbs to an enclosing object. For example,
        ''' given the value 1 of "a" in {"a":1,"b":2}, path "^.b" steps up to the JProperty, then to
        ''' the JObject, and selects 2. The loop always climbs at least one level, and it returns
        ''' Nothing if no object ancestor exists.
        ''' </summary>
        Protected Function SelectToken(parent As JToken, path As String) As JToken
            Dim expanded = Task.ExpandAliases(path)
            If Log.IsDebugEnabled Then
                Log.DebugFormat("SelectToken: parent = [{0}]", parent.Path)
                Log.DebugFormat("SelectToken: path = [{0}]", path)
                If Not String.Equals(path, expanded) Then
                    Log.DebugFormat("SelectToken: expanded = [{0}]", expanded)
                End If
            End If
            If String.Equals(expanded, "@") Then
                Return parent
            End If
            If expanded.StartsWith("^.") Then
                expanded = expanded.Substring(2)
                ' Capture parent object instead of property ...
                Do
                    parent = parent.Parent
                    If parent Is Nothing Then Return Nothing
                Loop While parent.Type <> JTokenType.Object
            End If
            Return parent.SelectToken(expanded)
        End Function

        ''' <summary>
        ''' Uses the same alias expansion and logging as SelectToken, but "@" and "^." get no
        ''' special handling here.
        ''' </summary>
        Protected Function SelectTokens(parent As JToken, path As String) As IEnumerable(Of JToken)
            Dim expanded = Task.ExpandAliases(path)
            If Log.IsDebugEnabled Then
                Log.DebugFormat("SelectTokens: parent = [{0}]", parent.Path)
                Log.DebugFormat("SelectTokens: path = [{0}]", path)
                If Not String.Equals(path, expanded) Then
                    Log.DebugFormat("SelectTokens: expanded = [{0}]", expanded)
                End If
            End If
            Return parent.SelectTokens(expanded)
        End Function

#Region " Messages "

        Protected Sub AddInfo(msg$, ParamArray args() As Object)
            Task.AddInfo(msg, args)
        End Sub

        Protected Sub AddMessage(msg As Jade.Services.Tasks.TaskMessageDTO)
            Task.AddMessage(msg)
        End Sub

#End Region ' Messages "

        Protected Sub NextStep()
            ' Advances the task's progress by exactly one step.
            Task.NextStep(1)
        End Sub

        Protected Sub SetAction(msg$, ParamArray args() As Object)
            Task.SetAction(msg, args)
        End Sub

#End Region ' Helpers

    End Class

End Namespace
