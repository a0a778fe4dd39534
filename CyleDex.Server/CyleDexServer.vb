' Fetches the CyleDex plugin from the plugin registry and builds the shared work directory path
' for the server code. Each throws ServiceException with a specific error code when the plugin or
' setting is unavailable. GetPlugin can also require the plugin to be enabled and the product
' license to be valid. The plugin class runs its base data setup inside its own session and
' transaction.
Imports Jade.Client.Services
Imports Jade.Core
Imports Jade.Core.Licensing
Imports Jade.Core.Plugins
Imports Jade.Server.Services
Imports ProspectDirector.Core.Settings
Imports System.IO

'
' CyleDexServer Module
'

Friend Module CyleDexServer

  '
  ' Declarations
  '

  Friend Const FILE_TYPE_PROJECT As String = "project"
  Friend Const FILE_TYPE_TRANSLATION As String = "translation"


  '
  ' Friend Methods
  '

  Friend Function GetPlugin(Optional enabled As Boolean = False) As CyleDexPlugin

    ' GetInstance returns whatever the registry holds, so Nothing here means no CyleDexPlugin is
    ' registered.
    Dim result = CyleDexPlugin.GetInstance()
    If result Is Nothing Then Throw New ServiceException(ServiceErrorCode.PluginNotInstalled, "CyleDex plugin not found.")
    ' The enabled and license checks run only on request; the default False returns the plugin
    ' even when it is disabled or unlicensed.
    If enabled Then
      If Not result.IsEnabled Then Throw New ServiceException(ServiceErrorCode.PluginNotEnabled, "CyleDex plugin not enabled.")
      Dim status = GetProduct().GetStatus()
      ' A license that is not Valid is reported as PluginNotEnabled, with the license status
      ' message as the text.
      If status.Code <> LicenseStatus.Valid Then Throw New ServiceException(ServiceErrorCode.PluginNotEnabled, status.Message)
    End If
    Return result

  End Function

  ''' <summary>
  ''' The caller picks the error code for a missing setting, Undefined by default; the result is the
  ''' configured directory's Shared subfolder.
  ''' </summary>
  Friend Function GetWorkDirectory(Optional code As ServiceErrorCode = ServiceErrorCode.Undefined) As String
    Dim workDir = SystemSetting.GetStringValue("sys.application.work.directory")
    If String.IsNullOrWhiteSpace(workDir) Then Throw New ServiceException(code, "Application Work Directory not configured.")
    Return Path.Combine(workDir, "Shared")
  End Function

End Module


'
' CyleDexPlugin Class
'

Friend NotInheritable Class CyleDexPlugin
  Inherits ProspectDirector.Core.Plugins.PluginBase

  Friend Sub New()
    MyBase.New("cyledex", "CyleDex", Nothing)
    Description = "Import Plugin for CyleDex Project JSON Files"
    IsEnabled = True
    MinPlatform = New Version("6.2.0.77")
    MaxPlatform = New Version("6.2.1.0")
  End Sub

  Friend Shared Function GetInstance() As CyleDexPlugin
    Return PluginRegistry.GetPlugin(Of CyleDexPlugin)()
  End Function

  ''' <summary>
  ''' InitPluginData runs inside a session and transaction that both end when this call returns.
  ''' </summary>
  Protected Overrides Sub InitPlugin()
    Using New Jade.Data.CoreSession
      Using New Jade.Data.CoreTransaction
        MyBase.InitPluginData()
      End Using
    End Using
  End Sub

End Class
