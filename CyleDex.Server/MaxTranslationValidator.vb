' Enforces a license cap on the number of translation files stored for the CyleDex plugin. Assert
' acts only on licenses for PRODUCT_ID. An expired license or a missing property leaves the limit
' at zero, an unlimited property skips the check, and otherwise the property's integer value is
' the limit. Count, GetMax and HasUnlimited expose the same count and property to other code.
Imports Jade.Core.Licensing
Imports Jade.Data
Imports ProspectDirector.Core.Plugins

'
' MaxTranslationValidator Class
'

Friend NotInheritable Class MaxTranslationValidator
  Inherits ComplianceValidator

  Private Const ID As String = "max-translations"


  Friend Sub New()
    MyBase.New(0)
  End Sub

  Protected Overrides Sub Assert(lic As License)

    If lic.Product.ID = PRODUCT_ID Then

      Dim limit As Integer = 0

      If Not lic.IsExpired Then

        Dim prop = lic.Product.Properties(ID)
        If prop IsNot Nothing Then

          If prop.IsUnlimited Then Exit Sub

          Dim value = prop.IntegerValue
          ' A property with no integer value keeps the limit at 0, so any stored translation file
          ' exceeds it.
          limit = If(value, limit)

        End If

      End If

      ' Example: with a limit of 5, six stored translation files throw and exactly five pass.
      If Count() > limit Then Throw New LicenseException("Exceeded the allowed number of translation files.")

    End If

  End Sub


  Friend Shared Function Count() As Long
    Dim plugin = CyleDexPlugin.GetInstance()
    ' Without a plugin ID there is nothing to count by, so 0 is returned.
    If Not plugin.PluginID.HasValue Then Return 0
    Using New CoreSession
      Using New CoreTransaction
        Return PluginFile.Count(plugin.PluginID.Value, CyleDexServer.FILE_TYPE_TRANSLATION)
      End Using
    End Using
  End Function

  Friend Shared Function GetMax() As Integer
    ' Returns 0 when there is no license, no property or no integer value.
    Dim value = GetProperty(ID)?.IntegerValue
    Return value.GetValueOrDefault()
  End Function

  Friend Shared Function HasUnlimited() As Boolean
    ' False when there is no license or no such property.
    Return If(GetProperty(ID)?.IsUnlimited, False)
  End Function

  Private Shared Function GetProperty(propertyID As String) As License.Property
    Return GetLicense()?.Product.Properties(propertyID)
  End Function

End Class
