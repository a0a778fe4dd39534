Imports HostStandIn
Imports Jade.Client.Services
Imports Jade.Server.Services
Imports CyleDex.Services
Imports Xunit

''' <summary>
''' The plugin and its product as the host creates them, and the licence check in front of the
''' project services. The host stand-in holds no licence.
''' </summary>
Public Class PluginTests

    Public Sub New()
        TestHost.Start()
    End Sub

    <Fact>
    Public Sub HostCreatesPluginAndProduct()
        ' The plugin id is fixed, so stored plugin files stay tied to it.
        Assert.Equal(New Guid("6a1f1c55-3c0e-4e55-9d43-2f4f0c6b7a10"), CyleDexPlugin.GetInstance().PluginID)
        Dim translations = CyleDex.GetProduct().GetProperties().Single(Function(p) p.Name = "Translations")
        ' With one stored translation and no licence, the property reads "1 of 0", and no
        ' unlimited allowance applies.
        Assert.Equal("1 of 0", translations.Value)
        Assert.False(MaxTranslationValidator.HasUnlimited())
    End Sub

    <Fact>
    Public Sub LicenceRefusesProjectServices()
        Dim client As IProjectService = New ProjectServiceClient()

        Dim import = client.ImportProjectFile(New ImportRequest With {.EntityID = 1})
        Dim download = client.GetProjectFile(1)

        ' Both calls are refused with PluginNotEnabled before any work is done.
        Assert.Equal(ServiceErrorCode.PluginNotEnabled, import.Error.Code)
        Assert.Equal("CyleDex is not licensed.", import.Error.Message)
        Assert.Equal("CyleDex is not licensed.", download.Error.Message)
        ' The refused import created no entity beyond the starting one.
        Assert.Empty(HostStore.Data.Entities.Skip(1))
    End Sub

    <Fact>
    Public Sub WorkDirectoryIsTheSharedFolderOfTheSetting()
        ' The work folder is Shared under the configured directory.
        Assert.Equal(IO.Path.Combine(WorkDirectory, "Shared"), CyleDexServer.GetWorkDirectory())
        HostStore.Data.Settings("sys.application.work.directory") = " "
        ' A blank setting throws, using the error code passed in.
        Dim ex = Assert.Throws(Of ServiceException)(Function() CyleDexServer.GetWorkDirectory(ServiceErrorCode.DataNotFound))
        Assert.Equal(ServiceErrorCode.DataNotFound, ex.Code)
    End Sub

End Class
