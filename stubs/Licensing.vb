' Stand-in for Syncfusion's licensing library (see README): no key is valid here.
Namespace Syncfusion.Licensing

    Public Class SyncfusionLicenseProvider

        ''' <summary>
        ''' Takes a licence key and licenses nothing: the stand-in knows no valid key.
        ''' </summary>
        Public Shared Sub RegisterLicense(licenseKey As String)
        End Sub

    End Class

End Namespace
