' Stand-in for ArcGIS's ArcObjects (ESRI.ArcGIS.esriSystem), which can't be had here. AoInitialize
' stands for the licence server: it always refuses, and nothing makes it grant a product or an
' extension.

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeBasic
        esriLicenseProductCodeStandard
        esriLicenseProductCodeAdvanced
    End Enum

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCodeSpatialAnalyst
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseUnavailable
        esriLicenseAvailable
        esriLicenseCheckedOut
    End Enum

    Public Class AoInitialize

        Public Function IsProductCodeAvailable(ByVal vProductCode As esriLicenseProductCode) As esriLicenseStatus
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function

        Public Function Initialize(ByVal vProductCode As esriLicenseProductCode) As esriLicenseStatus
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function

        Public Function CheckOutExtension(ByVal vExtensionCode As esriLicenseExtensionCode) As esriLicenseStatus
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function

    End Class

End Namespace
