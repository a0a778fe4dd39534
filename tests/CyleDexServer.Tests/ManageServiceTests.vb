Imports System.IO
Imports System.IO.Compression
Imports HostStandIn
Imports Jade.Server.Services.Tasks
Imports ProspectDirector.Core.Plugins
Imports CyleDex.Services.Manage
Imports Xunit

''' <summary>
''' The translation jobs, through the client and the service as the program joins them.
''' </summary>
Public Class ManageServiceTests

    ''' <summary>
    ''' Calls go through the client, so each job passes the same service path the program uses.
    ''' </summary>
    Private ReadOnly Client As IManageService = New ManageServiceClient()

    Public Sub New()
        TestHost.Start()
    End Sub

    ''' <summary>
    ''' Writes a zip into Uploads, giving each named entry the same version-9.0 translation text.
    ''' </summary>
    Private Shared Function Package(name As String, ParamArray entries As String()) As String
        Dim filePath = Path.Combine(WorkDirectory, "Uploads", name)
        Using zip = ZipFile.Open(filePath, ZipArchiveMode.Create)
            For Each entry In entries
                Using writer As New StreamWriter(zip.CreateEntry(entry).Open())
                    writer.Write("<translation><versions><version>9.0</version></versions></translation>")
                End Using
            Next
        End Using
        Return filePath
    End Function

    <Fact>
    Public Sub ImportTranslationsChecksThePackageThenTheLicence()
        ' Neither a folder entry nor a .txt file counts as a translation, so the task fails before
        ' any licence check.
        Dim response = Client.ImportTranslations(New PackageDTO With {.FilePath = Package("empty.zip", "sub/", "sub/readme.txt")})
        Dim status = ServiceTask.GetStatus(response.Data.TaskID)
        Assert.True(status.Failed)
        Assert.Equal("No translation files found.", status.Messages.Single().Message)

        ' 'sub/A.XML' counts as a translation despite its folder and upper-case extension, so the
        ' licence limit is what refuses it.
        status = ServiceTask.GetStatus(Client.ImportTranslations(New PackageDTO With {.FilePath = Package("one.zip", "sub/A.XML")}).Data.TaskID)
        Assert.True(status.Failed)
        Assert.Equal("Package contains more translations files than your license allows.", status.Messages.Single().Message)
        ' A refused package leaves the stored translations unchanged.
        Assert.Equal("Portfolio.xml", HostStore.Data.PluginFiles.Single().FileName)
    End Sub

    <Fact>
    Public Sub ListsEachVersionHighestFirst()
        ' Translation1 lists 1.0 and ' 2.0 ', and Translation2 lists 1.5.
        PlaceTranslations(<translation><versions><version>1.0</version><version> 2.0 </version></versions></translation>,
                          <translation><versions><version>1.5</version></versions></translation>)

        Dim rows = Client.ListTranslations().Data

        ' The list has one row per version, trimmed and sorted highest first, so Translation1
        ' appears twice.
        Assert.Equal({"2.0", "1.5", "1.0"}, rows.Select(Function(r) r.Version))
        Assert.Equal({"Translation1.xml", "Translation2.xml", "Translation1.xml"}, rows.Select(Function(r) r.Name))
        Assert.All(rows, Sub(r) Assert.Equal("admin", r.CreatedBy))
        ' Both Translation1 rows share the id of the same stored file.
        Assert.Equal(rows(0).ID, rows(2).ID)
    End Sub

    <Fact>
    Public Sub ExportsOneFileAsStoredAndSeveralAsZip()
        Dim stored = HostStore.Data.PluginFiles.Single()
        ' Exporting a single id returns the file under its own name with its content unchanged.
        Dim one = Client.ExportTranslations(New ExportRequest With {.FileIDs = New HashSet(Of Guid) From {stored.Id}}).Data
        Assert.Equal("Portfolio.xml", one.FileName)
        Assert.Equal(stored.Content, File.ReadAllText(one.FilePath))

        PlaceTranslations(ImportTaskTests.Portfolio, <translation><versions/></translation>)
        Dim all = Client.ExportTranslations(New ExportRequest()).Data
        ' Several files go into a zip named from a timestamp of digits and dashes, ending in AM or
        ' PM.
        Assert.Matches("^Translations-[-0-9]+-(AM|PM)\.zip$", all.FileName)
        Using zip = ZipFile.OpenRead(all.FilePath)
            Assert.Equal({"Translation1.xml", "Translation2.xml"}, zip.Entries.Select(Function(e) e.FullName))
        End Using

        Dim missing = Client.ExportTranslations(New ExportRequest With {.FileIDs = New HashSet(Of Guid) From {Guid.NewGuid()}})
        ' An unknown id is reported as an error rather than giving an empty export.
        Assert.Equal("Translation file not found.", missing.Error.Message)
        PluginFile.DeleteFiles(PluginID, "translation")
        ' With every translation deleted, exporting all files reports the same error as an empty
        ' package.
        Assert.Equal("No translation files found.", Client.ExportTranslations(New ExportRequest()).Error.Message)
    End Sub

End Class
