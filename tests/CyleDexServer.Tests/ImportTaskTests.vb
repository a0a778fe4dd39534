Imports System.IO
Imports HostStandIn
Imports Newtonsoft.Json.Linq
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Plugins
Imports CyleDex.Services
Imports Xunit

''' <summary>
''' Runs one full import of the Portfolio translation into entity 1. It checks extension values,
''' milestone rows, child entities, references, stored files, rules output and context variables.
''' </summary>
Public Class ImportTaskTests

    ''' <summary>
    ''' The test never adds rule sets, so these ids must resolve in the host data file; the messages
    ''' show that both rule sets ran.
    ''' </summary>
    Private Shared ReadOnly BeforeRules As Guid = New Guid("b0e1c2d3-0000-4000-8000-000000000001")
    Private Shared ReadOnly AfterRules As Guid = New Guid("b0e1c2d3-0000-4000-8000-000000000002")

    ''' <summary>
    ''' The alias kind reads the member name from Meta.Kinds ('Kind'), so validation checks each
    ''' project's Kind: 'project', 'sub-project' (matches sub-*) and 'project'. Because take="2"
    ''' applies, only Alpha and Beta are imported.
    ''' </summary>
    Friend Shared ReadOnly Portfolio As XElement =
        <translation>
            <versions path="Meta.Version">
                <version>2.0</version>
                <requires path="Meta.Tool" value="Planner"/>
            </versions>
            <aliases>
                <alias name="info" value="Info"/>
                <alias name="kind" path="Meta.Kinds"/>
            </aliases>
            <validate path="Projects[*].${kind}"><value>project</value><pattern>sub-*</pattern></validate>
            <extension id="portfolio_info">
                <base path="${info}"/>
                <map><member path="Code"/><column id="code"/></map>
                <map><member path="Active"/><column id="active"/></map>
                <map><member path="Budget"/><column id="budget"/></map>
                <map><member path="Started"/><column id="started"/></map>
                <map><member path="Headcount"/><column id="headcount"/></map>
                <map><member path="Population"/><column id="population"/></map>
                <map><member path="Status"/><column id="status"/></map>
                <map><member path="Owner"/><column id="owner"/></map>
                <map><member path="Sponsor"/><column id="sponsor" ent-type="portfolio"/></map>
            </extension>
            <extension id="milestones">
                <base path="Milestones"/>
                <map><member path="Title"/><column id="title"/></map>
                <map><member path="Due" nulls="TBD"/><column id="due"/></map>
            </extension>
            <entities>
                <extensions id="project">
                    <extension id="project_info"><map><member path="Code"/><column id="code"/></map></extension>
                    <references>
                        <extension id="project_info"><map><member path="Lead" optional="true"/><column id="lead"/></map></extension>
                    </references>
                </extensions>
                <entity type="project">
                    <base path="Projects" take="2"/>
                    <id path="Ref"/>
                    <name path="Title"/>
                    <description path="About" optional="true"/>
                    <extensions id="project"><base path="@"/></extensions>
                    <entity type="task"><base path="Tasks"/><name path="Name"/></entity>
                </entity>
            </entities>
            <context><map><member path="Total"/><var id="project-count"/></map><map><member path="Info.Population"/><var id="population"/></map></context>
        </translation>

    ''' <summary>
    ''' Population exceeds the 32-bit range, and the second milestone's Due is 'TBD', a null value.
    ''' Prospect_Snapshot becomes a separate document.
    ''' </summary>
    Private Const PortfolioJson As String = "{
        'Meta': {'Version': '2.0', 'Tool': 'Planner', 'Kinds': 'Kind'},
        'Info': {'Code': ' P-7 ', 'Active': 'Yes', 'Budget': '1,234.50', 'Started': '2024-03-01', 'Headcount': '12',
                 'Population': 9000000000, 'Status': 'closed', 'Owner': 'jsmith', 'Sponsor': 'Demo Portfolio'},
        'Milestones': [{'Title': 'Kickoff', 'Due': '2024-04-01'}, {'Title': 'Launch', 'Due': 'TBD'}],
        'Projects': [
            {'Kind': 'project', 'Ref': 'A', 'Title': 'Alpha', 'About': 'First', 'Code': 'A-1', 'Lead': 'b', 'Tasks': [{'Name': 'Design'}]},
            {'Kind': 'sub-project', 'Ref': 'B', 'Title': 'Beta', 'Code': 'B-1', 'Lead': 'A', 'Tasks': []},
            {'Kind': 'project', 'Ref': 'C', 'Title': 'Gamma'}],
        'Total': 2,
        'Prospect_Snapshot': {'Data': {'Metadata': {'Name': 'Plan.json'}}}}"

    Public Sub New()
        TestHost.Start()
    End Sub

    ''' <summary>
    ''' Returns the values of the single row for this extension and entity; Single throws if no row
    ''' or several rows exist.
    ''' </summary>
    Private Shared Function Row(extensionID As Integer, entityID As Integer) As Dictionary(Of Integer, Object)
        Return HostStore.Data.ExtensionRows.Single(Function(r) r.ExtensionId = extensionID AndAlso r.EntityId = entityID).Values
    End Function

    Private Shared Function Named(name As String) As EntityBase
        Return HostStore.Data.Entities.Single(Function(e) e.Name = name)
    End Function

    <Fact>
    Public Sub ImportsProjectIntoEntity()
        ' Three milestone rows exist: two are reused by position, the third is deleted.
        For Each rowID In {41, 42, 43}
            ' Extension 2 is milestones, and these rows belong to entity 1.
            HostStore.Data.ExtensionRows.Add(New ExtensionRow With {.ExtensionId = 2, .EntityId = 1, .RowId = rowID})
        Next
        Dim request As New ImportRequest With {.FolderID = "docs", .DocumentTypeID = "general", .BeforeScriptID = BeforeRules, .AfterScriptID = AfterRules}

        ' The request keeps its folder, document type and rule ids; RunImport fills in the file
        ' and entity.
        Dim status = RunImport(Portfolio, PortfolioJson, request)

        Assert.True(status.Complete, Messages(status))
        Assert.False(status.Failed)
        Dim info = Row(1, 1)
        ' ' P-7 ' is trimmed, 'Yes' becomes True, and '1,234.50' parses with its group separator
        ' to 1234.5.
        Assert.Equal("P-7", info(1))
        Assert.Equal(True, info(2))
        Assert.Equal(1234.5D, CDec(info(3)))
        Assert.Equal(New DateTime(2024, 3, 1), info(4))
        Assert.Equal(12, info(5))
        ' Population is kept as a Long. Status 'closed' becomes 2, and owner 'jsmith' becomes 2.
        Assert.Equal(9000000000L, info(6))
        Assert.Equal(2, info(7))
        Assert.Equal(2, info(8))
        ' The sponsor 'Demo Portfolio' with ent-type portfolio resolves to entity 1.
        Assert.Equal(1, info(9))
        Dim milestones = HostStore.Data.ExtensionRows.Where(Function(r) r.ExtensionId = 2).ToList()
        ' Rows 41 and 42 take Kickoff and Launch in order, and row 43 is removed.
        Assert.Equal({41, 42}, milestones.Select(Function(r) r.RowId))
        Assert.Equal("Kickoff", milestones(0).Values(11))
        ' 'TBD' is in the Due member's nulls list, so the second milestone's due column is
        ' Nothing.
        Assert.Null(milestones(1).Values(12))

        Dim alpha = Named("Alpha"), beta = Named("Beta"), design = Named("Design")
        Assert.Equal(1, alpha.ParentId)
        Assert.Equal("First", alpha.Description)
        Assert.Equal(alpha.Id, design.ParentId)
        ' The four entities are the portfolio, Alpha, Beta and Design; Gamma falls outside
        ' take="2".
        Assert.Equal(4, HostStore.Data.Entities.Count)
        Assert.Equal("A-1", Row(3, alpha.Id)(21))
        ' Alpha's Lead 'b' finds Beta by its Ref 'B', and Beta's Lead 'A' finds Alpha, so
        ' references resolve across siblings regardless of case.
        Assert.Equal(beta.Id, Row(3, alpha.Id)(22))
        Assert.Equal(alpha.Id, Row(3, beta.Id)(22))
        ' The parent's entry is copied, then the creator's is added.
        Assert.Equal({"Read, Modify, Create, AddChildren", "Read, Modify, AddChildren"}, alpha.ACL.Entries.Select(Function(e) e.Allowed.ToString()))

        ' The uploaded JSON is kept as the entity's project file, unchanged text for unchanged
        ' text.
        Dim stored = EntityFile.Load(1, "project", PluginID)
        Assert.Equal("project.json", stored.FileName)
        Assert.Equal(PortfolioJson, File.ReadAllText(stored.RepositoryPath))
        Dim document = HostStore.Data.Documents.Single()
        ' The snapshot's Data object is stored as a document. With Metadata.Name 'Plan.json', the
        ' document is named Plan.cyledex.
        Assert.Equal("Plan.cyledex", document.Name)
        Assert.Equal("general", document.DocType.CustomId)
        Assert.Equal("{""Data"":{""Metadata"":{""Name"":""Plan.json""}}}", JToken.Parse(File.ReadAllText(document.RepositoryPath)).ToString(Newtonsoft.Json.Formatting.None))
        ' The project file's metadata links to the snapshot document by id.
        Assert.Equal(document.Id.ToString(), stored.GetMetadataXML().Root.@file)
        ' Nothing is left behind in the shared work folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(WorkDirectory, "Shared")))

        Assert.Contains("Before rules ran.", Messages(status))
        Dim response = JObject.Parse(status.Tags("response"))
        Assert.Equal("After rules ran.", response("ScriptAlerts")(0).Value(Of String)())
        ' project-count comes from Total (2) and population from Info.Population as a Long.
        ' imported-by is mapped nowhere in the translation, so its value comes from the rules.
        Assert.Equal(2, response("Context")("project-count").Value(Of Integer)())
        Assert.Equal(9000000000L, response("Context")("population").Value(Of Long)())
        Assert.Equal("rules", response("Context")("imported-by").Value(Of String)())
    End Sub

End Class
