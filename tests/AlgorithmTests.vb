' Algorithms, MinHeap, rounding step and resource bytes.
Public Class AlgorithmTests
    <Fact> Public Sub SignsOfDeterminantAndOrientation()
        ' Each case matches the sign of the first times the fourth minus the second times the
        ' third: 3·11 − 5·7 = −2 gives −1.
        Assert.Equal(1, detSign(1, 0, 0, 1))
        Assert.Equal(-1, detSign(0, 1, 1, 0))
        Assert.Equal(0, detSign(2, 4, 1, 2))
        Assert.Equal(-1, detSign(3, 5, 7, 11))
        ' Products past Double.MaxValue still give the sign.
        Assert.Equal(1, detSign(1.0E+200, 1.0E+200, 1.0E+200, 1.0000000000000002E+200))
        ' Turning left through (0,0), (1,0), (1,1) gives 1; the same points in clockwise order
        ' give −1.
        Assert.Equal(1, orientation(New clsTopPnt(0, 0, 0), New clsTopPnt(1, 0, 0), New clsTopPnt(1, 1, 0)))
        Assert.Equal(-1, orientation(New clsTopPnt(0, 0, 0), New clsTopPnt(1, 1, 0), New clsTopPnt(1, 0, 0)))
    End Sub

    ' Adds the arc points of a quarter circle around (0,0) and gives the angle of the first one.
    Private Function FirstArcAngle(ByVal iType As Integer, ByVal dStart As Double, ByVal bDir As Boolean, Optional ByVal iCount As Integer = 76) As Double
        Dim pList As New List(Of clsTopPnt)
        Dim pS As New clsTopPnt(Math.Cos(dStart), Math.Sin(dStart), 0), pE As New clsTopPnt(Math.Sin(dStart), Math.Cos(dStart), 0)
        Assert.Equal(iCount, addArcPoints(pList, New clsTopPnt(0, 0, 0) With {.pType = iType}, pS, pE, bDir))
        Return If(iCount = 0, 0, Math.Atan2(pList(0).y, pList(0).x))
    End Function

    <Fact> Public Sub ArcPointsFollowTypeAndDirection()
        Dim dQ As Double = Math.PI / 2
        ' In all four cases the first point lies 0.02 rad from pS when bDir is True and 0.02 rad
        ' from pE when it is False.
        Assert.Equal(0.02, FirstArcAngle(1, 0, True), 9)
        Assert.Equal(dQ - 0.02, FirstArcAngle(1, 0, False), 9)
        Assert.Equal(dQ - 0.02, FirstArcAngle(2, dQ, True), 9)
        Assert.Equal(0.02, FirstArcAngle(2, dQ, False), 9)
        ' Type 0 adds no arc points.
        FirstArcAngle(0, 0, True, 0)
    End Sub

    <Fact> Public Sub MinHeapGrowsAndPopsInOrder()
        ' Starting capacity 2 ends at 8 after five inserts, as two doublings would give.
        Dim pHeap As New MinHeap(Of String)(2)
        For Each d In {5.0, 3.0, 8.0, 1.0, 4.0}
            pHeap.Insert(d, "v" & d)
        Next
        Assert.Equal(8, pHeap.Capacity)
        Assert.Equal(1.0, pHeap.MinKey)
        Dim sOut As String = ""
        Do While pHeap.Size > 0
            sOut &= pHeap.Min & " "
            pHeap.RemoveMin()
        Loop
        Assert.Equal("v1 v3 v4 v5 v8 ", sOut)
        Assert.ThrowsAny(Of Exception)(Function() pHeap.Min)
        Assert.ThrowsAny(Of Exception)(Sub() pHeap.RemoveMin())
    End Sub

    <Fact> Public Sub RoundingStepFollowsMagnitude()
        ' The expected steps fit ten to the power of the digit count minus two, never below 1:
        ' 4567 has four digits, giving 100.
        Dim ix = {5, 99, 100, 4567}, iExp = {1, 1, 10, 100}
        For i As Integer = 0 To 3
            Dim iMin, iStep As Integer
            runTIN.GetRoundingStep(ix(i), iMin, iStep)
            Assert.Equal(ix(i), iMin)
            Assert.Equal(iExp(i), iStep)
        Next
    End Sub

    <Fact> Public Sub StreamToBytesCopiesStream()
        Assert.Equal(New Byte() {1, 2, 3}, ResourceLoader.StreamToBytes(New MemoryStream(New Byte() {1, 2, 3})))
        Assert.Null(ResourceLoader.StreamToBytes(Nothing))
    End Sub
End Class
