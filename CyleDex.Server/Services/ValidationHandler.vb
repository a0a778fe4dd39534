' Checks the imported JSON against the translation's validation rules. Each rule selects tokens by
' path and collects their distinct text. A value passes if it appears in the rule's Values or
' matches one of its Patterns, and every value that does not is kept in the rule's Rogue set.
' Depending on the rule's error mode, a failure either logs a warning or logs an error and throws
' ImportException, which stops the remaining checks. Each message lists the rule's path and the
' rejected values.
Imports System.Linq
Imports Jade.Services.Tasks

Namespace Services

    Friend NotInheritable Class ValidationHandler : Inherits ImportHandler

        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        Friend Sub Process()
            ' With no rules, nothing is logged and the action text is left unchanged.
            If Translation.Validations.Count = 0 Then Return

            AddInfo("Validating paths ...")
            SetAction("Validating paths ...")

            For Each v In Translation.Validations
                Process(v)
            Next

        End Sub

        Private Sub Process(item As Translation.Validation)

            SetAction("Validating {0}", item.Path)

            ' A missing path always fails, whatever OnError says, because Fail throws.
            If Not item.HasPath Then Fail(item, "Validation path is required.")

            Dim tokens = SelectTokens(Root, item.Path)
            ' Count() enumerates the query. A missing path that is not required is skipped without
            ' a message.
            If tokens Is Nothing OrElse tokens.Count = 0 Then
                If item.Required Then
                    OnError(item, "Validation path not found.")
                End If
                Return
            End If

            ' Duplicates are removed, so tokens "A", "B", "A" are checked as two values and each
            ' rejected value is reported once.
            Dim raw As New HashSet(Of String)
            For Each token In tokens
                raw.Add(CStr(token))
            Next

            ' Rogue is replaced on every run; AddInfo reads it to list the values.
            item.Rogue = New HashSet(Of String)

            For Each val In raw
                If Not item.Values.Contains(val) Then
                    Dim isMatch As Boolean = False
                    ' The scan stops at the first matching pattern.
                    For Each pat In item.Patterns
                        If pat.IsMatch(val) Then
                            isMatch = True
                            Exit For
                        End If
                    Next
                    If Not isMatch Then
                        item.Rogue.Add(val)
                    End If
                End If
            Next

            If item.Rogue.Count > 0 Then
                OnError(item, "Found unexpected values:")
            End If

        End Sub

        Private Sub OnError(item As Translation.Validation, fmt As String, ParamArray args() As Object)
            ' An unset mode is treated as Fail.
            Select Case If(item.OnError, Translation.ErrorMode.Fail)

                Case Translation.ErrorMode.Fail
                    Fail(item, fmt, args)

                Case Translation.ErrorMode.Warn
                    Warn(item, fmt, args)

            End Select
        End Sub

        Private Sub Fail(item As Translation.Validation, fmt As String, ParamArray args() As Object)
            AddInfo(item, TaskMessageLevel.Error, "Error: {0}", String.Format(fmt, args))
            ' The exception ends the whole Process loop, so later rules are not checked.
            Throw New ImportException()
        End Sub

        Private Sub Warn(item As Translation.Validation, fmt As String, ParamArray args() As Object)
            AddInfo(item, TaskMessageLevel.Warning, "Warning: {0}", String.Format(fmt, args))
        End Sub

        ''' <summary>
        ''' The path and each rejected value are added as warning sub-lines, even when the message
        ''' itself is at Error level.
        ''' </summary>
        Private Overloads Sub AddInfo(item As Translation.Validation, level As TaskMessageLevel, fmt As String, ParamArray args() As Object)
            Dim msg As New TaskMessageDTO(level, fmt, args)
            If item.HasPath Then
                msg.AddWarn("Path: {0}", item.Path)
            End If
            ' If Rogue is Nothing, ?.Count > 0 gives Nothing, which If treats as False.
            If item.Rogue?.Count > 0 Then
                For Each val In item.Rogue
                    msg.AddWarn("Value: '{0}'", val)
                Next
            End If
            AddMessage(msg)
        End Sub

    End Class

End Namespace
