' Stands in for ESRI.ArcGIS.Geometry: points, polylines, polygons and envelopes in memory.
Namespace ESRI.ArcGIS.Geometry
Public Enum esriGeometryType
    esriGeometryNull = 0
    esriGeometryPoint = 1
    esriGeometryMultipoint = 2
    esriGeometryPolyline = 3
    esriGeometryPolygon = 4
End Enum
Public Interface IGeometry
    ReadOnly Property Envelope As IEnvelope
End Interface
Public Interface IPoint : Inherits IGeometry
    Property X As Double
    Property Y As Double
    Property Z As Double
End Interface
Public Interface IPointCollection
    Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    ReadOnly Property PointCount As Integer
    ReadOnly Property Point(ByVal i As Integer) As IPoint
End Interface
Public Interface IPolyline : Inherits IGeometry : End Interface
Public Interface IPolygon : Inherits IGeometry : End Interface
Public Interface IEnvelope : Inherits IGeometry
    Property XMin As Double
    Property YMin As Double
    Property XMax As Double
    Property YMax As Double
    ReadOnly Property IsEmpty As Boolean
    Sub Union(ByVal inEnvelope As IEnvelope)
    Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
End Interface

Public Class Envelope : Implements IEnvelope
    Public Property XMin As Double = Double.NaN Implements IEnvelope.XMin
    Public Property YMin As Double = Double.NaN Implements IEnvelope.YMin
    Public Property XMax As Double = Double.NaN Implements IEnvelope.XMax
    Public Property YMax As Double = Double.NaN Implements IEnvelope.YMax
    Public ReadOnly Property IsEmpty As Boolean Implements IEnvelope.IsEmpty
        Get
            Return Double.IsNaN(XMin)
        End Get
    End Property
    Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Get
            Return MemberwiseClone()
        End Get
    End Property
    Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
        If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
        If IsEmpty Then
            XMin = inEnvelope.XMin : YMin = inEnvelope.YMin : XMax = inEnvelope.XMax : YMax = inEnvelope.YMax
        Else
            XMin = Math.Min(XMin, inEnvelope.XMin) : YMin = Math.Min(YMin, inEnvelope.YMin)
            XMax = Math.Max(XMax, inEnvelope.XMax) : YMax = Math.Max(YMax, inEnvelope.YMax)
        End If
    End Sub
    Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
        If asRatio Then
            dx = (XMax - XMin) * (dx - 1) / 2 : dy = (YMax - YMin) * (dy - 1) / 2
        End If
        XMin -= dx : XMax += dx : YMin -= dy : YMax += dy
    End Sub
End Class

Public Class Point : Implements IPoint
    Public Property X As Double Implements IPoint.X
    Public Property Y As Double Implements IPoint.Y
    Public Property Z As Double Implements IPoint.Z
    Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Get
            Return New Envelope With {.XMin = X, .YMin = Y, .XMax = X, .YMax = Y}
        End Get
    End Property
End Class

' Vertices of a polyline or polygon, added through IPointCollection.
Public MustInherit Class PointSet : Implements IGeometry, IPointCollection
    Public ReadOnly Points As New List(Of IPoint)
    ''' <summary>
    ''' The before and after arguments are ignored and every point is appended, whereas ArcObjects
    ''' inserts at the index given in either.
    ''' </summary>
    Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
        Points.Add(inPoint)
    End Sub
    Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
        Get
            Return Points.Count
        End Get
    End Property
    Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
        Get
            Return Points(i)
        End Get
    End Property
    Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Get
            Dim pEnv As New Envelope
            For Each p In Points
                pEnv.Union(p.Envelope)
            Next
            Return pEnv
        End Get
    End Property
End Class
Public Class Polyline : Inherits PointSet : Implements IPolyline : End Class
Public Class Polygon : Inherits PointSet : Implements IPolygon : End Class
End Namespace
