' Sealed exception that passes a message and argument array, optionally with an inner exception,
' to CoreException.
Imports Jade.Core

Friend NotInheritable Class TranslationException
    Inherits CoreException

    ''' <summary>
    ''' Protected in a sealed class, so callers must supply a message.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Sub New(ByVal msg As String, ParamArray args As Object())
        MyBase.New(msg, args)
    End Sub

    Public Sub New(ByVal innerEx As Exception, ByVal msg As String, ParamArray args As Object())
        MyBase.New(innerEx, msg, args)
    End Sub

End Class
