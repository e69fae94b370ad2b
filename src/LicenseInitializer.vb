Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Checks out the first product of the list that the licence server grants, then the extensions.
''' LicenseMessage holds one line per product or extension tried, "Product Advanced: Not Licensed",
''' the name padded so that the status always starts at character 18.
''' </summary>
Friend Class LicenseInitializer
    Private ReadOnly m_AoInit As New AoInitialize
    Private m_Message As String = ""

    Public Function InitializeApplication(ByVal ProductCodes() As esriLicenseProductCode, ByVal ExtensionCodes() As esriLicenseExtensionCode) As Boolean
        Dim Status As esriLicenseStatus
        For Each Product As esriLicenseProductCode In ProductCodes
            Status = m_AoInit.IsProductCodeAvailable(Product)
            If Status = esriLicenseStatus.esriLicenseAvailable Then Status = m_AoInit.Initialize(Product)
            m_Message = MessageLine("Product " & Product.ToString.Replace("esriLicenseProductCode", ""), Status)
            If Status = esriLicenseStatus.esriLicenseCheckedOut Then
                For Each Extension As esriLicenseExtensionCode In ExtensionCodes
                    Status = m_AoInit.CheckOutExtension(Extension)
                    m_Message &= vbCrLf & MessageLine("Extension " & Extension.ToString.Replace("esriLicenseExtensionCode", ""), Status)
                    If Status <> esriLicenseStatus.esriLicenseCheckedOut Then Return False
                Next
                Return True
            End If
        Next
        Return False
    End Function

    Private Function MessageLine(ByVal Name As String, ByVal Status As esriLicenseStatus) As String
        Dim StatusText As String = Status.ToString.Replace("esriLicense", "")
        If Status = esriLicenseStatus.esriLicenseNotLicensed Then StatusText = "Not Licensed"
        If Status = esriLicenseStatus.esriLicenseCheckedOut Then StatusText = "Checked Out"
        Return Name.PadRight(16) & ": " & StatusText
    End Function

    Public Function LicenseMessage() As String
        Return m_Message
    End Function

    Public Sub ShutdownApplication()
        m_AoInit.Shutdown()
    End Sub
End Class
