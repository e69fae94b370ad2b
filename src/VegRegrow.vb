Option Strict Off
Option Explicit On

Imports System.Math
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports System.Runtime.InteropServices.Marshal

Module VegRegrow

    Public Sub CreaSHPvegetationRegrowing()
        Dim VegRegroW As New FrmVegReg
        ' ShowDialog blocks, so the cleanup below runs only after the window closes.
        VegRegroW.ShowDialog()
        Dim myProc() As System.Diagnostics.Process
        Do
            myProc = System.Diagnostics.Process.GetProcessesByName("ExpShapeFileVegRegr")
            If (Not myProc.Length = 0) Then
                myProc(0).Kill()
            End If
            ' One process is killed per pass; looping continues while the latest lookup found
            ' more than that one.
            System.Threading.Thread.Sleep(300) 'Wait for process to stop

        Loop While myProc.Length > 1

    End Sub
End Module
