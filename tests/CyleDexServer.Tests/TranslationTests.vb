Imports System.Xml.Schema
Imports Xunit

''' <summary>
''' Parses translation XML directly, with no host, covering defaults, case handling, trimming and
''' schema checks.
''' </summary>
Public Class TranslationTests

    ''' <summary>
    ''' Wraps the root in a document, with a file name for messages.
    ''' </summary>
    Private Shared Function Load(root As XElement) As Translation
        Return New Translation(New XDocument(root), "test.xml")
    End Function

    <Fact>
    Public Sub ReadsVersionsAndVersionPath()
        ' A blank path falls back to CyleDex_Version, and versions are trimmed.
        Dim plain = Load(<translation><versions path=" "><version> 1.0 </version><version>2.0</version></versions></translation>)
        Assert.Equal("CyleDex_Version", plain.GetVersionPath())
        Assert.Equal({"1.0", "2.0"}, plain.GetVersions())
        Assert.Equal("Meta.V", Load(<translation><versions path="Meta.V"/></translation>).GetVersionPath())
        ' ToList forces enumeration, which throws when the versions element is absent.
        Assert.Throws(Of InvalidOperationException)(Function() Load(<translation/>).GetVersions().ToList())
    End Sub

    <Fact>
    Public Sub PopulatesEveryElementKind()
        ' Values may be attributes or child elements. Mode and flag text is read regardless of
        ' case ('Warn', 'FALSE'), and group id 'g' finds group 'G'.
        Dim t = Load(
            <translation>
                <aliases><alias name="a" path="X" relative="false"/><alias name="b"><value> v </value></alias></aliases>
                <validate on-error="Warn"><path> Kinds[*] </path><pattern>a?c*</pattern><value>x</value><value> </value></validate>
                <extension id="ext" on-error="ignore">
                    <base path="Items" skip="1" take="2" required="FALSE"/>
                    <map><member path="M" optional="true"><nulls> N/A, ,null </nulls></member><column id="c1" ent-type="project"/><column id="c2"/></map>
                </extension>
                <entities>
                    <extensions id="G"><extension id="e1"/><references><extension id="r1"/></references></extensions>
                    <entity type="project"><base path="P"/><id path="Ref"/><alias name="n" value="1"/><extensions id="g"><base path="B"/></extensions>
                        <entity type="task"><extensions id="G"/></entity>
                    </entity>
                </entities>
                <context><map><member path="Total"/><var id="v1" on-error="fail"/></map></context>
            </translation>)
        ' Populate does the parsing; construction alone reads nothing beyond the version data.
        t.Populate()

        Assert.Equal({"a", "b"}, t.Aliases.Select(Function(a) a.Name))
        Assert.False(t.Aliases(0).Relative)
        Assert.Equal("v", t.Aliases(1).Value)
        Dim v = t.Validations.Single()
        Assert.Equal("Kinds[*]", v.Path)
        Assert.Equal(Translation.ErrorMode.Warn, v.OnError)
        ' '?' and '*' are wildcards and the match covers the whole string, so 'abcc' matches
        ' 'a?c*' but 'xabc' does not.
        Assert.True(v.Patterns.Single().IsMatch("abcc"))
        Assert.False(v.Patterns.Single().IsMatch("xabc"))
        ' A blank value is dropped.
        Assert.Equal({"x"}, v.Values)
        Dim ext = t.Extensions.Single()
        Assert.Equal(Translation.ErrorMode.Ignore, ext.OnError)
        Assert.Equal({1, 2}, {ext.Base.Skip, ext.Base.Take})
        Assert.False(ext.Base.Required)
        Assert.Equal({"c1", "c2"}, ext.Columns.Select(Function(c) c.ID))
        Assert.Equal("project", ext.Columns(0).EntityType)
        ' Both columns come from one map, and each carries that map's member.
        Assert.True(ext.Columns(1).Member.Optional)
        ' ' N/A, ,null ' is split on commas and trimmed, and the empty entry is dropped.
        Assert.Equal({"N/A", "null"}, ext.Columns(1).Member.NullValues)
        Dim project = t.Entities.Single()
        Assert.Equal("Ref", project.ID.Path)
        ' A name with no nulls list gives Nothing, not an empty list.
        Assert.Null(project.Name.NullValues)
        Assert.Equal("n", project.Aliases.Single().Name)
        Assert.Equal({"e1"}, project.Groups.Single().Group.Extensions.Select(Function(e) e.ID))
        Assert.Equal({"r1"}, project.Groups.Single().Group.References.Select(Function(e) e.ID))
        Assert.Equal("B", project.Groups.Single().Base.Path)
        ' Both entities point to the same group object, not to copies.
        Assert.Same(project.Groups(0).Group, project.Entities.Single().Groups.Single().Group)
        Assert.Equal(Translation.ErrorMode.Fail, t.Variables.Single().OnError)
        Assert.Equal("Total", t.Variables.Single().Member.Path)
    End Sub

    <Fact>
    Public Sub RefusesUnknownErrorMode()
        Dim t = Load(<translation><extension id="x" on-error="sometimes"/></translation>)
        ' The unknown mode is only read during Populate, so that is where the exception comes
        ' from.
        Assert.Throws(Of ArgumentException)(Sub() t.Populate())
    End Sub

    <Fact>
    Public Sub SchemaReportsErrorsWithTheirLine()
        Dim errors As New List(Of String)
        Dim handler As ValidationEventHandler = Sub(s, e) errors.Add($"Line {e.Exception.LineNumber}, {e.Message}")

        ' The full Portfolio translation must pass the schema with no reports.
        Call New Translation(New XDocument(ImportTaskTests.Portfolio), "portfolio.xml").Validate(handler)
        Assert.Empty(errors)

        Dim doc = XDocument.Parse("<translation>" & vbLf & "<versions/>" & vbLf & "<extension on-error='maybe'><base skip='x'/></extension>" & vbLf & "</translation>", LoadOptions.SetLineInfo)
        Call New Translation(doc, "bad.xml").Validate(handler)
        Assert.Equal(3, errors.Count)
        Assert.All(errors, Sub(e) Assert.StartsWith("Line 3,", e))
    End Sub

End Class
