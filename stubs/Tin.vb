' Stand-in for the ArcObjects TIN (ESRI.ArcGIS.Geodatabase.Tin): it keeps the nodes with their tag
' values and the hard lines it is given, and saves them to a plain text file; it does not triangulate.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase
Public Enum esriTinSurfaceType
    esriTinMassPoint = 0
    esriTinHardLine = 1
End Enum
Public Enum esriTinEdgeType
    esriTinRegularEdge = 0
    esriTinHardEdge = 2
End Enum
Public Interface ITinNode
    ReadOnly Property Index As Integer
    ReadOnly Property X As Double
    ReadOnly Property Y As Double
    ReadOnly Property Z As Double
    ReadOnly Property TagValue As Integer
End Interface
Public Interface ITinEdge
    ReadOnly Property FromNode As ITinNode
    ReadOnly Property ToNode As ITinNode
    ReadOnly Property Type As esriTinEdgeType
End Interface
Public Interface ITin
    Sub Init(ByVal TinName As String)
End Interface
Public Interface ITinAdvanced
    ReadOnly Property NodeCount As Integer
    ReadOnly Property EdgeCount As Integer
    Function GetNode(ByVal Index As Integer) As ITinNode
    Function GetEdge(ByVal Index As Integer) As ITinEdge
End Interface
Public Interface ITinEdit
    Sub InitNew(ByVal pExtent As IEnvelope)
    Function AddPointZ(ByVal pPoint As IPoint, ByVal TagValue As Integer) As Integer
    Sub AddShapeZ(ByVal pShape As IGeometry, ByVal Type As esriTinSurfaceType, ByVal TagValue As Integer, Optional ByRef pbUseShapeZ As Object = Nothing)
    Sub SaveAs(ByVal TinName As String, Optional ByRef pbOverwrite As Object = Nothing)
End Interface

Public Class TinNode : Implements ITinNode
    Friend pIndex, pTag As Integer
    Friend pX, pY, pZ As Double
    Public ReadOnly Property Index As Integer Implements ITinNode.Index
        Get
            Return pIndex
        End Get
    End Property
    Public ReadOnly Property X As Double Implements ITinNode.X
        Get
            Return pX
        End Get
    End Property
    Public ReadOnly Property Y As Double Implements ITinNode.Y
        Get
            Return pY
        End Get
    End Property
    Public ReadOnly Property Z As Double Implements ITinNode.Z
        Get
            Return pZ
        End Get
    End Property
    Public ReadOnly Property TagValue As Integer Implements ITinNode.TagValue
        Get
            Return pTag
        End Get
    End Property
End Class

Public Class TinEdge : Implements ITinEdge
    Friend pFrom, pTo As ITinNode
    Public ReadOnly Property FromNode As ITinNode Implements ITinEdge.FromNode
        Get
            Return pFrom
        End Get
    End Property
    Public ReadOnly Property ToNode As ITinNode Implements ITinEdge.ToNode
        Get
            Return pTo
        End Get
    End Property
    Public ReadOnly Property Type As esriTinEdgeType Implements ITinEdge.Type
        Get
            ' Every edge reports itself as hard here, while an ArcObjects TIN also has regular
            ' edges from its triangulation.
            Return esriTinEdgeType.esriTinHardEdge
        End Get
    End Property
End Class

Public Class Tin : Implements ITin, ITinAdvanced, ITinEdit
    Private pNodes As New List(Of TinNode)
    Private pEdges As New List(Of TinEdge)

    Public Sub Init(ByVal TinName As String) Implements ITin.Init
        pNodes.Clear()
        pEdges.Clear()
        For Each sLine As String In IO.File.ReadAllLines(TinName)
            Dim s As String() = sLine.Split(" "c)
            If s(0) = "N" Then
                addNode(Double.Parse(s(1), Globalization.CultureInfo.InvariantCulture), Double.Parse(s(2), Globalization.CultureInfo.InvariantCulture), Double.Parse(s(3), Globalization.CultureInfo.InvariantCulture), Integer.Parse(s(4)))
            Else
                pEdges.Add(New TinEdge With {.pFrom = pNodes(Integer.Parse(s(1)) - 1), .pTo = pNodes(Integer.Parse(s(2)) - 1)})
            End If
        Next
    End Sub

    Public Sub InitNew(ByVal pExtent As IEnvelope) Implements ITinEdit.InitNew
        ' The extent is ignored; InitNew only empties the nodes and edges.
        pNodes.Clear()
        pEdges.Clear()
    End Sub

    Private Function addNode(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal iTag As Integer) As Integer
        For Each pNode As TinNode In pNodes
            If pNode.pX = x AndAlso pNode.pY = y Then Return pNode.pIndex
        Next
        pNodes.Add(New TinNode With {.pIndex = pNodes.Count + 1, .pX = x, .pY = y, .pZ = z, .pTag = iTag})
        Return pNodes.Count
    End Function

    Public Function AddPointZ(ByVal pPoint As IPoint, ByVal TagValue As Integer) As Integer Implements ITinEdit.AddPointZ
        Return addNode(pPoint.X, pPoint.Y, pPoint.Z, TagValue)
    End Function

    Public Sub AddShapeZ(ByVal pShape As IGeometry, ByVal Type As esriTinSurfaceType, ByVal TagValue As Integer, Optional ByRef pbUseShapeZ As Object = Nothing) Implements ITinEdit.AddShapeZ
        Dim pPoints As IPointCollection = pShape
        For i As Integer = 0 To pPoints.PointCount - 1
            Dim iNode As Integer = AddPointZ(pPoints.Point(i), TagValue)
            If i > 0 AndAlso Type = esriTinSurfaceType.esriTinHardLine Then pEdges.Add(New TinEdge With {.pFrom = pNodes(AddPointZ(pPoints.Point(i - 1), TagValue) - 1), .pTo = pNodes(iNode - 1)})
        Next
    End Sub

    Public Sub SaveAs(ByVal TinName As String, Optional ByRef pbOverwrite As Object = Nothing) Implements ITinEdit.SaveAs
        If IO.File.Exists(TinName) AndAlso Not CBool(If(pbOverwrite, False)) Then Throw New IO.IOException(TinName & " exists")
        IO.File.WriteAllLines(TinName, pNodes.Select(Function(n) String.Format(Globalization.CultureInfo.InvariantCulture, "N {0:R} {1:R} {2:R} {3}", n.pX, n.pY, n.pZ, n.pTag)).Concat(pEdges.Select(Function(e) "E " & e.pFrom.Index & " " & e.pTo.Index)))
    End Sub

    Public ReadOnly Property NodeCount As Integer Implements ITinAdvanced.NodeCount
        Get
            Return pNodes.Count
        End Get
    End Property

    Public ReadOnly Property EdgeCount As Integer Implements ITinAdvanced.EdgeCount
        Get
            Return pEdges.Count
        End Get
    End Property

    Public Function GetNode(ByVal Index As Integer) As ITinNode Implements ITinAdvanced.GetNode
        Return pNodes(Index - 1)
    End Function

    Public Function GetEdge(ByVal Index As Integer) As ITinEdge Implements ITinAdvanced.GetEdge
        Return pEdges(Index - 1)
    End Function
End Class
End Namespace
