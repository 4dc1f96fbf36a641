' The host application, set by the add-in's extension at start.
Namespace VelriVan
''' <summary>
''' Read by all add-in code; it is Nothing until Startup runs and again after Shutdown, so callers
''' such as HasSelectedFeatures work only in between.
''' </summary>
Module AppHost
    Friend Application As ESRI.ArcGIS.Framework.IApplication
End Module

Public Class AddinExtension
    Implements ESRI.ArcGIS.esriSystem.IExtension

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            Return ApplicationName
        End Get
    End Property

    Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
        ' initializationData arrives as Object and is converted to IApplication on assignment.
        AppHost.Application = initializationData
    End Sub

    Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown
        AppHost.Application = Nothing
    End Sub
End Class
End Namespace
