' Stand-in for the GIS licensing (AoInitialize and ESRILicenseInfo): a licence server's
' stand-in, so it always refuses. Nothing in it can be set to licensed.
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeAdvanced = 1
    End Enum

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCodeSpatialAnalyst = 1
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 1
        esriLicenseCheckedOut
        esriLicenseNotLicensed
    End Enum

    Public Enum esriProductCode
        esriProductCodeBasic = 1
        esriProductCodeStandard
        esriProductCodeAdvanced
    End Enum

    Public Class AoInitialize
        Public Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Function CheckOutExtension(ByVal ExtensionCode As esriLicenseExtensionCode) As esriLicenseStatus
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Sub Shutdown()
        End Sub
    End Class

    Public Interface IESRILicenseInfo
        ReadOnly Property DefaultProduct As esriProductCode
        Function IsLicensed(ByVal ProductCode As esriProductCode) As Boolean
    End Interface

    ' No product is licensed, so there is no default product either (0 names none).
    Public Class ESRILicenseInfo
        Implements IESRILicenseInfo

        Public ReadOnly Property DefaultProduct As esriProductCode Implements IESRILicenseInfo.DefaultProduct
            Get
                Return 0
            End Get
        End Property

        Public Function IsLicensed(ByVal ProductCode As esriProductCode) As Boolean Implements IESRILicenseInfo.IsLicensed
            Return False
        End Function
    End Class

    ' Connection properties; the stand-in's SDE workspace reads SERVER.
    Public Class PropertySet
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object)
            Properties(Name) = Value
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    ' Stand-in for the GIS desktop application's interface: only its window handle is read.
    Public Interface IApplication
        ReadOnly Property hWnd As Integer
    End Interface
End Namespace
