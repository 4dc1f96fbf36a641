' The polygon wizards of runTIN: concave hull, clusters, Thiessen, aggregation, gaps, centerlines, polygons from lines.
Public Class PolygonTests
    Private ReadOnly sOut As String = Path.Combine(Path.GetTempPath(), "tintest_out.bin")

    Private Shared Function Square(ByVal x0 As Double, ByVal y0 As Double, ByVal d As Double) As Double()
        Return {x0, y0, 0, x0, y0 + d, 0, x0 + d, y0 + d, 0, x0 + d, y0, 0, x0, y0, 0}
    End Function

    ''' <summary>Point records on a grid of step 1, from (x0, y0) on, n x n, leaving out where bSkip holds.</summary>
    Private Shared Function Grid(ByVal sName As String, ByVal n As Integer, ByVal bSkip As Func(Of Integer, Integer, Boolean), ParamArray pOrigins As Double()) As String
        Dim xyz As New List(Of Double)
        For o As Integer = 0 To pOrigins.Length - 1 Step 2
            For x As Integer = 0 To n - 1
                For y As Integer = 0 To n - 1
                    If Not bSkip(x, y) Then xyz.AddRange({pOrigins(o) + x, pOrigins(o + 1) + y, 0})
                Next
            Next
        Next
        Return WritePoints(sName, xyz.ToArray())
    End Function

    Private Function Areas() As Double()
        Return ReadBin(sOut, 5).Select(Function(r) Math.Round(r.Parts.Sum(Function(p) Area(p)), 6)).ToArray()
    End Function

    <Fact> Public Sub ConcaveHullFollowsTheShape()
        ' A C of points: 11 x 11 with the notch x >= 3, 3 <= y <= 7 left out.
        Dim sC As String = Grid("c.bin", 11, Function(x, y) x >= 3 AndAlso y >= 3 AndAlso y <= 7, 0, 0)
        Assert.Equal(-1, tiCreateConcaveHull(sC, sOut, 0, 1.5, False, 0))
        Assert.Equal({-53.0}, Areas())
        Assert.Equal(-1, tiCreateConcaveHull(sC, sOut, 0, 100, True, 0))
        Assert.Equal({-100.0}, Areas())
        ' Every triangle of four corners has its third node on the boundary already, so both stay.
        Assert.Equal(-1, tiCreateConcaveHull(Grid("four.bin", 2, Function(x, y) False, 0, 0), sOut, 0, 0.1, False, 0))
        Assert.Equal({-1.0}, Areas())
    End Sub

    <Fact> Public Sub ClusterPolygonsPerGroupWithHoles()
        Assert.Equal(-1, tiCreateClusterPolygons(Grid("two.bin", 3, Function(x, y) False, 0, 0, 100, 0), sOut, 0, 1.5, False, False, 0))
        Assert.Equal({-4.0, -4.0}, Areas())
        ' A band of two close rings around an empty middle.
        Dim xyz As New List(Of Double)
        For i As Integer = 0 To 35
            xyz.AddRange({10 * Math.Cos(i * Math.PI / 18), 10 * Math.Sin(i * Math.PI / 18), 0, 9 * Math.Cos(i * Math.PI / 18 + 0.05), 9 * Math.Sin(i * Math.PI / 18 + 0.05), 0})
        Next
        Dim sBand As String = WritePoints("band.bin", xyz.ToArray())
        Assert.Equal(-1, tiCreateClusterPolygons(sBand, sOut, 0, 2.5, True, True, 0))
        Dim pRing As Rec = ReadBin(sOut).Single()
        Assert.Equal(2, pRing.Parts.Count)
        Assert.True(Area(pRing.Parts(0)) < -300 AndAlso Area(pRing.Parts(1)) > 250)
        Assert.Equal(-1, tiCreateClusterPolygons(sBand, sOut, 0, 2.5, False, False, 0))
        Assert.Single(ReadBin(sOut).Single().Parts)
    End Sub

    <Fact> Public Sub ThiessenCellsFillTheGrownEnvelope()
        Assert.Equal(-1, tiCreateThiessen(WritePoints("five.bin", 0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0, 3, 4, 0), sOut, 0, 2, True, 0))
        Dim pCells As List(Of Rec) = ReadBin(sOut, 5)
        Assert.Equal({1, 2, 3, 4, 5}, pCells.Select(Function(r) r.Id).OrderBy(Function(i) i))
        Assert.Equal(-196, Areas().Sum(), 4)
        Assert.All(pCells.SelectMany(Function(r) r.Parts(0)), Sub(p) Assert.InRange(p(0) + p(1), -4.000001, 24.000001))
        Dim pCell5 As Double()() = pCells.Single(Function(r) r.Id = 5).Parts(0)
        Assert.InRange(pCell5.Average(Function(p) p(0)), 2.0, 5.0)
    End Sub

    <Fact> Public Sub AggregationBridgesNarrowGaps()
        ' Boxes 0..10 x 0..5 and 0..10 x 6..11, 1 apart; the box 30..35 x 0..5 lies 20 away, reached
        ' only by long thin triangles such as (10, 5), (10, 6), (35, 5), which stay out.
        Dim sBoxes As String = WriteBin("boxes.bin", 5, 3,
            {New Double() {0, 0, 0, 0, 5, 0, 10, 5, 0, 10, 0, 0, 0, 0, 0}},
            {New Double() {0, 6, 0, 0, 11, 0, 10, 11, 0, 10, 6, 0, 0, 6, 0}}, {Square(30, 0, 5)})
        Assert.Equal(-1, tiAggregatePolygons(sBoxes, sOut, 0, 1.5, False, 0))
        Assert.Equal({-110.0, -25.0}, Areas().OrderBy(Function(a) a))
        Assert.Equal(-1, tiAggregatePolygons(sBoxes, sOut, 0, 0.5, True, 0))
        Assert.Equal({-50.0, -50.0, -25.0}, Areas().OrderBy(Function(a) a))
    End Sub

    <Fact> Public Sub GapsAreSharedOutAndBaysStayOpen()
        ' Three polygons around the gap 9..11 x 9..11; polygon 2 has a bay 17..20 x 3..6 open to the outside.
        Dim sGaps As String = WriteBin("gaps.bin", 5, 3,
            {New Double() {0, 0, 0, 0, 20, 0, 10, 20, 0, 10, 11, 0, 9, 11, 0, 9, 9, 0, 10, 9, 0, 10, 0, 0, 0, 0, 0}},
            {New Double() {10, 0, 0, 10, 9, 0, 11, 9, 0, 11, 10, 0, 20, 10, 0, 20, 6, 0, 17, 6, 0, 17, 3, 0, 20, 3, 0, 20, 0, 0, 10, 0, 0}},
            {New Double() {10, 11, 0, 10, 20, 0, 20, 20, 0, 20, 10, 0, 11, 10, 0, 11, 11, 0, 10, 11, 0}})
        Assert.Equal(-1, tiCleanPolygonGaps(sGaps, sOut, 0, False, 0))
        Assert.Equal({1, 2, 3}, ReadBin(sOut).Select(Function(r) r.Id))
        Dim dAreas As Double() = Areas()
        Assert.Equal(-391, dAreas.Sum(), 6)
        Assert.All(dAreas.Zip({-198.0, -90, -99}, Function(a, b) a - b), Sub(d) Assert.True(d < 0.000001))
    End Sub

    <Fact> Public Sub CenterlinesAndMedialAxesOfAStrip()
        ' A 100 x 10 strip with a vertex every 5 units along its long sides.
        Dim xyz As New List(Of Double)
        For x As Integer = 0 To 100 Step 5
            xyz.InsertRange(0, {x, 0, 0})
            xyz.AddRange({x, 10, 0})
        Next
        xyz.AddRange(xyz.Take(3).ToList())
        Dim sStrip As String = WriteBin("strip.bin", 5, 3, {xyz.ToArray()})
        Dim dLength As Func(Of Double) = Function() ReadBin(sOut, 3).Sum(Function(r) Enumerable.Range(1, r.Parts(0).Length - 1).Sum(Function(i) Math.Abs(r.Parts(0)(i)(0) - r.Parts(0)(i - 1)(0))))
        Assert.Equal(-1, tiCreateCenterlines(sStrip, sOut, 0, 0, 100, "CENTERLINES", True, 0))
        Dim pLine As Rec = ReadBin(sOut).Single()
        Assert.All(pLine.Parts(0), Sub(p) Assert.Equal(5, p(1), 9))
        Assert.Equal(95, dLength(), 9)
        ' Only the pieces across the vertical edges (width 10), not the diagonals (width 11.2).
        Assert.Equal(-1, tiCreateCenterlines(sStrip, sOut, 0, 9, 10.5, "CENTERLINES", False, 0))
        Assert.Equal(95 / 2, dLength(), 9)
        Assert.Equal(-1, tiCreateCenterlines(sStrip, sOut, 0, 0, 100, "MEDIAL-AXES", False, 0))
        Assert.Contains(ReadBin(sOut), Function(r) r.Parts(0).Length > 10 AndAlso r.Parts(0).All(Function(p) Math.Abs(p(1) - 5) < 0.000001))
        ' An L, the third record, whose TIN has triangles in its notch outside the polygon.
        Dim sL As String = WriteBin("l.bin", 5, 3, {Square(100, 0, 5)}, {Square(200, 0, 5)}, {New Double() {0, 0, 0, 0, 40, 0, 8, 40, 0, 8, 8, 0, 40, 8, 0, 40, 0, 0, 0, 0, 0}})
        Dim iRet As Integer
        Assert.Empty(ClosingBoxes(Sub() iRet = tiCreateCenterlines(sL, sOut, 0, 0, 100, "MEDIAL-AXES", False, 0)))
        Assert.Equal(-1, iRet)
        Dim pAxes As Double()() = ReadBin(sOut).Where(Function(r) r.Id = 3).SelectMany(Function(r) r.Parts(0)).ToArray()
        Assert.NotEmpty(pAxes)
        Assert.All(pAxes, Sub(p) Assert.True(p(0) >= 0 AndAlso p(1) >= 0 AndAlso (p(0) <= 8.000001 AndAlso p(1) <= 40.000001 OrElse p(1) <= 8.000001 AndAlso p(0) <= 40.000001)))
        Assert.Equal(0, tiCreateCenterlines(sStrip, sOut, 0, 0, 100, "SKELETON", False, 0))
    End Sub

    <Fact> Public Sub PolygonsFromLinesMeetingAtTheirEnds()
        ' A square of four lines and a dangling chain of two.
        Assert.Equal(-1, tiBuildPolygonsP(WriteBin("sq.bin", 3, 3, {New Double() {0, 0, 0, 10, 0, 0}}, {New Double() {10, 0, 0, 10, 10, 0}}, {New Double() {10, 10, 0, 0, 10, 0}}, {New Double() {0, 10, 0, 0, 0, 0}}, {New Double() {10, 10, 0, 15, 15, 0}}, {New Double() {15, 15, 0, 20, 15, 0}}), sOut, True, 0))
        Assert.Equal({-100.0}, Areas())
        ' A ring inside a ring: the outer polygon gets the inner ring as a counter-clockwise hole.
        Assert.Equal(-1, tiBuildPolygonsP(WriteBin("rings.bin", 3, 3, {Square(0, 0, 10)}, {Square(3, 3, 3)}), sOut, False, 0))
        Assert.Equal({"-100 9", "-9"}, ReadBin(sOut).Select(Function(r) String.Join(" ", r.Parts.Select(Function(p) Area(p)))))
    End Sub

    <Fact> Public Sub ArcSidesBulgeByTheirDirection()
        ' The right side is a half circle around (10, 5): pType 1 bulges out, pType 2 in.
        For Each iType As Integer In {1, 2}
            Dim sArc As String = WriteBin("arc.bin", 3, 4, {New Double() {0, 0, 0, 0, 10, 0, 0, 0}}, {New Double() {10, 0, 0, 0, 10, 5, 0, iType, 10, 10, 0, 0}}, {New Double() {10, 10, 0, 0, 0, 10, 0, 0}}, {New Double() {0, 10, 0, 0, 0, 0, 0, 0}})
            Assert.Equal(-1, tiBuildPolygonsP(sArc, sOut, False, 0))
            Assert.Equal(-(100 + If(iType = 1, 1, -1) * Math.PI * 12.5), Areas().Single(), 1)
        Next
    End Sub

    <Fact> Public Sub PolygonsFromCrossingLines()
        Assert.Equal(-1, tiBuildPolygonsN(WriteBin("hash.bin", 3, 3, {New Double() {0, 3, 0, 10, 3, 0}}, {New Double() {0, 7, 0, 10, 7, 0}}, {New Double() {3, 0, 0, 3, 10, 0}}, {New Double() {7, 0, 0, 7, 10, 0}}), sOut, 0.01, True, 0))
        Assert.Equal({-16.0}, Areas())
    End Sub
End Class
