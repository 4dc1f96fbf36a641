Imports VelriVan

Namespace PelmeZo
''' <summary>
''' A planar graph of polylines: each part is an edge between its end points (arc centres kept on
''' the edge), equal end points are one node; its faces become polygons.
''' </summary>
Public Class clsTopology
    Private pEdges As New List(Of List(Of clsTopPnt))
    Private pEnds As New List(Of Integer())
    Private bRemoved As New List(Of Boolean)
    Private pNodeCount As Integer
    Private pRecs As New List(Of binRecord)

    Public Function createTopology(ByVal sFile As String, ByVal fRun As frmRun) As Integer
        Dim recs As New List(Of binRecord)
        Dim iType As Integer
        report(fRun, "Reading " & System.IO.Path.GetFileName(sFile), 10)
        Dim iRet As Integer = readBinary(sFile, "createTopology", 3, iType, recs)
        If iRet <> -1 Then Return iRet
        Dim pNodes As New Dictionary(Of (Double, Double), Integer)
        For Each pPart As List(Of clsTopPnt) In recs.SelectMany(Function(r) r.parts)
            If pPart.Count < 2 OrElse (pPart.Count = 2 AndAlso pPart(0).x = pPart(1).x AndAlso pPart(0).y = pPart(1).y) Then Continue For
            Dim iEnds(1) As Integer
            For j As Integer = 0 To 1
                Dim p As clsTopPnt = pPart(j * (pPart.Count - 1))
                If Not pNodes.TryGetValue((p.x, p.y), iEnds(j)) Then
                    iEnds(j) = pNodes.Count
                    pNodes((p.x, p.y)) = iEnds(j)
                End If
            Next
            pEdges.Add(pPart)
            pEnds.Add(iEnds)
            bRemoved.Add(False)
        Next
        pNodeCount = pNodes.Count
        Return -1
    End Function

    ''' <summary>Drops edges with a node of degree 1 until none is left.</summary>
    Public Function removeDangles(ByVal fRun As frmRun) As Integer
        report(fRun, "Removing dangles", 30)
        Dim iDegree(pNodeCount - 1) As Integer
        For e As Integer = 0 To pEdges.Count - 1
            iDegree(pEnds(e)(0)) += 1
            iDegree(pEnds(e)(1)) += 1
        Next
        Dim bFound As Boolean = True
        Do While bFound
            bFound = False
            For e As Integer = 0 To pEdges.Count - 1
                If Not bRemoved(e) AndAlso (iDegree(pEnds(e)(0)) = 1 OrElse iDegree(pEnds(e)(1)) = 1) Then
                    bRemoved(e) = True
                    iDegree(pEnds(e)(0)) -= 1
                    iDegree(pEnds(e)(1)) -= 1
                    bFound = True
                End If
            Next
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' Walks the faces of the graph; bounded (counter-clockwise) faces become polygons, and the
    ''' outer rings of other components lying inside them become their holes.
    ''' </summary>
    Public Function constructPolygons(ByVal fRun As frmRun) As Integer
        report(fRun, "Constructing polygons", 60)
        ' half-edge h: edge h \ 2, forward when h is even
        Dim pWalk As New List(Of List(Of clsTopPnt))
        Dim pOut As New List(Of List(Of Integer))
        For h As Integer = 0 To 2 * pEdges.Count - 1
            pWalk.Add(straightPoints(pEdges(h \ 2), h Mod 2 = 0))
        Next
        For n As Integer = 0 To pNodeCount - 1
            pOut.Add(New List(Of Integer))
        Next
        For h As Integer = 0 To 2 * pEdges.Count - 1
            If Not bRemoved(h \ 2) Then pOut(pEnds(h \ 2)(h Mod 2)).Add(h)
        Next
        Dim angleOf As Func(Of Integer, Double) = Function(h) Math.Atan2(pWalk(h)(1).y - pWalk(h)(0).y, pWalk(h)(1).x - pWalk(h)(0).x)
        For n As Integer = 0 To pNodeCount - 1
            pOut(n) = pOut(n).OrderBy(angleOf).ToList()
        Next
        Dim bUsed(2 * pEdges.Count - 1) As Boolean
        Dim pRings As New List(Of Coordinate())
        Dim pComp As New List(Of Integer)
        Dim iComp As Integer() = componentsOf()
        For h0 As Integer = 0 To 2 * pEdges.Count - 1
            If bRemoved(h0 \ 2) OrElse bUsed(h0) Then Continue For
            Dim pRing As New List(Of Coordinate)
            Dim h As Integer = h0
            Do Until bUsed(h)
                bUsed(h) = True
                pRing.AddRange(pWalk(h).Take(pWalk(h).Count - 1).Select(Function(p) New Coordinate(p.x, p.y)))
                ' at the end node, the next edge clockwise from the way back keeps the face on the left
                Dim pAt As List(Of Integer) = pOut(pEnds(h \ 2)(1 - h Mod 2))
                h = pAt((pAt.IndexOf(h Xor 1) + pAt.Count - 1) Mod pAt.Count)
            Loop
            pRing.Add(pRing(0))
            pRings.Add(pRing.ToArray())
            pComp.Add(iComp(h0 \ 2))
        Next
        Dim pFact As New GeometryFactory()
        Dim bShell As Boolean() = pRings.Select(Function(r) r.Length > 3 AndAlso NetTopologySuite.Algorithm.Orientation.IsCCW(r)).ToArray()
        Dim dArea As Double() = pRings.Select(Function(r) If(r.Length > 3, pFact.CreatePolygon(r).Area, 0)).ToArray()
        Dim pHoles As List(Of LinearRing)() = pRings.Select(Function(r) New List(Of LinearRing)).ToArray()
        For r As Integer = 0 To pRings.Count - 1
            ' the outer ring of a component is a hole of the smallest face of another component holding it
            Dim iR As Integer = r
            Dim pOwners As IEnumerable(Of Integer) = Enumerable.Range(0, pRings.Count).Where(Function(s) Not bShell(iR) AndAlso bShell(s) AndAlso pComp(s) <> pComp(iR) AndAlso NetTopologySuite.Algorithm.PointLocation.IsInRing(pRings(iR)(0), pRings(s)))
            If pOwners.Any() Then pHoles(pOwners.OrderBy(Function(s) dArea(s)).First()).Add(pFact.CreateLinearRing(pRings(r)))
        Next
        For s As Integer = 0 To pRings.Count - 1
            If bShell(s) Then addPolygons(pRecs, pFact.CreatePolygon(pFact.CreateLinearRing(pRings(s)), pHoles(s).ToArray()), 0, True)
        Next
        Return -1
    End Function

    ''' <summary>The connected component of each edge that is left.</summary>
    Private Function componentsOf() As Integer()
        Dim iNodeComp As Integer() = Enumerable.Range(0, pNodeCount).ToArray()
        Dim findRoot As Func(Of Integer, Integer) = Function(n)
                                                        Do While iNodeComp(n) <> n
                                                            n = iNodeComp(n)
                                                        Loop
                                                        Return n
                                                    End Function
        For e As Integer = 0 To pEdges.Count - 1
            If Not bRemoved(e) Then iNodeComp(findRoot(pEnds(e)(0))) = findRoot(pEnds(e)(1))
        Next
        Return Enumerable.Range(0, pEdges.Count).Select(Function(e) findRoot(pEnds(e)(0))).ToArray()
    End Function

    ''' <summary>Writes the polygons, id 1..n.</summary>
    Public Function createPolygons(ByVal sOut As String, ByVal fRun As frmRun) As Integer
        report(fRun, "Writing polygons", 90)
        Return writeBinary(sOut, "createPolygons", 5, pRecs)
    End Function
End Class
End Namespace
