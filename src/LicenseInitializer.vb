Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Asks ArcGIS's licence service for the ArcGIS product and the extensions that the program needs.
''' </summary>
Public Class LicenseInitializer

    Private mAoInitialize As New AoInitialize

    ''' <summary>
    ''' Initializes the first product of the list that is available, then checks out each extension.
    ''' Returns True only when the product and every extension were granted.
    ''' </summary>
    Public Function InitializeApplication(ByVal vProductCodes() As esriLicenseProductCode,
                                          ByVal vExtensionCodes() As esriLicenseExtensionCode) As Boolean
        For Each lProductCode As esriLicenseProductCode In vProductCodes
            If mAoInitialize.IsProductCodeAvailable(lProductCode) = esriLicenseStatus.esriLicenseAvailable AndAlso
               mAoInitialize.Initialize(lProductCode) = esriLicenseStatus.esriLicenseCheckedOut Then
                For Each lExtensionCode As esriLicenseExtensionCode In vExtensionCodes
                    If mAoInitialize.CheckOutExtension(lExtensionCode) <> esriLicenseStatus.esriLicenseCheckedOut Then Return False
                Next
                Return True
            End If
        Next
        Return False
    End Function

End Class
