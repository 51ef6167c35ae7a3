' Stand-in for ArcObjects (ESRI.ArcGIS, ESRI.ArcGIS.esriSystem): the ArcGIS engine can't be had
' here. Binding the runtime succeeds; the licence is never granted.

Namespace ESRI.ArcGIS

    Public Enum ProductCode
        Desktop = 1
    End Enum

    Public Class RuntimeManager
        Public Shared Function Bind(Product As ProductCode) As Boolean
            Return True
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeBasic = 40
        esriLicenseProductCodeStandard = 50
        esriLicenseProductCodeAdvanced = 60
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
        esriLicenseUnavailable = 30
        esriLicenseCheckedOut = 70
    End Enum

    Public Interface IAoInitialize
        Function IsProductCodeAvailable(ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Function Initialize(ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Sub Shutdown()
    End Interface

    ''' <summary>
    ''' No ArcGIS licence can be had on this machine: no product code is available and Initialize
    ''' always refuses. Nothing makes it accept.
    ''' </summary>
    Public Class AoInitialize
        Implements IAoInitialize

        Public Function IsProductCodeAvailable(ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Function Initialize(ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function

        Public Sub Shutdown() Implements IAoInitialize.Shutdown
        End Sub
    End Class

    Public Interface IPropertySet
        Function GetProperty(Name As String) As Object
    End Interface

    ''' <summary>Named values, matched without regard to case; a missing name throws.</summary>
    Friend Class PropertySet
        Implements IPropertySet
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetProperty(Name As String) As Object Implements IPropertySet.GetProperty
            If Not Values.ContainsKey(Name) Then Throw New Runtime.InteropServices.COMException("Property not found: " & Name)
            Return Values(Name)
        End Function
    End Class

    Public Class UID
    End Class

End Namespace
