' Describes a licensed product with a fixed identifier and name, and offers shared helpers that
' look up its license and registered instance in ProductRegistry by that identifier. Its property
' list adds a translation file license entry to the base product properties, with text built from
' MaxTranslationValidator's current count and either its maximum or an unlimited marker.
Imports Jade.Core.Internals
Imports Jade.Core.Licensing
Imports Jade.Server.Licensing
Imports Jade.Services.Licensing
Imports Jade.Server.Licensing.Validators

Friend NotInheritable Class CyleDex : Inherits Product

    Friend Const PRODUCT_NAME As String = "CyleDex"
    Friend Shared ReadOnly PRODUCT_ID As New Guid("4E292EAB-D38E-494C-9757-3DA998909D7D")

    Friend Sub New()
        MyBase.New(PRODUCT_ID, PRODUCT_NAME)
    End Sub

    Friend Shared Function GetLicense() As License
        Return ProductRegistry.GetLicense(PRODUCT_ID, True)
    End Function

    Friend Shared Function GetProduct() As Product
        Return ProductRegistry.GetProduct(PRODUCT_ID)
    End Function

    Public Overrides Function GetProperties() As LicensePropertyCollection

        ' Get the default collection of product level license properties.
        '
        Dim list As LicensePropertyCollection = MyBase.GetProperties()

        ' Specify license properties specific to this product.
        '
        list.Add("File Licenses", "Translations", GetTranslations(), "The number of translation file licenses allocated.")
        Return list

    End Function

    Private Shared Function GetTranslations() As String

        Dim value As String
        Dim count As Long = MaxTranslationValidator.Count()

        ' An unlimited allowance omits the maximum, so a count of 12 gives "12 (unlimited)";
        ' otherwise a count of 12 with a maximum of 20 gives "12 of 20".
        If MaxTranslationValidator.HasUnlimited() Then
            value = String.Format("{0} (unlimited)", count)
        Else
            value = String.Format("{0} of {1}", count, MaxTranslationValidator.GetMax())
        End If

        Return value

    End Function

End Class
