' Stands in for the ArcMap application, its document, the Editor extension, system types and the licence library.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Namespace ESRI.ArcGIS.esriSystem
Public Class UID
    Public Property Value As Object
End Class
Public Interface IClone
    Function Clone() As IClone
End Interface
Public Interface IExtension
    ReadOnly Property Name As String
    Sub Startup(ByRef initializationData As Object)
    Sub Shutdown()
End Interface
End Namespace

Namespace ESRI.ArcGIS.Framework
Public Interface IApplication
    ReadOnly Property Document As Object
    Function FindExtensionByCLSID(ByVal extensionCLSID As esriSystem.UID) As esriSystem.IExtension
End Interface
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
Public Interface IMxDocument
    ReadOnly Property FocusMap As IMap
    ReadOnly Property PageLayout As IPageLayout
End Interface
Public Interface IBasicDocumentDefaultSymbols
    ReadOnly Property MarkerSymbol As IMarkerSymbol
    ReadOnly Property LineSymbol As ILineSymbol
    ReadOnly Property FillSymbol As IFillSymbol
End Interface
Public Class MxDocument : Implements IMxDocument, IBasicDocumentDefaultSymbols
    ''' <summary>
    ''' FocusMap and PageLayout stay fixed for the document's life here, while in ArcMap FocusMap
    ''' follows the active data frame.
    ''' </summary>
    Public ReadOnly Property FocusMap As IMap = New Map Implements IMxDocument.FocusMap
    Public ReadOnly Property PageLayout As IPageLayout = New PageLayout Implements IMxDocument.PageLayout
    Public ReadOnly Property MarkerSymbol As IMarkerSymbol = New SimpleMarkerSymbol Implements IBasicDocumentDefaultSymbols.MarkerSymbol
    Public ReadOnly Property LineSymbol As ILineSymbol = New SimpleLineSymbol Implements IBasicDocumentDefaultSymbols.LineSymbol
    Public ReadOnly Property FillSymbol As IFillSymbol = New SimpleFillSymbol Implements IBasicDocumentDefaultSymbols.FillSymbol
End Class
' The application: one document and the Editor extension.
Public Class MxApplication : Implements Framework.IApplication
    Public ReadOnly Property Document As Object = New MxDocument Implements Framework.IApplication.Document
    Public ReadOnly Editor As New Editor.Editor
    Public Function FindExtensionByCLSID(ByVal extensionCLSID As esriSystem.UID) As esriSystem.IExtension Implements Framework.IApplication.FindExtensionByCLSID
        ' Only this one CLSID finds an extension, the Editor; every other value gives Nothing,
        ' whereas ArcMap searches all its loaded extensions.
        If extensionCLSID.Value = "{265E23D4-2770-11D2-9FD9-0000F8777DE0}" Then Return Editor
        Return Nothing
    End Function
End Class
End Namespace

Namespace ESRI.ArcGIS.Editor
Public Interface IEditor : End Interface
Public Interface IEditLayers
    ReadOnly Property CurrentLayer As IFeatureLayer
End Interface
Public Class Editor : Implements IEditor, IEditLayers, esriSystem.IExtension
    Public CurrentLayer As IFeatureLayer
    Private ReadOnly Property IEditLayers_CurrentLayer As IFeatureLayer Implements IEditLayers.CurrentLayer
        Get
            Return CurrentLayer
        End Get
    End Property
    Public ReadOnly Property Name As String = "ESRI Object Editor" Implements esriSystem.IExtension.Name
    Public Sub Startup(ByRef initializationData As Object) Implements esriSystem.IExtension.Startup
    End Sub
    Public Sub Shutdown() Implements esriSystem.IExtension.Shutdown
    End Sub
End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
Public Interface IFeatureClass
    ReadOnly Property ShapeType As Geometry.esriGeometryType
End Interface
Public Class FeatureClass : Implements IFeatureClass
    Public Property ShapeType As Geometry.esriGeometryType Implements IFeatureClass.ShapeType
End Class
Public Interface ISelectionSet
    ReadOnly Property Count As Integer
End Interface
Public Class SelectionSet : Implements ISelectionSet
    Public Property Count As Integer Implements ISelectionSet.Count
End Class
End Namespace

Namespace ETGWCommonApp
' The maker's licence library: grants nothing here.
Public Class ETGuse : End Class
End Namespace
