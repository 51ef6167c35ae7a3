Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' ArcGIS Desktop litsentsi hankimine ja vabastamine (AoInitialize).
''' </summary>
Public Class LicenceInitializer

    Private Shared AoInit As IAoInitialize = Nothing

    ''' <summary>
    ''' Tries the Desktop product codes from the highest down and returns True when one of them is
    ''' checked out.
    ''' </summary>
    Public Shared Function InitializeApplication() As Boolean
        AoInit = New AoInitialize
        For Each Code In {esriLicenseProductCode.esriLicenseProductCodeAdvanced,
                          esriLicenseProductCode.esriLicenseProductCodeStandard,
                          esriLicenseProductCode.esriLicenseProductCodeBasic}
            If AoInit.IsProductCodeAvailable(Code) = esriLicenseStatus.esriLicenseAvailable AndAlso
               AoInit.Initialize(Code) = esriLicenseStatus.esriLicenseCheckedOut Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Sub ShutdownApplication()
        If AoInit IsNot Nothing Then
            AoInit.Shutdown()
            AoInit = Nothing
        End If
    End Sub

End Class
