' Validates translation XML against a Translation.xsd schema read from a resource through
' ResourceLoader. Callers either pass a file path, which uses a logging handler for errors and
' warnings, or pass a loaded XDocument with their own handler. The schema set is rebuilt on every
' call.
Imports Jade.Core.Internals
Imports Jade.Logging

Imports System.Xml.Schema

Friend NotInheritable Class SchemaValidator

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(SchemaValidator))

    ''' <summary>
    ''' The private constructor blocks instances, since every member is shared.
    ''' </summary>
    Private Sub New()

    End Sub

    Friend Shared Sub ValidateTranslation(file As String)
        ' SetLineInfo records line positions while loading, so the LineNumber values logged by
        ' DefaultHandler refer to lines in the file.
        ValidateTranslation(XDocument.Load(file, LoadOptions.SetLineInfo), AddressOf DefaultHandler)
    End Sub

    Friend Shared Sub ValidateTranslation(doc As XDocument, handler As ValidationEventHandler)

        Dim schemas As XmlSchemaSet = GetSchemas("Translation.xsd")

        doc.Validate(schemas, handler)

    End Sub

    Private Shared Function GetSchemas(xsd As String) As XmlSchemaSet

        Dim schemas As New XmlSchemaSet()

        Using stream = ResourceLoader.GetStream(GetType(SchemaValidator), xsd)
            schemas.Add(XmlSchema.Read(stream, Nothing))
        End Using

        Return schemas

    End Function

    Private Shared Sub DefaultHandler(obj As Object, e As ValidationEventArgs)

        If e.Severity = XmlSeverityType.Error Then
            Log.ErrorFormat("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
        ElseIf e.Severity = XmlSeverityType.Warning Then
            Log.WarnFormat("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
        End If

    End Sub

End Class
