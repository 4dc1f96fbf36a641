Imports VelriVan

Namespace PelmeZo
''' <summary>
''' A TIN in memory: nodes (x, y, z and the id of the record they came from), triangles counter-
''' clockwise with their neighbours, the hard edges, and per triangle the input polygon holding it.
''' Every step reports through fRun when it is not Nothing and returns -1 on success.
''' </summary>
Public Class clsTin
    Private pNodes As New List(Of clsTopPnt)
    Private pNodeIds As New List(Of Integer)
    ' hard lines as loaded, pairs of node indexes
    Private pSegs As New List(Of Integer())
    Private pSegTree As NetTopologySuite.Index.Strtree.STRtree(Of Integer)
    Private pTris As New List(Of Integer())
    ' pNbrs(k)(i): the triangle across the edge from node i to node i + 1 of triangle k, -1 none
    Private pNbrs As New List(Of Integer())
    ' 1 + index of the input polygon that holds the triangle, 0 none
    Private pTags As New List(Of Integer)
    Private pHard As New HashSet(Of Long)
    Private pPolyIds As New List(Of Integer)
    Private pPolyRings As New List(Of List(Of Coordinate()))
    Private pGrid As New Dictionary(Of (Long, Long), List(Of Integer))
    Private dFuz As Double
    ' the TIN before modifyTinfromBinary added to it
    Private pOrigNodes As New List(Of clsTopPnt)
    Private pOrigTris As New List(Of Integer())
    Private pFact As New GeometryFactory()

    Private Function coord(ByVal i As Integer) As Coordinate
        Return New CoordinateZ(pNodes(i).x, pNodes(i).y, pNodes(i).z)
    End Function

    Private Function nodePnt(ByVal i As Integer) As clsTopPnt
        Return New clsTopPnt(pNodes(i).x, pNodes(i).y, pNodes(i).z)
    End Function

    Private Shared Function edgeKey(ByVal a As Integer, ByVal b As Integer) As Long
        Return CLng(Math.Min(a, b)) * 4294967296L + Math.Max(a, b)
    End Function

    Private Function edgeLen(ByVal k As Integer, ByVal i As Integer) As Double
        Dim a As clsTopPnt = pNodes(pTris(k)(i)), b As clsTopPnt = pNodes(pTris(k)((i + 1) Mod 3))
        Return Math.Sqrt((b.x - a.x) ^ 2 + (b.y - a.y) ^ 2)
    End Function

    Private Function triPolygon(ByVal k As Integer) As Geometry
        Dim t As Integer() = pTris(k)
        Return pFact.CreatePolygon({coord(t(0)), coord(t(1)), coord(t(2)), coord(t(0))})
    End Function

    Private Function unionOf(ByVal pTriList As IEnumerable(Of Integer)) As Geometry
        Return NetTopologySuite.Operation.Union.CascadedPolygonUnion.Union(pTriList.Select(Function(k) triPolygon(k)).ToList())
    End Function

    ''' <summary>Each node's index by its x and y.</summary>
    Private Function nodeIndex() As Dictionary(Of (Double, Double), Integer)
        Dim pIndex As New Dictionary(Of (Double, Double), Integer)
        For i As Integer = 0 To pNodes.Count - 1
            pIndex((pNodes(i).x, pNodes(i).y)) = i
        Next
        Return pIndex
    End Function

    Private Function nodeSites() As Geometry
        Return pFact.CreateMultiPointFromCoords(Enumerable.Range(0, pNodes.Count).Select(Function(i) coord(i)).ToArray())
    End Function

    Private Function isHard(ByVal k As Integer, ByVal i As Integer) As Boolean
        Return pHard.Contains(edgeKey(pTris(k)(i), pTris(k)((i + 1) Mod 3)))
    End Function

    Private Function isInterior(ByVal k As Integer, ByVal i As Integer) As Boolean
        Dim n As Integer = pNbrs(k)(i)
        Return n >= 0 AndAlso pTags(n) = pTags(k) AndAlso Not isHard(k, i)
    End Function

    ''' <summary>Each edge once, as (triangle, edge index).</summary>
    Private Iterator Function uniqueEdges() As IEnumerable(Of (Integer, Integer))
        For k As Integer = 0 To pTris.Count - 1
            For i As Integer = 0 To 2
                If pNbrs(k)(i) < 0 OrElse pNbrs(k)(i) > k Then Yield (k, i)
            Next
        Next
    End Function

    Private Sub setFuzzy(ByVal dFuzzy As Double)
        If dFuzzy = dFuz AndAlso pGrid.Count > 0 Then Return
        dFuz = dFuzzy
        pGrid.Clear()
        For i As Integer = 0 To pNodes.Count - 1
            addToGrid(i)
        Next
    End Sub

    Private Function cellKey(ByVal x As Double, ByVal y As Double) As (Long, Long)
        If dFuz > 0 Then Return (CLng(Math.Floor(x / dFuz)), CLng(Math.Floor(y / dFuz)))
        Return (BitConverter.DoubleToInt64Bits(x), BitConverter.DoubleToInt64Bits(y))
    End Function

    Private Sub addToGrid(ByVal i As Integer)
        Dim pCell As List(Of Integer) = Nothing
        Dim pKey As (Long, Long) = cellKey(pNodes(i).x, pNodes(i).y)
        If pGrid.TryGetValue(pKey, pCell) Then pCell.Add(i) Else pGrid(pKey) = New List(Of Integer) From {i}
    End Sub

    Private Function newNode(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal iId As Integer) As Integer
        pNodes.Add(New clsTopPnt(x, y, z))
        pNodeIds.Add(iId)
        addToGrid(pNodes.Count - 1)
        Return pNodes.Count - 1
    End Function

    ''' <summary>The node closer than the fuzzy tolerance to (x, y), else a new node.</summary>
    Private Function addNode(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal iId As Integer) As Integer
        Dim r As Integer = If(dFuz > 0, 1, 0)
        For i As Integer = -r To r
            For j As Integer = -r To r
                Dim pCell As List(Of Integer) = Nothing
                If Not pGrid.TryGetValue(cellKey(x + i * dFuz, y + j * dFuz), pCell) Then Continue For
                For Each n As Integer In pCell
                    Dim d As Double = Math.Sqrt((pNodes(n).x - x) ^ 2 + (pNodes(n).y - y) ^ 2)
                    If d = 0 OrElse d < dFuz Then Return n
                Next
            Next
        Next
        Return newNode(x, y, z, iId)
    End Function

    ''' <summary>
    ''' Adds the file's vertices as nodes, and with bBreak each part's consecutive vertices as hard
    ''' lines. With bEven (C_Edge) ring segments are first split evenly; polygon records keep their
    ''' rings for the triangles' tags.
    ''' </summary>
    Private Function loadBinary(ByVal sFile As String, ByVal dFuzzy As Double, ByVal bBreak As Boolean, ByVal bUseZ As Boolean, ByVal iShape As Integer, ByVal bEven As Boolean, ByVal sMethod As String, ByVal fRun As frmRun) As Integer
        Dim recs As New List(Of binRecord)
        Dim iType As Integer
        report(fRun, "Reading " & System.IO.Path.GetFileName(sFile), 10)
        Dim iRet As Integer = readBinary(sFile, sMethod, iShape, iType, recs)
        If iRet <> -1 Then Return iRet
        setFuzzy(dFuzzy)
        For Each pRec As binRecord In recs
            Dim pRings As New List(Of Coordinate())
            For Each pPart As List(Of clsTopPnt) In pRec.parts
                Dim pPts As List(Of clsTopPnt) = straightPoints(pPart, True)
                If bEven AndAlso pPts.Count > 1 Then
                    Dim dMean As Double = 0
                    For j As Integer = 1 To pPts.Count - 1
                        dMean += Math.Sqrt((pPts(j).x - pPts(j - 1).x) ^ 2 + (pPts(j).y - pPts(j - 1).y) ^ 2) / (pPts.Count - 1)
                    Next
                    Dim pEven As New List(Of clsTopPnt) From {pPts(0)}
                    For j As Integer = 1 To pPts.Count - 1
                        Dim a As clsTopPnt = pPts(j - 1), b As clsTopPnt = pPts(j)
                        Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Sqrt((b.x - a.x) ^ 2 + (b.y - a.y) ^ 2) / dMean - 0.000000001)))
                        For m As Integer = 1 To n
                            pEven.Add(New clsTopPnt(a.x + (b.x - a.x) * m / n, a.y + (b.y - a.y) * m / n, a.z + (b.z - a.z) * m / n))
                        Next
                    Next
                    pPts = pEven
                End If
                Dim iPrev As Integer = -1
                For Each p As clsTopPnt In pPts
                    Dim i As Integer = addNode(p.x, p.y, If(bUseZ, p.z, Double.NaN), pRec.id)
                    If bBreak AndAlso iPrev >= 0 AndAlso i <> iPrev Then pSegs.Add({iPrev, i})
                    iPrev = i
                Next
                If iType = 5 Then pRings.Add(pPts.Select(Function(p) New Coordinate(p.x, p.y)).ToArray())
            Next
            If iType = 5 Then
                pPolyIds.Add(pRec.id)
                pPolyRings.Add(pRings)
            End If
        Next
        Return -1
    End Function

    ''' <summary>The hard lines through (x, y).</summary>
    Private Function segsAt(ByVal x As Double, ByVal y As Double) As List(Of Integer)
        Dim pOn As New List(Of Integer)
        If pSegTree Is Nothing Then Return pOn
        Dim dEps As Double = 0.000000001 * (1 + Math.Abs(x) + Math.Abs(y))
        Dim pEnv As New Envelope(x - dEps, x + dEps, y - dEps, y + dEps)
        For Each s As Integer In pSegTree.Query(pEnv)
            If New LineSegment(coord(pSegs(s)(0)), coord(pSegs(s)(1))).Distance(New Coordinate(x, y)) < dEps Then pOn.Add(s)
        Next
        Return pOn
    End Function

    ''' <summary>A new node at (x, y) on hard line s (none when s &lt; 0): z along the line, the line's id.</summary>
    Private Function lineNode(ByVal s As Integer, ByVal x As Double, ByVal y As Double) As Integer
        If s < 0 Then Return newNode(x, y, Double.NaN, 0)
        Dim dF As Double = New LineSegment(coord(pSegs(s)(0)), coord(pSegs(s)(1))).ProjectionFactor(New Coordinate(x, y))
        Return newNode(x, y, pNodes(pSegs(s)(0)).z + dF * (pNodes(pSegs(s)(1)).z - pNodes(pSegs(s)(0)).z), pNodeIds(pSegs(s)(0)))
    End Function

    ''' <summary>
    ''' Triangulates the nodes, keeping the hard lines as edges (NetTopologySuite's conforming
    ''' Delaunay triangulation); nodes it adds on a hard line get z along that line. An edge is hard
    ''' when both its nodes lie on one hard line. A hard line that the hard edges do not fully cover
    ''' is split at its middle and the nodes are triangulated again, at most 10 passes in all. -1, or
    ''' -2 when fewer than three nodes are not collinear.
    ''' </summary>
    Private Function triangulate(ByVal fRun As frmRun, Optional ByVal iPass As Integer = 1) As Integer
        pTris.Clear()
        pNbrs.Clear()
        pTags.Clear()
        pHard.Clear()
        Dim bFlat As Boolean = True
        For i As Integer = 2 To pNodes.Count - 1
            If orientation(pNodes(0), pNodes(1), pNodes(i)) <> 0 Then
                bFlat = False
                Exit For
            End If
        Next
        If bFlat Then Return -2
        report(fRun, "Triangulating " & pNodes.Count & " nodes", 40)
        Dim pBuilder As New NetTopologySuite.Triangulate.ConformingDelaunayTriangulationBuilder()
        pBuilder.SetSites(nodeSites())
        pSegTree = Nothing
        If pSegs.Count > 0 Then
            pSegTree = New NetTopologySuite.Index.Strtree.STRtree(Of Integer)
            For s As Integer = 0 To pSegs.Count - 1
                pSegTree.Insert(New Envelope(coord(pSegs(s)(0)), coord(pSegs(s)(1))), s)
            Next
            ' the union nodes the hard lines where they cross
            pBuilder.Constraints = pFact.CreateMultiLineString(pSegs.Select(Function(s) pFact.CreateLineString({coord(s(0)), coord(s(1))})).ToArray()).Union()
        End If
        Dim pIndex As Dictionary(Of (Double, Double), Integer) = nodeIndex()
        Dim pEdges As New Dictionary(Of (Integer, Integer), Integer)
        Dim pTriGeoms As Geometry = pBuilder.GetTriangles(pFact)
        For g As Integer = 0 To pTriGeoms.NumGeometries - 1
            Dim c As Coordinate() = pTriGeoms.GetGeometryN(g).Coordinates
            Dim t(2) As Integer
            For i As Integer = 0 To 2
                If Not pIndex.TryGetValue((c(i).X, c(i).Y), t(i)) Then
                    t(i) = lineNode(segsAt(c(i).X, c(i).Y).DefaultIfEmpty(-1).First(), c(i).X, c(i).Y)
                    pIndex((c(i).X, c(i).Y)) = t(i)
                End If
            Next
            Dim iSide As Integer = orientation(pNodes(t(0)), pNodes(t(1)), pNodes(t(2)))
            If iSide = 0 Then Continue For
            If iSide < 0 Then t = {t(0), t(2), t(1)}
            For i As Integer = 0 To 2
                pEdges((t(i), t((i + 1) Mod 3))) = pTris.Count
            Next
            pTris.Add(t)
        Next
        Dim dCover(pSegs.Count - 1) As Double
        Dim pLinesAt As List(Of List(Of Integer)) = pNodes.Select(Function(p) segsAt(p.x, p.y)).ToList()
        For k As Integer = 0 To pTris.Count - 1
            Dim pNb(2) As Integer
            For i As Integer = 0 To 2
                Dim a As Integer = pTris(k)(i), b As Integer = pTris(k)((i + 1) Mod 3)
                If Not pEdges.TryGetValue((b, a), pNb(i)) Then pNb(i) = -1
                If pNb(i) >= 0 AndAlso pNb(i) < k Then Continue For
                For Each s As Integer In pLinesAt(a).Intersect(pLinesAt(b))
                    pHard.Add(edgeKey(a, b))
                    dCover(s) += edgeLen(k, i)
                Next
            Next
            pNbrs.Add(pNb)
            pTags.Add(0)
        Next
        Dim pShort As List(Of Integer) = Enumerable.Range(0, pSegs.Count).Where(Function(s) dCover(s) < coord(pSegs(s)(0)).Distance(coord(pSegs(s)(1))) * 0.999999999).ToList()
        If pShort.Count = 0 OrElse iPass = 10 Then Return If(pTris.Count > 0, -1, -2)
        For Each s As Integer In pShort
            Dim x As Double = (pNodes(pSegs(s)(0)).x + pNodes(pSegs(s)(1)).x) / 2, y As Double = (pNodes(pSegs(s)(0)).y + pNodes(pSegs(s)(1)).y) / 2
            Dim m As Integer
            If Not pIndex.TryGetValue((x, y), m) Then
                m = lineNode(s, x, y)
                pIndex((x, y)) = m
            End If
            pSegs.Add({m, pSegs(s)(1)})
            pSegs(s) = {pSegs(s)(0), m}
        Next
        Return triangulate(fRun, iPass + 1)
    End Function

    ''' <summary>Loads the file's vertices (hard lines unless sEnter is Nothing) and triangulates.</summary>
    Private Function buildFrom(ByVal sFile As String, ByVal dFuzzy As Double, ByVal sEnter As String, ByVal sBreakType As String, ByVal bUseZ As Boolean, ByVal bModify As Boolean, ByVal sMethod As String, ByVal fRun As frmRun) As Integer
        If sEnter IsNot Nothing AndAlso (sEnter <> C_Enter OrElse (sBreakType <> C_Tinline AndAlso sBreakType <> C_FeatureClass)) Then Return failWith("Unknown option " & sEnter & " " & sBreakType, sMethod, E_UnknownOption)
        If bModify Then
            pOrigNodes = pNodes.Select(Function(p) New clsTopPnt(p.x, p.y, p.z)).ToList()
            pOrigTris = pTris.ToList()
        End If
        Dim iRet As Integer = loadBinary(sFile, dFuzzy, sEnter IsNot Nothing, bUseZ, 0, False, sMethod, fRun)
        Return If(iRet = -1, triangulate(fRun), iRet)
    End Function

    ''' <summary>Every vertex of every record is a mass point.</summary>
    Public Function makeTinfromBinary(ByVal sFile As String, ByVal dFuzzy As Double, ByVal fRun As frmRun) As Integer
        Return buildFrom(sFile, dFuzzy, Nothing, Nothing, True, False, "makeTinfromBinary", fRun)
    End Function

    ''' <summary>As above, and each part's consecutive vertices are hard break lines.</summary>
    Public Function makeTinfromBinary(ByVal sFile As String, ByVal dFuzzy As Double, ByVal sEnter As String, ByVal sBreakType As String, ByVal fRun As frmRun) As Integer
        Return buildFrom(sFile, dFuzzy, sEnter, sBreakType, True, False, "makeTinfromBinary", fRun)
    End Function

    ''' <summary>Adds the file's vertices to the TIN; the nodes there before are the original nodes.</summary>
    Public Function modifyTinfromBinary(ByVal sFile As String, ByVal dFuzzy As Double, ByVal fRun As frmRun) As Integer
        Return buildFrom(sFile, dFuzzy, Nothing, Nothing, True, True, "modifyTinfromBinary", fRun)
    End Function

    ''' <summary>Adds the file's vertices and break lines to the TIN.</summary>
    Public Function modifyTinfromBinary(ByVal sFile As String, ByVal dFuzzy As Double, ByVal sEnter As String, ByVal sBreakType As String, ByVal fRun As frmRun) As Integer
        Return buildFrom(sFile, dFuzzy, sEnter, sBreakType, True, True, "modifyTinfromBinary", fRun)
    End Function

    ''' <summary>As modifyTinfromBinary, but the features are 2D: their z values are not used.</summary>
    Public Function modifyTinfromBinaryFC(ByVal sFile As String, ByVal dFuzzy As Double, ByVal sEnter As String, ByVal sBreakType As String, ByVal fRun As frmRun) As Integer
        Return buildFrom(sFile, dFuzzy, sEnter, sBreakType, False, True, "modifyTinfromBinaryFC", fRun)
    End Function

    ''' <summary>
    ''' Every node without z gets z interpolated in the original TIN's triangle that holds it;
    ''' outside that TIN, the nearest original node's z.
    ''' </summary>
    Public Function modifyTinUsingNodes() As Integer
        For Each p As clsTopPnt In pNodes.Where(Function(q) Double.IsNaN(q.z))
            For Each t As Integer() In pOrigTris
                Dim a As clsTopPnt = pOrigNodes(t(0)), b As clsTopPnt = pOrigNodes(t(1)), c As clsTopPnt = pOrigNodes(t(2))
                Dim dArea As Double = (b.x - a.x) * (c.y - a.y) - (c.x - a.x) * (b.y - a.y)
                Dim u As Double = ((b.x - p.x) * (c.y - p.y) - (c.x - p.x) * (b.y - p.y)) / dArea
                Dim v As Double = ((c.x - p.x) * (a.y - p.y) - (a.x - p.x) * (c.y - p.y)) / dArea
                If u >= -0.000000001 AndAlso v >= -0.000000001 AndAlso u + v <= 1.000000001 Then
                    p.z = u * a.z + v * b.z + (1 - u - v) * c.z
                    Exit For
                End If
            Next
            If Double.IsNaN(p.z) AndAlso pOrigNodes.Count > 0 Then p.z = pOrigNodes.OrderBy(Function(q) (q.x - p.x) ^ 2 + (q.y - p.y) ^ 2).First().z
        Next
        Return -1
    End Function

    ''' <summary>Writes the nodes (ids as tag values) and the hard lines as an ESRI TIN.</summary>
    Public Function writeTin(ByVal sTinName As String, ByVal fRun As frmRun) As Integer
        If pNodes.Count = 0 Then Return failWith("The TIN has no nodes", "writeTin", E_NothingToWrite)
        report(fRun, "Writing the ESRI TIN", 90)
        Try
            Dim pTinEdit As ESRI.ArcGIS.Geodatabase.ITinEdit = New ESRI.ArcGIS.Geodatabase.Tin
            pTinEdit.InitNew(New ESRI.ArcGIS.Geometry.Envelope)
            For i As Integer = 0 To pNodes.Count - 1
                pTinEdit.AddPointZ(esriPoint(i), pNodeIds(i))
            Next
            For Each e As (k As Integer, i As Integer) In uniqueEdges().Where(Function(u) isHard(u.Item1, u.Item2))
                Dim a As Integer = pTris(e.k)(e.i), b As Integer = pTris(e.k)((e.i + 1) Mod 3)
                Dim pLine As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.Polyline
                pLine.AddPoint(esriPoint(a))
                pLine.AddPoint(esriPoint(b))
                pTinEdit.AddShapeZ(pLine, ESRI.ArcGIS.Geodatabase.esriTinSurfaceType.esriTinHardLine, pNodeIds(a), True)
            Next
            pTinEdit.SaveAs(sTinName, True)
            Return -1
        Catch ex As Exception
            Return failWith("Unable to save " & sTinName & ": " & ex.Message, "writeTin", E_NothingToWrite)
        End Try
    End Function

    Private Function esriPoint(ByVal i As Integer) As ESRI.ArcGIS.Geometry.IPoint
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
        pPoint.X = pNodes(i).x
        pPoint.Y = pNodes(i).y
        pPoint.Z = pNodes(i).z
        Return pPoint
    End Function

    ''' <summary>Rebuilds the TIN from an ESRI TIN's nodes (tag values as ids) and hard edges.</summary>
    Public Function TinFromEsriTin(ByVal sTinName As String, ByVal fRun As frmRun) As Boolean
        report(fRun, "Reading the ESRI TIN", 10)
        Dim pTin As ESRI.ArcGIS.Geodatabase.ITin = New ESRI.ArcGIS.Geodatabase.Tin
        Try
            pTin.Init(sTinName)
        Catch ex As Exception
            Return False
        End Try
        Dim pTinAdv As ESRI.ArcGIS.Geodatabase.ITinAdvanced = pTin
        Dim pIndex As New Dictionary(Of Integer, Integer)
        setFuzzy(0)
        For i As Integer = 1 To pTinAdv.NodeCount
            Dim pNode As ESRI.ArcGIS.Geodatabase.ITinNode = pTinAdv.GetNode(i)
            pIndex(pNode.Index) = addNode(pNode.X, pNode.Y, pNode.Z, pNode.TagValue)
        Next
        For i As Integer = 1 To pTinAdv.EdgeCount
            Dim pEdge As ESRI.ArcGIS.Geodatabase.ITinEdge = pTinAdv.GetEdge(i)
            If pEdge.Type = ESRI.ArcGIS.Geodatabase.esriTinEdgeType.esriTinHardEdge Then pSegs.Add({pIndex(pEdge.FromNode.Index), pIndex(pEdge.ToNode.Index)})
        Next
        Return triangulate(fRun) = -1
    End Function

    ''' <summary>Polygons; ring segments are hard lines and each triangle gets the polygon holding it.</summary>
    Public Function makeConstrainedTinfromBinary(ByVal sFile As String, ByVal dFuzzy As Double, ByVal sConstraint As String, ByVal sLineType As String, ByVal fRun As frmRun) As Integer
        If (sConstraint <> C_Bound AndAlso sConstraint <> C_Edge) OrElse sLineType <> C_Tinline Then Return failWith("Unknown option " & sConstraint & " " & sLineType, "makeConstrainedTinfromBinary", E_UnknownOption)
        Dim iRet As Integer = loadBinary(sFile, dFuzzy, True, True, 5, sConstraint = C_Edge, "makeConstrainedTinfromBinary", fRun)
        If iRet = -1 Then iRet = triangulate(fRun)
        If iRet <> -1 Then Return iRet
        report(fRun, "Tagging triangles", 60)
        For k As Integer = 0 To pTris.Count - 1
            Dim t As Integer() = pTris(k)
            Dim c As New Coordinate((pNodes(t(0)).x + pNodes(t(1)).x + pNodes(t(2)).x) / 3, (pNodes(t(0)).y + pNodes(t(1)).y + pNodes(t(2)).y) / 3)
            For r As Integer = 0 To pPolyRings.Count - 1
                If pPolyRings(r).Where(Function(ring) NetTopologySuite.Algorithm.PointLocation.IsInRing(c, ring)).Count() Mod 2 = 1 Then
                    pTags(k) = r + 1
                    Exit For
                End If
            Next
        Next
        Return -1
    End Function

    ''' <summary>Polylines, noded where they cross (dTol snaps), every segment a hard line.</summary>
    Public Function makePolygonTinfromBinary(ByVal sFile As String, ByVal dTol As Double, ByVal sEnter As String, ByVal sLineType As String, ByVal fRun As frmRun) As Integer
        If sEnter <> C_Enter OrElse sLineType <> C_Tinline Then Return failWith("Unknown option " & sEnter & " " & sLineType, "makePolygonTinfromBinary", E_UnknownOption)
        Dim iRet As Integer = loadBinary(sFile, dTol, True, True, 3, False, "makePolygonTinfromBinary", fRun)
        Return If(iRet = -1, triangulate(fRun), iRet)
    End Function

    ''' <summary>One polygon with z per triangle, id 1..n.</summary>
    Public Function createPolygonZtinfromObject(ByVal sOut As String, ByVal fRun As frmRun) As Integer
        report(fRun, "Writing triangles", 80)
        Dim recs As New List(Of binRecord)
        For Each t As Integer() In pTris
            Dim pRec As New binRecord(recs.Count + 1, 0)
            pRec.parts.Add(New List(Of clsTopPnt) From {nodePnt(t(0)), nodePnt(t(2)), nodePnt(t(1)), nodePnt(t(0))})
            recs.Add(pRec)
        Next
        Return writeBinary(sOut, "createPolygonZtinfromObject", 5, recs)
    End Function

    ''' <summary>
    ''' The nodes as points with z, id = the node's source id. With bPeaksSinks only peaks (tag 1)
    ''' and sinks (tag 2); bNoFlat demands that every neighbour is strictly lower (higher).
    ''' </summary>
    Public Function ExtractNodes(ByVal sOut As String, ByVal bPeaksSinks As Boolean, ByVal bNoFlat As Boolean, ByVal fRun As frmRun) As Integer
        report(fRun, "Extracting nodes", 80)
        Dim pNb As List(Of HashSet(Of Integer)) = Enumerable.Range(0, pNodes.Count).Select(Function(i) New HashSet(Of Integer)).ToList()
        For Each t As Integer() In pTris
            For i As Integer = 0 To 2
                pNb(t(i)).Add(t((i + 1) Mod 3))
                pNb(t((i + 1) Mod 3)).Add(t(i))
            Next
        Next
        Dim recs As New List(Of binRecord)
        For i As Integer = 0 To pNodes.Count - 1
            Dim iTag As Integer = 0
            If bPeaksSinks Then
                Dim iHigher As Integer = pNb(i).Where(Function(n) pNodes(n).z > pNodes(i).z).Count()
                Dim iLower As Integer = pNb(i).Where(Function(n) pNodes(n).z < pNodes(i).z).Count()
                Dim bFlat As Boolean = bNoFlat AndAlso iHigher + iLower < pNb(i).Count
                If iHigher = 0 AndAlso iLower > 0 AndAlso Not bFlat Then
                    iTag = 1
                ElseIf iLower = 0 AndAlso iHigher > 0 AndAlso Not bFlat Then
                    iTag = 2
                Else
                    Continue For
                End If
            End If
            Dim pRec As New binRecord(pNodeIds(i), iTag)
            pRec.parts.Add(New List(Of clsTopPnt) From {nodePnt(i)})
            recs.Add(pRec)
        Next
        Return writeBinary(sOut, "ExtractNodes", 1, recs)
    End Function

    ''' <summary>Two-point lines with z, tag 1 for hard edges: "EDGES" every edge, "HARD" hard ones.</summary>
    Public Function ExtractEdges(ByVal sOut As String, ByVal sOption As String, ByVal fRun As frmRun) As Integer
        If sOption <> "EDGES" AndAlso sOption <> "HARD" Then Return failWith("Unknown option " & sOption, "ExtractEdges", E_UnknownOption)
        report(fRun, "Extracting edges", 80)
        Dim recs As New List(Of binRecord)
        For Each e As (k As Integer, i As Integer) In uniqueEdges()
            Dim bHard As Boolean = isHard(e.k, e.i)
            If sOption = "HARD" AndAlso Not bHard Then Continue For
            Dim pRec As New binRecord(recs.Count + 1, If(bHard, 1, 0))
            pRec.parts.Add(New List(Of clsTopPnt) From {nodePnt(pTris(e.k)(e.i)), nodePnt(pTris(e.k)((e.i + 1) Mod 3))})
            recs.Add(pRec)
        Next
        Return writeBinary(sOut, "ExtractEdges", 3, recs)
    End Function

    ''' <summary>
    ''' From all triangles, removes the boundary triangle whose boundary edge is longest while that
    ''' edge is longer than dDist and its third node is not on the boundary; writes the rest's union.
    ''' </summary>
    Public Function createConcaveHull(ByVal dDist As Double, ByVal sOut As String, ByVal fRun As frmRun) As Integer
        report(fRun, "Creating the concave hull", 60)
        Dim bAlive As Boolean() = Enumerable.Repeat(True, pTris.Count).ToArray()
        Dim bOnBoundary(pNodes.Count - 1) As Boolean
        ' the longest boundary edge first: key = minus its length, value = 3 * triangle + edge
        Dim pHeap As New MinHeap(Of Integer)
        For k As Integer = 0 To pTris.Count - 1
            For i As Integer = 0 To 2
                If pNbrs(k)(i) < 0 Then
                    pHeap.Insert(-edgeLen(k, i), 3 * k + i)
                    bOnBoundary(pTris(k)(i)) = True
                End If
            Next
        Next
        Do While pHeap.Size > 0 AndAlso -pHeap.MinKey > dDist
            Dim k As Integer = pHeap.Min \ 3, i As Integer = pHeap.Min Mod 3
            pHeap.RemoveMin()
            Dim iThird As Integer = pTris(k)((i + 2) Mod 3)
            If bOnBoundary(iThird) Then Continue Do
            bAlive(k) = False
            bOnBoundary(iThird) = True
            For j As Integer = 1 To 2
                Dim n As Integer = pNbrs(k)((i + j) Mod 3)
                Dim m As Integer = Array.IndexOf(pNbrs(n), k)
                pHeap.Insert(-edgeLen(n, m), 3 * n + m)
            Next
        Loop
        Dim recs As New List(Of binRecord)
        addPolygons(recs, unionOf(Enumerable.Range(0, pTris.Count).Where(Function(k) bAlive(k))), 0, True)
        Return writeBinary(sOut, "createConcaveHull", 5, recs)
    End Function

    ''' <summary>Triangles connected across their edges where bInGroup holds, in groups.</summary>
    Private Function groupsOf(ByVal bInGroup As Func(Of Integer, Integer, Boolean)) As List(Of List(Of Integer))
        Dim pGroups As New List(Of List(Of Integer))
        Dim iGroup As Integer() = Enumerable.Repeat(-1, pTris.Count).ToArray()
        For k0 As Integer = 0 To pTris.Count - 1
            If iGroup(k0) >= 0 OrElse Not bInGroup(k0, -1) Then Continue For
            Dim pGroup As New List(Of Integer) From {k0}
            iGroup(k0) = pGroups.Count
            Dim g As Integer = 0
            Do While g < pGroup.Count
                Dim k As Integer = pGroup(g)
                For i As Integer = 0 To 2
                    Dim n As Integer = pNbrs(k)(i)
                    If n >= 0 AndAlso iGroup(n) < 0 AndAlso bInGroup(n, -1) AndAlso bInGroup(k, i) Then
                        iGroup(n) = pGroups.Count
                        pGroup.Add(n)
                    End If
                Next
                g += 1
            Loop
            pGroups.Add(pGroup)
        Next
        Return pGroups
    End Function

    ''' <summary>Triangles whose edges are all at most dDist, grouped across shared edges: a polygon each.</summary>
    Public Function createClusterPolygons(ByVal dDist As Double, ByVal sOut As String, ByVal bHoles As Boolean, ByVal fRun As frmRun) As Integer
        report(fRun, "Creating cluster polygons", 60)
        Dim recs As New List(Of binRecord)
        For Each pGroup As List(Of Integer) In groupsOf(Function(k, i) edgeLen(k, 0) <= dDist AndAlso edgeLen(k, 1) <= dDist AndAlso edgeLen(k, 2) <= dDist)
            addPolygons(recs, unionOf(pGroup), 0, bHoles)
        Next
        Return writeBinary(sOut, "createClusterPolygons", 5, recs)
    End Function

    ''' <summary>A Voronoi cell per node, clipped to the nodes' envelope grown by dBufferDist; id = the node's id.</summary>
    Public Function createThiessen(ByVal sOut As String, ByVal dBufferDist As Double, ByVal fRun As frmRun) As Integer
        report(fRun, "Creating Thiessen polygons", 60)
        Dim pSites As Geometry = nodeSites()
        Dim pClip As Envelope = pSites.EnvelopeInternal.Copy()
        pClip.ExpandBy(dBufferDist)
        Dim pBuilder As New NetTopologySuite.Triangulate.VoronoiDiagramBuilder()
        pBuilder.SetSites(pSites)
        pBuilder.ClipEnvelope = pClip
        Dim pCells As Geometry = pBuilder.GetDiagram(pFact)
        Dim pIndex As Dictionary(Of (Double, Double), Integer) = nodeIndex()
        Dim recs As New List(Of binRecord)
        For g As Integer = 0 To pCells.NumGeometries - 1
            Dim c As Coordinate = pCells.GetGeometryN(g).UserData
            addPolygons(recs, pCells.GetGeometryN(g).Intersection(pFact.ToGeometry(pClip)), pNodeIds(pIndex((c.X, c.Y))), False)
        Next
        Return writeBinary(sOut, "createThiessen", 5, recs)
    End Function

    ''' <summary>
    ''' The gap triangle k bridges: the least distance from a hard edge to the node opposite it; with
    ''' no hard edge, its longest edge.
    ''' </summary>
    Private Function triGap(ByVal k As Integer) As Double
        Dim pHardEdges As List(Of Integer) = Enumerable.Range(0, 3).Where(Function(i) isHard(k, i)).ToList()
        If pHardEdges.Count = 0 Then Return Math.Max(edgeLen(k, 0), Math.Max(edgeLen(k, 1), edgeLen(k, 2)))
        Return pHardEdges.Min(Function(i) New LineSegment(coord(pTris(k)(i)), coord(pTris(k)((i + 1) Mod 3))).Distance(coord(pTris(k)((i + 2) Mod 3))))
    End Function

    ''' <summary>Union of the polygons and of the triangles outside them whose gap is no more than dAggTol.</summary>
    Public Function aggregatePolygons(ByVal sOut As String, ByVal dAggTol As Double, ByVal fRun As frmRun) As Integer
        report(fRun, "Aggregating polygons", 70)
        Dim recs As New List(Of binRecord)
        addPolygons(recs, unionOf(Enumerable.Range(0, pTris.Count).Where(Function(k) pTags(k) > 0 OrElse triGap(k) <= dAggTol)), 0, True)
        Return writeBinary(sOut, "aggregatePolygons", 5, recs)
    End Function

    ''' <summary>
    ''' Gaps (triangles outside every polygon, enclosed away from the TIN's outer boundary) join the
    ''' polygon across their longest shared edge until none is left; writes the polygons, ids kept.
    ''' </summary>
    Public Function cleanPolygonGaps(ByVal sOut As String, ByVal fRun As frmRun) As Integer
        report(fRun, "Cleaning gaps", 70)
        Dim pGaps As New List(Of Integer)
        For Each pGroup As List(Of Integer) In groupsOf(Function(k, i) pTags(k) = 0)
            If Not pGroup.Any(Function(k) pNbrs(k).Contains(-1)) Then pGaps.AddRange(pGroup)
        Next
        Do While pGaps.Count > 0
            Dim pJoin As New Dictionary(Of Integer, Integer)
            For Each k As Integer In pGaps
                Dim iBest As Integer = -1
                For i As Integer = 0 To 2
                    If pTags(pNbrs(k)(i)) > 0 AndAlso (iBest < 0 OrElse edgeLen(k, i) > edgeLen(k, iBest)) Then iBest = i
                Next
                If iBest >= 0 Then pJoin(k) = pTags(pNbrs(k)(iBest))
            Next
            If pJoin.Count = 0 Then Exit Do
            For Each pPair As KeyValuePair(Of Integer, Integer) In pJoin
                pTags(pPair.Key) = pPair.Value
                pGaps.Remove(pPair.Key)
            Next
        Loop
        Dim recs As New List(Of binRecord)
        For r As Integer = 0 To pPolyIds.Count - 1
            addPolygons(recs, unionOf(Enumerable.Range(0, pTris.Count).Where(Function(k) pTags(k) = r + 1)), pPolyIds(r), True)
        Next
        Return writeBinary(sOut, "cleanPolygonGaps", 5, recs)
    End Function

    ''' <summary>Merges the pieces of each polygon into polylines (id = the polygon's id) and writes them.</summary>
    Private Function writeLines(ByVal pPieces As Dictionary(Of Integer, List(Of Geometry)), ByVal sOut As String, ByVal sMethod As String) As Integer
        Dim recs As New List(Of binRecord)
        For Each pPair As KeyValuePair(Of Integer, List(Of Geometry)) In pPieces
            Dim pMerger As New NetTopologySuite.Operation.Linemerge.LineMerger()
            pMerger.Add(pPair.Value)
            For Each pLine As Geometry In pMerger.GetMergedLineStrings()
                Dim pRec As New binRecord(pPolyIds(pPair.Key - 1), 0)
                pRec.parts.Add(pLine.Coordinates.Select(Function(c) New clsTopPnt(c.X, c.Y, Double.NaN)).ToList())
                recs.Add(pRec)
            Next
        Next
        Return writeBinary(sOut, sMethod, 3, recs)
    End Function

    ''' <summary>
    ''' Inside each polygon joins the midpoints of each triangle's interior edges (three: each to the
    ''' centroid), keeping the pieces whose width (the edge's length) lies in [dMin, dMax].
    ''' </summary>
    Public Function createCenterLines(ByVal sOut As String, ByVal dMin As Double, ByVal dMax As Double, ByVal fRun As frmRun) As Integer
        report(fRun, "Creating centerlines", 70)
        Dim pPieces As New Dictionary(Of Integer, List(Of Geometry))
        For k As Integer = 0 To pTris.Count - 1
            If pTags(k) = 0 Then Continue For
            Dim pEdges As List(Of Integer) = Enumerable.Range(0, 3).Where(Function(i) isInterior(k, i)).ToList()
            If pEdges.Count < 2 Then Continue For
            Dim pMids As List(Of Coordinate) = pEdges.Select(Function(i) New LineSegment(coord(pTris(k)(i)), coord(pTris(k)((i + 1) Mod 3))).MidPoint).ToList()
            Dim pCentre As New Coordinate(pMids.Average(Function(c) c.X), pMids.Average(Function(c) c.Y))
            If pEdges.Count = 3 Then pCentre = triPolygon(k).Centroid.Coordinate
            For j As Integer = 0 To pEdges.Count - 1
                Dim dWidth As Double = edgeLen(k, pEdges(j))
                If dWidth < dMin OrElse dWidth > dMax Then Continue For
                If Not pPieces.ContainsKey(pTags(k)) Then pPieces(pTags(k)) = New List(Of Geometry)
                pPieces(pTags(k)).Add(pFact.CreateLineString({pMids(j), pCentre}))
            Next
        Next
        Return writeLines(pPieces, sOut, "createCenterLines")
    End Function

    ''' <summary>
    ''' Inside each polygon joins the circumcentres of triangles sharing an interior edge, clipped to
    ''' the polygon; keeps the pieces whose width (twice the circumradius) lies in [dMin, dMax].
    ''' </summary>
    Public Function createMedialAxes(ByVal sOut As String, ByVal dMin As Double, ByVal dMax As Double, ByVal fRun As frmRun) As Integer
        report(fRun, "Creating medial axes", 70)
        Dim pPieces As New Dictionary(Of Integer, List(Of Geometry))
        Dim pAreas As New Dictionary(Of Integer, Geometry)
        For k As Integer = 0 To pTris.Count - 1
            If pTags(k) = 0 Then Continue For
            For i As Integer = 0 To 2
                Dim n As Integer = pNbrs(k)(i)
                If n < k OrElse Not isInterior(k, i) Then Continue For
                Dim c1 As Coordinate = NetTopologySuite.Geometries.Triangle.Circumcentre(coord(pTris(k)(0)), coord(pTris(k)(1)), coord(pTris(k)(2)))
                Dim c2 As Coordinate = NetTopologySuite.Geometries.Triangle.Circumcentre(coord(pTris(n)(0)), coord(pTris(n)(1)), coord(pTris(n)(2)))
                Dim dW1 As Double = 2 * c1.Distance(coord(pTris(k)(0))), dW2 As Double = 2 * c2.Distance(coord(pTris(n)(0)))
                If Math.Min(dW1, dW2) < dMin OrElse Math.Max(dW1, dW2) > dMax Then Continue For
                If Not pPieces.ContainsKey(pTags(k)) Then
                    pPieces(pTags(k)) = New List(Of Geometry)
                    pAreas(pTags(k)) = unionOf(Enumerable.Range(0, pTris.Count).Where(Function(m) pTags(m) = pTags(k)))
                End If
                Dim pPiece As Geometry = pFact.CreateLineString({c1, c2}).Intersection(pAreas(pTags(k)))
                For g As Integer = 0 To pPiece.NumGeometries - 1
                    If TypeOf pPiece.GetGeometryN(g) Is LineString Then pPieces(pTags(k)).Add(pPiece.GetGeometryN(g))
                Next
            Next
        Next
        Return writeLines(pPieces, sOut, "createMedialAxes")
    End Function

    ''' <summary>
    ''' Triangles grouped across edges that are not hard; a group reaching the TIN's outer boundary
    ''' across such an edge is open and dropped; each closed group is a polygon, id 1..n.
    ''' </summary>
    Public Function createPolygonsfromObject(ByVal sOut As String, ByVal fRun As frmRun) As Integer
        report(fRun, "Creating polygons", 70)
        Dim recs As New List(Of binRecord)
        Dim bSoft As Func(Of Integer, Integer, Boolean) = Function(k, i) i < 0 OrElse Not isHard(k, i)
        For Each pGroup As List(Of Integer) In groupsOf(bSoft)
            If pGroup.Any(Function(k) Enumerable.Range(0, 3).Any(Function(i) pNbrs(k)(i) < 0 AndAlso bSoft(k, i))) Then Continue For
            addPolygons(recs, unionOf(pGroup), 0, True)
        Next
        Return writeBinary(sOut, "createPolygonsfromObject", 5, recs)
    End Function

    Public Function release() As Boolean
        pNodes.Clear()
        pNodeIds.Clear()
        pSegs.Clear()
        pSegTree = Nothing
        pTris.Clear()
        pNbrs.Clear()
        pTags.Clear()
        pHard.Clear()
        pPolyIds.Clear()
        pPolyRings.Clear()
        pGrid.Clear()
        pOrigNodes.Clear()
        pOrigTris.Clear()
        Return True
    End Function
End Class
End Namespace
