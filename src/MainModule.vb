Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessor

Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.IO.IsolatedStorage
Imports Microsoft.VisualBasic

Module MainModule

    Private m_AOLicenseInitializer As New LicenseInitializer()

    '-- defines entry point for program
    Sub Main()
        '--Initialization of ArcGIS licences (Advanced level with the Spatial Analyst extension).
        m_AOLicenseInitializer.InitializeApplication(New esriLicenseProductCode() {esriLicenseProductCode.esriLicenseProductCodeAdvanced}, _
        New esriLicenseExtensionCode() {esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst})

        ' The message must hold "Not Licensed" at characters 18 to 29; a message shorter than 30
        ' characters makes Substring throw.
        Dim LicMessage As String = m_AOLicenseInitializer.LicenseMessage()

        'check ToPS! license (ends if no license is found)
        '-----------
        If LicMessage.Substring(18, 12) = "Not Licensed" Then
            Console.WriteLine(LicMessage)
            Console.Write("Press any to close the window...")
            Console.ReadLine()
            Exit Sub
        Else
            Dim Di As Integer
            Dim De As Integer
            ' Only the text after the last colon is compared. With no colon Di is -1, so the whole
            ' message is trimmed and compared.
            Di = LicMessage.LastIndexOf(":")
            De = LicMessage.Length
            If Trim(LicMessage.Substring(Di + 1, De - Di - 1)) = "Unavailable" Then
                Console.WriteLine(LicMessage)
                Console.Write("Press any to close the window...")
                Console.ReadLine()
                Exit Sub
            End If
        End If

        'Print license message to console
        Console.WriteLine(LicMessage)
        Console.WriteLine("")

        ' Reached only when neither check matched; the early exits return before
        ' ShutdownApplication.
        Call VegRegrow.CreaSHPvegetationRegrowing()

        'Shutdown the application and release the ArcGIS license.
        m_AOLicenseInitializer.ShutdownApplication()

    End Sub
End Module
