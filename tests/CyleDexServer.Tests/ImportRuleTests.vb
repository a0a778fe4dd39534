Imports HostStandIn
Imports Jade.Server.Services.Tasks
Imports CyleDex.Server.Services
Imports ProspectDirector.Core.Rules
Imports CyleDex.Services
Imports Xunit

''' <summary>
''' The branches the project import rests on: translation selection, aliases, validations,
''' column conversions, child types and rules.
''' </summary>
Public Class ImportRuleTests

    ''' <summary>
    ''' Each test gets a fresh host: TestHost.Start makes a new work folder, copies the host data
    ''' file into it and starts the host on that copy, so rows added by one test never reach
    ''' another.
    ''' </summary>
    Public Sub New()
        TestHost.Start()
    End Sub

    ''' <summary>
    ''' Builds a version-1.0 translation with one extension, portfolio_info, based at the JSON
    ''' member Info and holding the maps passed in; Info() with no maps gives an extension that has
    ''' only its base.
    ''' </summary>
    Private Shared Function Info(ParamArray maps As XElement()) As XElement
        Return <translation><versions><version>1.0</version></versions><extension id="portfolio_info"><base path="Info"/><%= maps %></extension></translation>
    End Function

    <Fact>
    Public Sub SelectsTranslationByVersionAndRequires()
        ' The first translation reads its version from Meta.V and requires Tool to equal Other;
        ' the second reads the default version member and pads its version with spaces.
        Dim other = <translation><versions path="Meta.V"><version>1.0</version><requires path="Tool" value="Other"/></versions></translation>
        Dim plain = <translation><versions><version> 1.0 </version><requires path="Tool"/></versions></translation>
        ' The two are stored as Translation1.xml and Translation2.xml, numbered by argument order.
        PlaceTranslations(other, plain)

        ' ImportTask.Run is called directly here, because RunImport would replace both stored
        ' translations with one. The JSON gives version 1.0 both ways, but Tool is Planner, so
        ' only Translation2 qualifies; its padded ' 1.0 ' matches the JSON's ' 1.0 '.
        Dim request As New ImportRequest With {.EntityID = 1, .FileName = "p.json", .FilePath = Upload("p.json", "{'CyleDex_Version': ' 1.0 ', 'Meta': {'V': '1.0'}, 'Tool': 'Planner'}")}
        Dim status = ServiceTask.GetStatus(ImportTask.Run(PluginID, request).TaskID)
        Assert.True(status.Complete, Messages(status))
        Assert.Contains("Using Translation2.xml ...", Messages(status))

        ' RunImport leaves only the plain translation, and version 2.0 matches none of its
        ' versions.
        status = RunImport(plain, "{'CyleDex_Version': '2.0', 'Tool': 'Planner'}")
        Assert.True(status.Failed)
        Assert.Contains("No matching translation files found.", Messages(status))
        ' With the other translation alone, Meta.V matches, but the requires check fails on Tool =
        ' Planner.
        status = RunImport(other, "{'Meta': {'V': '1.0'}, 'Tool': 'Planner'}")
        Assert.Contains("No matching translation files found.", Messages(status))
    End Sub

    <Fact>
    Public Sub ReportsUndefinedAndCircularAliases()
        ' No aliases are declared, so ${missing} cannot resolve, and the message carries both the
        ' reference text and the bare name.
        Dim status = RunImport(Info(<map><member path="${missing}"/><column id="code"/></map>), "{'CyleDex_Version': '1.0', 'Info': {}}")
        Assert.True(status.Failed)
        Assert.Contains("Undefined alias reference. | Text: ${missing} | Name: missing", Messages(status))

        Dim circular = Info(<map><member path="${a}"/><column id="code"/></map>)
        ' AddFirst puts the aliases block first inside the translation; a points at b and b back
        ' at a, and the reported path traces the loop.
        circular.AddFirst(<aliases><alias name="a" value="${b}"/><alias name="b" value="${a}"/></aliases>)
        status = RunImport(circular, "{'CyleDex_Version': '1.0', 'Info': {}}")
        Assert.True(status.Failed)
        Assert.Contains("Circular alias reference. | Text: ${a} | Name: a | Path: a -> b -> a", Messages(status))
    End Sub

    <Fact>
    Public Sub ValidationFailsOrWarnsOnRogueValues()
        ' Kinds repeats 'c' so the test can check that a rogue value is reported only once.
        Dim json = "{'CyleDex_Version': '1.0', 'Kinds': ['a', 'b1', 'c', 'c']}"
        ' A value passes if it equals a listed value or matches a pattern. Here a equals 'a', b1
        ' matches 'b?' (one character after b), and c matches neither.
        Dim status = RunImport(<translation><versions><version>1.0</version></versions><validate path="Kinds[*]"><value>a</value><pattern>b?</pattern></validate></translation>, json)
        Assert.True(status.Failed)
        Assert.Contains("Error: Found unexpected values: | Path: Kinds[*] | Value: 'c'", Messages(status))

        ' With on-error="warn" the import completes anyway; only 'a' is allowed now, so b1 and c
        ' are both listed, in the order they first appear.
        status = RunImport(<translation><versions><version>1.0</version></versions><validate path="Kinds[*]" on-error="warn"><value>a</value></validate></translation>, json)
        Assert.True(status.Complete)
        Assert.Contains("Warning: Found unexpected values: | Path: Kinds[*] | Value: 'b1' | Value: 'c'", Messages(status))

        ' Pattern characters other than * and ? match only themselves.
        status = RunImport(<translation><versions><version>1.0</version></versions><validate path="Kinds[*]" on-error="warn"><pattern>b.</pattern><pattern>[c</pattern></validate></translation>, json)
        ' Neither 'b.' nor '[c' matches any of the three distinct values, so all three are
        ' reported.
        Assert.Contains("Warning: Found unexpected values: | Path: Kinds[*] | Value: 'a' | Value: 'b1' | Value: 'c'", Messages(status))
    End Sub

    ''' <summary>
    ''' Each value goes through its column's conversion; a failed one only warns (on-error="warn")
    ''' and leaves the column as it was.
    ''' </summary>
    <Theory>
    <InlineData("active", "'y'", "True")>
    <InlineData("active", "'0'", "False")>
    <InlineData("active", "'maybe'", "Warning: Invalid boolean value: maybe")>
    <InlineData("budget", "'-1.5e3'", "-1500")>
    <InlineData("budget", "'abc'", "Warning: Invalid decimal value: abc")>
    <InlineData("headcount", "'1.0'", "Warning: Invalid integer value: 1.0")>
    <InlineData("headcount", "12345678901", "Warning: Invalid integer value: 12345678901")>
    <InlineData("population", "' 12345678901 '", "12345678901")>
    <InlineData("started", "'1700-01-01'", "Warning: Date must not be before")>
    <InlineData("started", "'someday'", "Warning: Invalid date value: someday")>
    <InlineData("status", "' open '", "1")>
    <InlineData("status", "'Pending'", "Warning: List item not found: Pending")>
    <InlineData("owner", "'nobody'", "Warning: User not found: nobody")>
    <InlineData("code", "' N/A '", "")>
    <InlineData("code", "{}", "Warning: JSON type not supported: Object")>
    <InlineData("notes", "'x'", "File columns are not supported.")>
    Public Sub ConvertsColumnValues(column As String, value As String, expected As String)
        ' The theory's value is put into the JSON unquoted, so 12345678901 arrives as a number and
        ' {} as an object. Doubled braces are literal braces in the interpolated string. The nulls
        ' list treats ' N/A ' as null.
        Dim status = RunImport(Info(<map><member path="Value" nulls="N/A,null"/><column id=<%= column %> on-error="warn"/></map>), $"{{'CyleDex_Version': '1.0', 'Info': {{'Value': {value}}}}}")

        ' Columns are found by their custom id in the first stored extension, which the import
        ' fills from portfolio_info.
        Dim col = HostStore.Data.Extensions(0).Columns.Single(Function(c) c.CustomId = column)
        ' SingleOrDefault allows a run that stored no row at all.
        Dim row = HostStore.Data.ExtensionRows.SingleOrDefault()
        ' An expected value that ends in a period or starts with "Warning:" is a message. In those
        ' cases the column must have no value, whether no row exists or the row lacks that column.
        If expected.EndsWith(".") OrElse expected.StartsWith("Warning:") Then
            Assert.Contains(expected, Messages(status))
            Assert.False(row IsNot Nothing AndAlso row.Values.ContainsKey(col.Id))
        Else
            Assert.True(status.Complete, Messages(status))
            ' Invariant culture keeps the text stable across machines. For example, '-1.5e3'
            ' becomes the number -1500. Population takes the 11-digit value that headcount refused
            ' as an integer.
            Assert.Equal(expected, Convert.ToString(row.Values(col.Id), Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub

    <Fact>
    Public Sub MissingMembersClearWhenOptionalAndFailWhenRequired()
        ' The existing row holds "old" in column 1 (code) and 3 in column 5 (headcount).
        HostStore.Data.ExtensionRows.Add(New ExtensionRow With {.ExtensionId = 1, .EntityId = 1, .RowId = 1, .Values = New Dictionary(Of Integer, Object) From {{1, "old"}, {5, 3}}})
        ' Both members are missing from Info. optional="true" clears code to Nothing, while
        ' required="false" leaves headcount at 3.
        Dim status = RunImport(Info(<map><member path="Code" optional="true"/><column id="code"/></map>, <map><member path="Count" required="false"/><column id="headcount"/></map>), "{'CyleDex_Version': '1.0', 'Info': {}}")
        Assert.True(status.Complete, Messages(status))
        Assert.Null(HostStore.Data.ExtensionRows(0).Values(1))
        Assert.Equal(3, HostStore.Data.ExtensionRows(0).Values(5))

        ' Without either attribute, a missing member fails the import. The error names the
        ' extension, the column id and the column name.
        status = RunImport(Info(<map><member path="Code"/><column id="code"/></map>), "{'CyleDex_Version': '1.0', 'Info': {}}")
        Assert.True(status.Failed)
        Assert.Contains("Error: Member path not found: Code | Extension ID: portfolio_info | Column ID: code | Column Name: Code", Messages(status))
    End Sub

    <Fact>
    Public Sub RefusesInvalidChildType()
        ' The translation asks for a task directly under entity 1, a portfolio.
        Dim status = RunImport(<translation><versions><version>1.0</version></versions><entities><entity type="task"/></entities></translation>, "{'CyleDex_Version': '1.0'}")
        Assert.True(status.Failed)
        Assert.Contains("Error: Task is not a valid child type for Portfolio. | Entity Type: task", Messages(status))
        ' The refused child adds no entity, so only the starting entity remains.
        Assert.Single(HostStore.Data.Entities)
    End Sub

    <Fact>
    Public Sub ChildOnItsParentsTokenGetsItsOwnReferences()
        ' Group p carries only a reference mapping. The task has no base of its own and shares
        ' Alpha's JSON object.
        Dim status = RunImport(
            <translation><versions><version>1.0</version></versions><entities>
                <extensions id="p"><references><extension id="project_info"><map><member path="Lead" optional="true"/><column id="lead"/></map></extension></references></extensions>
                <entity type="project"><base path="Projects"/><name path="Title"/><extensions id="p"/><entity type="task"/></entity>
            </entities></translation>, "{'CyleDex_Version': '1.0', 'Projects': [{'Title': 'Alpha'}]}")
        Assert.True(status.Complete, Messages(status))
        Dim alpha = HostStore.Data.Entities.Single(Function(e) e.Name = "Alpha")
        ' Exactly one extension row results, and it belongs to Alpha, not to the task or the
        ' portfolio.
        Assert.Equal(alpha.Id, HostStore.Data.ExtensionRows.Single().EntityId)
    End Sub

    <Fact>
    Public Sub BeforeRulesRewriteJsonOrStopTheImport()
        ' The rule set is added to the host store, and requests name it by its Guid.
        Dim rules As New RuleSet With {.Id = Guid.NewGuid()}
        HostStore.Data.RuleSets.Add(rules)
        ' A factory is used because RunImport rewrites the request's entity, file name and file
        ' path; each run gets a fresh request.
        Dim request = Function() New ImportRequest With {.BeforeScriptID = rules.Id}
        ' Setting cyledex-json replaces the uploaded JSON before mapping, so code gets 'rewritten'
        ' instead of 'given'.
        rules.Steps.Add(New RuleStep With {.Set = New Dictionary(Of String, Object) From {{"cyledex-json", "{'CyleDex_Version': '1.0', 'Info': {'Code': 'rewritten'}}"}}})
        Dim status = RunImport(Info(<map><member path="Code"/><column id="code"/></map>), "{'CyleDex_Version': '1.0', 'Info': {'Code': 'given'}}", request())
        Assert.True(status.Complete, Messages(status))
        Assert.Equal("rewritten", HostStore.Data.ExtensionRows.Single().Values(1))

        ' Steps accumulate, so this run executes the rewrite step and then a prompt whose rollback
        ' stops the import.
        rules.Steps.Add(New RuleStep With {.Prompt = "Really?", .Rollback = True})
        status = RunImport(Info(), "{'CyleDex_Version': '1.0'}", request())
        Assert.Contains("Unable to import because a rules prompt forced a rollback.", Messages(status))

        ' This run has all three steps. The rule error appears in the messages, followed by the
        ' generic failure line, and also in the response tag.
        rules.Steps.Add(New RuleStep With {.Error = "Budget is closed."})
        status = RunImport(Info(), "{'CyleDex_Version': '1.0'}", request())
        Assert.True(status.Failed)
        Assert.Contains("Budget is closed." & Environment.NewLine & "Failed to import due to errors in rules.", Messages(status))
        Assert.Contains("Budget is closed.", status.Tags("response"))
    End Sub

End Class
