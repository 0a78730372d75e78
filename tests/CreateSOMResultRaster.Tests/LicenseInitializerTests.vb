Imports ESRI.ArcGIS.esriSystem
Imports Xunit

Public Class LicenseInitializerTests

    <Fact>
    Public Sub LicenceServerRefusesTheProductAndSpatialAnalyst()
        ' Without SOFTWARE_CLASS in the registry Main asks for the product code's default value.
        Assert.False(New LicenseInitializer().InitializeApplication(New esriLicenseProductCode() {Nothing},
                                                                    New esriLicenseExtensionCode() {esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst}))
    End Sub

End Class
