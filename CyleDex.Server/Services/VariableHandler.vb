' Reads one scalar value from the imported JSON into the task's context for each translation
' variable, keyed by the variable's ID. Member paths resolve from the root. Missing, null or
' unsupported values are skipped or reported according to each variable's error mode. JSON types
' map to Boolean, DateTime, Decimal, Integer or Long, and String.
Imports Jade.Data
Imports Jade.Services.Tasks
Imports Newtonsoft.Json.Linq
Imports ProspectDirector.Core
Imports CyleDex.Server.Translation

Namespace Services

  Friend NotInheritable Class VariableHandler
    Inherits ImportHandler


    Friend Sub New(task As ImportTask)
      MyBase.New(task)
    End Sub

    Friend Sub Import()
      If Not Me.Translation.Variables.Any() Then Exit Sub
      AddInfo("Importing variables ...")
      SetAction("Importing variables ...")
      For Each item In Me.Translation.Variables
        Import(item)
      Next
    End Sub

    Private Sub Import(item As Variable)

      ' A variable without a member path fails whatever its error mode.
      If Not item.Member.HasPath Then Fail(item, "Member path is required.")

      ' Member paths always resolve from the root; variables have no relative option here.
      Dim baseToken = SelectToken(Root, item.Member.Path)
      If baseToken Is Nothing Then
        ' A missing optional member sets its context entry to Nothing, while a JSON null leaves
        ' any existing entry untouched.
        If item.Member.Optional Then
          Args.Context(item.ID) = Nothing
        ElseIf item.Member.Required Then
          ' A missing member is reported only when it is required and not optional; with neither
          ' flag it is skipped silently.
          OnError(item, "Member path not found.")
        End If
        Exit Sub
      End If

      ' Types that IsValidType rejects are reported through the error mode and then skipped.
      If Not IsValidType(baseToken) Then
        OnError(item, "JSON type not supported: {0}", baseToken.Type)
        Exit Sub
      End If

      ' Values that HasNullValue flags for this member are skipped the same way a JSON null is.
      If baseToken.Type <> JTokenType.Null AndAlso HasNullValue(item.Member, baseToken) Then Exit Sub

      Select Case baseToken.Type
        Case JTokenType.Null, JTokenType.Undefined
          Exit Sub
        Case JTokenType.Boolean
          Args.Context(item.ID) = CType(baseToken, Boolean)
        Case JTokenType.Date
          Args.Context(item.ID) = CType(baseToken, DateTime)
        Case JTokenType.Float
          ' Floats are stored as Decimal and integers as 32-bit Integer, or as Long beyond its range.
          Args.Context(item.ID) = CType(baseToken, Decimal)
        Case JTokenType.Integer
          Dim value = CType(baseToken, Long)
          ' Example: 42 is stored as Integer 42, while 3000000000 is greater than Integer.MaxValue
          ' and stays a Long.
          Args.Context(item.ID) = If(value < Integer.MinValue OrElse value > Integer.MaxValue, CObj(value), CInt(value))
        Case JTokenType.String
          Args.Context(item.ID) = CType(baseToken, String)
      End Select

    End Sub

    ''' <summary>
    ''' A variable without an error mode defaults to Fail, which throws; Warn logs and continues.
    ''' </summary>
    Private Sub OnError(item As Variable, fmt As String, ParamArray args() As Object)
      Select Case item.OnError.GetValueOrDefault(ErrorMode.Fail)
        Case ErrorMode.Fail : Fail(item, fmt, args)
        Case ErrorMode.Warn : Warn(item, fmt, args)
      End Select
    End Sub

    Private Sub Fail(item As Variable, fmt As String, ParamArray args() As Object)
      AddInfo(item, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
      Throw New ImportException()
    End Sub

    Private Sub Warn(item As Variable, fmt As String, ParamArray args() As Object)
      AddInfo(item, TaskMessageLevel.Warning, "Warning: {0}", String.Format(fmt, args))
    End Sub

    ''' <summary>
    ''' Messages carry the variable ID and, when set, its member path.
    ''' </summary>
    Private Overloads Sub AddInfo(item As Variable, level As TaskMessageLevel, fmt As String, ParamArray args() As Object)
      Dim msg As New TaskMessageDTO(level, fmt, args)
      msg.AddInfo("Variable: {0}", item.ID)
      If item.Member.HasPath Then
        msg.AddInfo("Path: {0}", item.Member.Path)
      End If
      AddMessage(msg)
    End Sub

  End Class

End Namespace
