' Stands in for ESRI.ArcGIS.Carto: map, page layout, graphic elements and layers, kept in memory.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Namespace ESRI.ArcGIS.Carto
Public Enum esriViewDrawPhase
    esriViewGraphics = 8
End Enum
Public Interface IElement
    Property Geometry As IGeometry
    Sub QueryBounds(ByVal Display As IDisplay, ByVal Bounds As IEnvelope)
End Interface
Public Interface IElementProperties
    Property Name As String
End Interface
Public Interface ILineElement
    Property Symbol As ILineSymbol
End Interface
Public Interface IFillShapeElement
    Property Symbol As IFillSymbol
End Interface
Public Interface IMarkerElement
    Property Symbol As IMarkerSymbol
End Interface
Public Interface ITextElement
    Property Symbol As ITextSymbol
    Property Text As String
End Interface
Public Interface IGroupElement
    Sub AddElement(ByVal Element As IElement)
    ReadOnly Property ElementCount As Integer
    ReadOnly Property Element(ByVal Index As Integer) As IElement
End Interface
Public Interface IPolygonElement : End Interface
Public Interface IPictureElement : End Interface
Public Interface IEllipseElement : End Interface
Public Interface ICircleElement : End Interface
Public Interface IRectangleElement : End Interface
Public Interface IInkGraphic : End Interface

Public MustInherit Class Element : Implements IElement, IElementProperties, esriSystem.IClone
    Public Overridable Property Geometry As IGeometry Implements IElement.Geometry
    Public Property Name As String = "" Implements IElementProperties.Name
    ''' <summary>
    ''' Ignores Display and the symbol and passes only the geometry's envelope to Bounds.Union;
    ''' ArcObjects computes bounds that include the symbol as drawn on the display.
    ''' </summary>
    Public Sub QueryBounds(ByVal Display As IDisplay, ByVal Bounds As IEnvelope) Implements IElement.QueryBounds
        Bounds.Union(Geometry.Envelope)
    End Sub
    Public Overridable Function Clone() As esriSystem.IClone Implements esriSystem.IClone.Clone
        Return MemberwiseClone()
    End Function
End Class
Public Class LineElement : Inherits Element : Implements ILineElement
    Public Property Symbol As ILineSymbol Implements ILineElement.Symbol
End Class
Public Class PolygonElement : Inherits Element : Implements IFillShapeElement, IPolygonElement
    Public Property Symbol As IFillSymbol Implements IFillShapeElement.Symbol
End Class
Public Class MarkerElement : Inherits Element : Implements IMarkerElement
    Public Property Symbol As IMarkerSymbol Implements IMarkerElement.Symbol
End Class
Public Class TextElement : Inherits Element : Implements ITextElement
    Public Property Symbol As ITextSymbol Implements ITextElement.Symbol
    Public Property Text As String Implements ITextElement.Text
End Class
Public Class GroupElement : Inherits Element : Implements IGroupElement
    Private pElements As New List(Of IElement)
    Public Sub AddElement(ByVal Element As IElement) Implements IGroupElement.AddElement
        pElements.Add(Element)
    End Sub
    Public ReadOnly Property ElementCount As Integer Implements IGroupElement.ElementCount
        Get
            Return pElements.Count
        End Get
    End Property
    Public ReadOnly Property Element(ByVal Index As Integer) As IElement Implements IGroupElement.Element
        Get
            Return pElements(Index)
        End Get
    End Property
    ' A group's geometry is the envelope of its members.
    Public Overrides Property Geometry As IGeometry
        Get
            Dim pEnv As New Envelope
            For Each p In pElements
                pEnv.Union(p.Geometry.Envelope)
            Next
            Return pEnv
        End Get
        Set(ByVal value As IGeometry)
        End Set
    End Property
    Public Overrides Function Clone() As esriSystem.IClone
        Dim pCopy As GroupElement = MemberwiseClone()
        pCopy.pElements = New List(Of IElement)(pElements)
        Return pCopy
    End Function
End Class

Public Interface IActiveView
    Property Extent As IEnvelope
    ReadOnly Property ScreenDisplay As IScreenDisplay
    Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    Sub Refresh()
End Interface
Public Interface IGraphicsContainer
    Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
    Sub DeleteElement(ByVal Element As IElement)
    Sub Reset()
    Function [Next]() As IElement
End Interface
Public Interface IGraphicsContainerSelect
    ReadOnly Property ElementSelectionCount As Integer
    ReadOnly Property SelectionBounds(ByVal Display As IDisplay) As IEnvelope
    ReadOnly Property SelectedElement(ByVal Index As Integer) As IElement
    Sub SelectElement(ByVal Element As IElement)
    Sub UnselectElement(ByVal Element As IElement)
    Sub UnselectAllElements()
End Interface
Public Interface ILayer : End Interface
Public Interface IMap
    ReadOnly Property LayerCount As Integer
    ReadOnly Property Layer(ByVal Index As Integer) As ILayer
    Sub AddLayer(ByVal Layer As ILayer)
End Interface
Public Interface IPageLayout : End Interface

' A view with its graphics; Redrawn records each redraw asked for (Nothing for a full Refresh).
Public MustInherit Class View : Implements IActiveView, IGraphicsContainer, IGraphicsContainerSelect
    Public ReadOnly Elements As New List(Of IElement), Selected As New List(Of IElement), Redrawn As New List(Of IEnvelope)
    Private iCursor As Integer
    ''' <summary>
    ''' Every view starts with the same fixed extent, 0 to 1000 on both axes, whatever it holds; in
    ''' ArcMap the extent follows the data and the user's navigation.
    ''' </summary>
    Public Property Extent As IEnvelope = New Envelope With {.XMin = 0, .YMin = 0, .XMax = 1000, .YMax = 1000} Implements IActiveView.Extent
    Public ReadOnly Property ScreenDisplay As IScreenDisplay = New ScreenDisplay Implements IActiveView.ScreenDisplay
    ''' <summary>
    ''' Draws nothing, unlike ArcMap, which redraws the given phase within the envelope.
    ''' </summary>
    Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
        Redrawn.Add(envelope)
    End Sub
    Public Sub Refresh() Implements IActiveView.Refresh
        Redrawn.Add(Nothing)
    End Sub
    Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
        Elements.Add(Element)
    End Sub
    ' The walk of Reset/Next goes on past an element deleted under it.
    Public Sub DeleteElement(ByVal Element As IElement) Implements IGraphicsContainer.DeleteElement
        Dim i As Integer = Elements.IndexOf(Element)
        If i < 0 Then Return
        Elements.RemoveAt(i)
        If i < iCursor Then iCursor -= 1
        Selected.Remove(Element)
    End Sub
    Public Sub Reset() Implements IGraphicsContainer.Reset
        iCursor = 0
    End Sub
    Public Function [Next]() As IElement Implements IGraphicsContainer.Next
        If iCursor >= Elements.Count Then Return Nothing
        iCursor += 1
        Return Elements(iCursor - 1)
    End Function
    Public ReadOnly Property ElementSelectionCount As Integer Implements IGraphicsContainerSelect.ElementSelectionCount
        Get
            Return Selected.Count
        End Get
    End Property
    Public ReadOnly Property SelectionBounds(ByVal Display As IDisplay) As IEnvelope Implements IGraphicsContainerSelect.SelectionBounds
        Get
            Dim pEnv As New Envelope
            For Each p In Selected
                p.QueryBounds(Display, pEnv)
            Next
            Return pEnv
        End Get
    End Property
    Public ReadOnly Property SelectedElement(ByVal Index As Integer) As IElement Implements IGraphicsContainerSelect.SelectedElement
        Get
            Return Selected(Index)
        End Get
    End Property
    Public Sub SelectElement(ByVal Element As IElement) Implements IGraphicsContainerSelect.SelectElement
        If Not Selected.Contains(Element) Then Selected.Add(Element)
    End Sub
    Public Sub UnselectElement(ByVal Element As IElement) Implements IGraphicsContainerSelect.UnselectElement
        Selected.Remove(Element)
    End Sub
    Public Sub UnselectAllElements() Implements IGraphicsContainerSelect.UnselectAllElements
        Selected.Clear()
    End Sub
End Class
Public Class Map : Inherits View : Implements IMap
    Public ReadOnly Layers As New List(Of ILayer)
    Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
        Get
            Return Layers.Count
        End Get
    End Property
    Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
        Get
            Return Layers(Index)
        End Get
    End Property
    Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
        Layers.Add(Layer)
    End Sub
End Class
Public Class PageLayout : Inherits View : Implements IPageLayout : End Class

Public Interface IFeatureLayer : Inherits ILayer
    Property FeatureClass As Geodatabase.IFeatureClass
End Interface
Public Interface IFeatureSelection
    ReadOnly Property SelectionSet As Geodatabase.ISelectionSet
End Interface
Public Class FeatureLayer : Implements IFeatureLayer, IFeatureSelection
    Public Property FeatureClass As Geodatabase.IFeatureClass Implements IFeatureLayer.FeatureClass
    ''' <summary>
    ''' One SelectionSet object is made with the layer and never replaced; in ArcMap this property
    ''' reflects the layer's current selection, which HasSelectedFeatures counts.
    ''' </summary>
    Public ReadOnly Property SelectionSet As Geodatabase.ISelectionSet = New Geodatabase.SelectionSet Implements IFeatureSelection.SelectionSet
End Class
End Namespace
