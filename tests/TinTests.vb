' The TIN wizards of runTIN: polygon ZTin, nodes, peaks and sinks, edges, ESRI TINs and their changes.
Public Class TinTests
    ' A 10 x 10 square at z 0 with its middle raised to 7.
    Private ReadOnly sSquare As String = WritePoints("square.bin", 0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0, 5, 5, 7)
    ''' <summary>
    ''' Every test writes its result here and reads it back right after the call, so each read sees
    ''' only the output of the call just before it.
    ''' </summary>
    Private ReadOnly sOut As String = Path.Combine(Path.GetTempPath(), "tintest_out.bin")
    ''' <summary>
    ''' An ESRI TIN created by one call is opened by the calls after it in the same test;
    ''' ModifiedNodesTakeTheOriginalSurface writes its changed copies to this path with "2"
    ''' appended.
    ''' </summary>
    Private ReadOnly sTin As String = Path.Combine(Path.GetTempPath(), "tintest_tin")

    ''' <summary>
    ''' Formats the first part of each record as "Id/Tag:x;y;z,...", in record order, so a whole
    ''' point output can be checked against one string.
    ''' </summary>
    Private Shared Function Pts(ByVal pRecs As List(Of Rec)) As String
        Return String.Join(" ", pRecs.Select(Function(r) $"{r.Id}/{r.Tag}:" & String.Join(",", r.Parts(0).Select(Function(p) $"{p(0)};{p(1)};{p(2)}"))))
    End Function

    ''' <summary>
    ''' The middle point splits the 10 x 10 square into four triangles of 100 / 4 = 25, each stored
    ''' as four points (three corners and the first one repeated) and each holding the raised
    ''' middle.
    ''' </summary>
    <Fact> Public Sub PolygonZTinFromPoints()
        For Each bP As Boolean In {False, True}
            Assert.Equal(-1, tiCreatePolygonZTin(sSquare, sOut, 0.001, bP, 0))
            Dim pRecs As List(Of Rec) = ReadBin(sOut, 5)
            Assert.Equal({1, 2, 3, 4}, pRecs.Select(Function(r) r.Id))
            For Each pRec As Rec In pRecs
                Assert.Equal(4, pRec.Parts(0).Length)
                Assert.Equal(-25, Area(pRec.Parts(0)), 9)
                Assert.Contains(pRec.Parts(0), Function(p) p(0) = 5 AndAlso p(1) = 5 AndAlso p(2) = 7)
            Next
            ' The wizard must leave no form open after it returns, for either value of bP.
            Assert.Equal(0, Windows.Forms.Application.OpenForms.Count)
        Next
    End Sub

    <Fact> Public Sub NodesFromPolygonZTin()
        For Each bP As Boolean In {False, True}
            Assert.Equal(-1, tiNodesFromPolygonZTin(sSquare, sOut, 0.001, bP, 0))
            ' Nodes keep the input order, are numbered 1 to 5 and carry tag 0.
            Assert.Equal("1/0:0;0;0 2/0:10;0;0 3/0:10;10;0 4/0:0;10;0 5/0:5;5;7", Pts(ReadBin(sOut, 1)))
        Next
    End Sub

    <Fact> Public Sub PeaksAndSinksFromPolygonZTin()
        For Each bP As Boolean In {False, True}
            Assert.Equal(-1, tiPeaksAndSinksFromPolygonZTin(sSquare, sOut, 0.001, True, bP, 0))
            ' With the flag set, only the raised middle comes out, tagged 1 as a peak.
            Assert.Equal("5/1:5;5;7", Pts(ReadBin(sOut, 1)))
        Next
        ' Equal neighbours pass without bNoFlat: the corners, each one lower than the middle, are sinks.
        Assert.Equal(-1, tiPeaksAndSinksFromPolygonZTin(sSquare, sOut, 0.001, False, False, 0))
        Assert.Equal("1/2 2/2 3/2 4/2 5/1", String.Join(" ", ReadBin(sOut).Select(Function(r) $"{r.Id}/{r.Tag}")))
    End Sub

    <Fact> Public Sub EdgesFromPolygonZTin()
        For Each bP As Boolean In {False, True}
            Assert.Equal(-1, tiEdgesFromPolygonZTin(sSquare, sOut, 0.001, bP, 0))
            Dim pRecs As List(Of Rec) = ReadBin(sOut, 3)
            ' Four outer sides and four spokes to the middle make 8 edges; only the spokes reach z
            ' 7, and none is tagged, since there are no break lines.
            Assert.Equal(8, pRecs.Count)
            Assert.All(pRecs, Sub(r) Assert.Equal(0, r.Tag))
            Assert.Equal(4, pRecs.Where(Function(r) r.Parts(0).Any(Function(p) p(2) = 7)).Count())
        Next
    End Sub

    <Fact> Public Sub FuzzyMergeKeepsTheFirstNode()
        Dim sNear As String = WritePoints("near.bin", 0, 0, 0, 10, 0, 0, 0, 10, 0, 0.05, 0, 9)
        ' The fourth point lies 0.05 from (0, 0, 0), inside the 0.1 tolerance, so it merges and
        ' the node keeps z 0 from the first point rather than 9.
        Assert.Equal(-1, tiNodesFromPolygonZTin(sNear, sOut, 0.1, False, 0))
        Assert.Equal("1/0:0;0;0 2/0:10;0;0 3/0:0;10;0", Pts(ReadBin(sOut)))
        ' At 0.01 the same distance is too large to merge, so all four nodes stay.
        Assert.Equal(-1, tiNodesFromPolygonZTin(sNear, sOut, 0.01, False, 0))
        Assert.Equal(4, ReadBin(sOut).Count)
    End Sub

    <Fact> Public Sub CollinearPointsGiveNoTriangle()
        ' Three points on the line y = x span no triangle, and the wizard returns -2.
        Assert.Equal(-2, tiCreatePolygonZTin(WritePoints("line.bin", 0, 0, 0, 1, 1, 0, 3, 3, 0), sOut, 0, False, 0))
    End Sub

    <Fact> Public Sub FailuresShowTheirMessage()
        Dim iRet As Integer
        Assert.Equal({"makeTinfromBinary"}, ClosingBoxes(Sub() iRet = tiCreatePolygonZTin("/no/such.bin", sOut, 0, False, 0)))
        Assert.Equal(E_FileNotRead, iRet)
        ' A TIN that opens correctly is built first, so the following call fails only on the
        ' option "SOFT".
        Assert.Equal(-1, tiCreateESRITin(sSquare, sTin, 0, "", False, 0))
        Assert.Equal({"ExtractEdges"}, ClosingBoxes(Sub() iRet = tiEdgesFromESRITin(sTin, sOut, "SOFT", False, 0)))
        Assert.Equal(E_UnknownOption, iRet)
        ' A TIN that cannot be opened: the readers return 1000098; the modify wizard shows each stage's message.
        Assert.Equal(1000098, tiNodesFromESRITin("/no/such/tin", sOut, False, 0))
        ' The modify wizard returns 0 here, while the readers return 1000098.
        Assert.Equal(3, ClosingBoxes(Sub() iRet = tiModifyESRITin("/no/such/tin", sSquare, sTin, 0, "", False, 0)).Count)
        Assert.Equal(0, iRet)
    End Sub

    <Fact> Public Sub EsriTinKeepsNodesAndBreakLines()
        ' Two crossing break lines: the crossing gets z along the first line.
        Dim sLines As String = WriteBin("cross.bin", 3, 3, {New Double() {0, 0, 0, 10, 10, 10}}, {New Double() {10, 0, 0, 0, 10, 20}})
        Assert.Equal(-1, tiCreateESRITin(sLines, sTin, 0, C_Tinline, False, 0))
        Assert.Equal(-1, tiEdgesFromESRITin(sTin, sOut, "HARD", False, 0))
        Dim pHard As List(Of Rec) = ReadBin(sOut, 3)
        Assert.Equal(4, pHard.Count)
        ' Each hard edge ends at the crossing, and z there is 5, halfway along the first line from
        ' 0 to 10; the second line would give 10.
        Assert.All(pHard, Sub(r) Assert.Equal({5.0, 5, 5}, r.Parts(0).First(Function(p) p(0) = 5).Take(3)))
        Assert.Equal(-1, tiEdgesFromESRITin(sTin, sOut, "EDGES", False, 0))
        ' The four halves of the lines plus the four hull sides make 8 edges.
        Assert.Equal(8, ReadBin(sOut).Count)
        Assert.Equal(-1, tiNodesFromESRITin(sTin, sOut, True, 0))
        ' The crossing is added last as a fifth node, with the id of the first line.
        Assert.Equal("1/0:0;0;0 1/0:10;10;10 2/0:10;0;0 2/0:0;10;20 1/0:5;5;5", Pts(ReadBin(sOut)))
        Assert.Equal(-1, tiESRITin2PolygonZTin(sTin, sOut, True, 0))
        Assert.Equal(4, ReadBin(sOut, 5).Count)
        ' Mass points only: no hard edge, and the peak survives the round trip.
        Assert.Equal(-1, tiPolygonZTin2ESRITin(sSquare, sTin, 0, True, 0))
        Assert.Equal(0, Windows.Forms.Application.OpenForms.Count)
        Assert.Equal(-1, tiEdgesFromESRITin(sTin, sOut, "EDGES", False, 0))
        Assert.All(ReadBin(sOut), Sub(r) Assert.Equal(0, r.Tag))
        Assert.Equal(-1, tiPeaksAndSinksFromESRITin(sTin, sOut, True, True, 0))
        Assert.Equal("5/1:5;5;7", Pts(ReadBin(sOut)))
    End Sub

    <Fact> Public Sub BreakLinesAreExactlyTheHardEdges()
        ' Five rows of nearly straight break lines, each row shifted against the one before.
        Dim pRows As Double()()() = Enumerable.Range(0, 5).Select(Function(r) {Enumerable.Range(0, 11).SelectMany(Function(j) New Double() {5 * j + 0.37 * r, 10 * r + 0.1 * Math.Sin(5 * j), r}).ToArray()}).ToArray()
        Assert.Equal(-1, tiCreateESRITin(WriteBin("rows.bin", 3, 3, pRows), sTin, 0.001, C_Tinline, False, 0))
        Assert.Equal(-1, tiEdgesFromESRITin(sTin, sOut, "HARD", False, 0))
        ' Each segment joins vertices j - 1 and j of row r, at offsets 3j - 3 and 3j in the flat
        ' row array, and keeps r, which is also the row's z.
        Dim pSegs As List(Of (Integer, Nts.LineSegment)) = Enumerable.Range(0, 5).SelectMany(Function(r) Enumerable.Range(1, 10).Select(Function(j) (r, New Nts.LineSegment(pRows(r)(0)(3 * j - 3), pRows(r)(0)(3 * j - 2), pRows(r)(0)(3 * j), pRows(r)(0)(3 * j + 1))))).ToList()
        Dim dLength As Double = 0
        For Each pEdge As Rec In ReadBin(sOut, 3)
            Dim a As New Nts.Coordinate(pEdge.Parts(0)(0)(0), pEdge.Parts(0)(0)(1)), b As New Nts.Coordinate(pEdge.Parts(0)(1)(0), pEdge.Parts(0)(1)(1))
            ' Every hard edge must lie on a segment of one row and take that row's z.
            Assert.Contains(pSegs, Function(s) s.Item2.Distance(a) < 0.000001 AndAlso s.Item2.Distance(b) < 0.000001 AndAlso Math.Abs(pEdge.Parts(0)(0)(2) - s.Item1) < 0.000001)
            dLength += a.Distance(b)
        Next
        ' Since every edge lies on a segment, a total length equal to that of the break lines
        ' means they are covered without extra pieces.
        Assert.Equal(pSegs.Sum(Function(s) s.Item2.Length), dLength, 6)
        Assert.Equal(-1, tiNodesFromESRITin(sTin, sOut, False, 0))
    End Sub

    <Fact> Public Sub ModifiedNodesTakeTheOriginalSurface()
        ' The original surface is z = x + y.
        Assert.Equal(-1, tiCreateESRITin(WritePoints("plane.bin", 0, 0, 0, 10, 0, 10, 10, 10, 20, 0, 10, 10), sTin, 0, "", False, 0))
        ' Each pass modifies the untouched original TIN into this copy, so the passes do not build
        ' on one another.
        Dim sTin2 As String = sTin & "2"
        Dim sNew As String = WriteBin("new.bin", 3, 3, {New Double() {2, 1, Double.NaN, 6, 3, 99}})
        Dim sGot As String
        For Each sBreak As String In {"", C_Tinline, C_FeatureClass}
            Assert.Equal(-1, tiModifyESRITin(sTin, sNew, sTin2, 0, sBreak, False, 0))
            Assert.Equal(-1, tiNodesFromESRITin(sTin2, sOut, False, 0))
            ' The plane's four corners come first; only the added nodes are compared.
            sGot = Pts(ReadBin(sOut).Skip(4).ToList())
            ' The NaN end takes z from the surface, 2 + 1 = 3. With C_FeatureClass the other end
            ' also takes the surface, 6 + 3 = 9, in place of 99.
            Assert.Equal(If(sBreak = C_FeatureClass, "1/0:2;1;3 1/0:6;3;9", "1/0:2;1;3 1/0:6;3;99"), sGot)
            Assert.Equal(-1, tiEdgesFromESRITin(sTin2, sOut, "EDGES", False, 0))
            ' As a break line, the new line becomes one hard edge; with no break type it adds
            ' none.
            Assert.Equal(If(sBreak = "", 0, 1), ReadBin(sOut).Where(Function(r) r.Tag = 1).Count())
        Next
        Assert.Equal(-1, tiModifyPolygonZTin(WritePoints("plane.bin", 0, 0, 0, 10, 0, 10, 10, 10, 20, 0, 10, 10), WritePoints("mid.bin", 5, 5, Double.NaN), sOut, 0, 0, False, 0))
        Dim pTris As List(Of Rec) = ReadBin(sOut, 5)
        Assert.Equal(4, pTris.Count)
        ' The added middle takes z = 5 + 5 = 10 from the plane and is a corner of all four
        ' triangles.
        Assert.All(pTris, Sub(r) Assert.Contains(r.Parts(0), Function(p) p(0) = 5 AndAlso p(1) = 5 AndAlso p(2) = 10))
    End Sub
End Class
