' Holds a name, an ArcGIS IPoint and a Double position as one mutable record, set either through
' the three-argument constructor or afterwards through its read/write properties.
Namespace PelmeZo
Public Class ButPoint

    Protected _name As String
    ''' <summary>
    ''' The reference is stored as given, so later edits made to that IPoint elsewhere also show
    ''' through this object.
    ''' </summary>
    Protected _point As ESRI.ArcGIS.Geometry.IPoint
    Protected _pos As Double

    ''' <summary>
    ''' Leaves the name and point as Nothing and the position as 0 until the properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the arguments without checks, so a Nothing name or point is kept as it is.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal point As ESRI.ArcGIS.Geometry.IPoint, ByVal pos As Double)
        _name = name
        _point = point
        _pos = pos
    End Sub

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property point() As ESRI.ArcGIS.Geometry.IPoint
        Get
            Return _point
        End Get
        Set(ByVal value As ESRI.ArcGIS.Geometry.IPoint)
            _point = value
        End Set
    End Property

    Public Property Position() As Double
        Get
            Return _pos
        End Get
        Set(ByVal value As Double)
            _pos = value
        End Set
    End Property

End Class
End Namespace
