Imports VelriVan

Namespace PelmeZo
''' <summary>
''' Reads and writes the binary feature file of the wizards: Int32 shape type (1 points, 3 polylines,
''' 5 polygons), Int32 record count; per record Int32 id, tag, part count; per part Int32 point count;
''' per point Double x, y, z and Int32 pType; little-endian, as BinaryWriter writes it. pType 0 is a
''' vertex, 1 and 2 the centre of an arc from the vertex before to the vertex after (1 rising angle,
''' 2 falling); z NaN is no height. Rings are closed, clockwise shells and counter-clockwise holes.
''' </summary>
Friend Module binFile

    Friend Class binRecord
        Friend id As Integer
        Friend tag As Integer
        Friend parts As New List(Of List(Of clsTopPnt))

        Friend Sub New(ByVal iId As Integer, ByVal iTag As Integer)
            id = iId
            tag = iTag
        End Sub
    End Class

    ''' <summary>Shows the message and returns the failure code.</summary>
    Friend Function failWith(ByVal sMessage As String, ByVal sMethod As String, ByVal iCode As Integer) As Integer
        Dialogs.CycleMsgBox(sMessage, sMethod, False)
        Return iCode
    End Function

    ''' <summary>Reports a step through fRun when there is one.</summary>
    Friend Sub report(ByVal fRun As frmRun, ByVal sStep As String, ByVal iValue As Integer)
        If fRun IsNot Nothing Then fRun.showStep(sStep, iValue)
    End Sub

    ''' <summary>
    ''' Reads the file into recs and its shape type into iType; -1, or after a message E_FileNotRead,
    ''' or E_WrongShape when iShape is not 0 and differs.
    ''' </summary>
    Friend Function readBinary(ByVal sFile As String, ByVal sMethod As String, ByVal iShape As Integer, ByRef iType As Integer, ByVal recs As List(Of binRecord)) As Integer
        Try
            Using pReader As New System.IO.BinaryReader(System.IO.File.OpenRead(sFile))
                iType = pReader.ReadInt32()
                For i As Integer = 1 To pReader.ReadInt32()
                    Dim pRec As New binRecord(pReader.ReadInt32(), pReader.ReadInt32())
                    For j As Integer = 1 To pReader.ReadInt32()
                        Dim pPart As New List(Of clsTopPnt)
                        For k As Integer = 1 To pReader.ReadInt32()
                            pPart.Add(New clsTopPnt(pReader.ReadDouble(), pReader.ReadDouble(), pReader.ReadDouble()))
                            pPart(pPart.Count - 1).pType = pReader.ReadInt32()
                        Next
                        pRec.parts.Add(pPart)
                    Next
                    recs.Add(pRec)
                Next
            End Using
        Catch ex As Exception
            Return failWith("Unable to read " & sFile & ": " & ex.Message, sMethod, E_FileNotRead)
        End Try
        If iShape <> 0 AndAlso iType <> iShape Then Return failWith("Wrong shape type in " & sFile, sMethod, E_WrongShape)
        Return -1
    End Function

    ''' <summary>Writes recs; -1, or E_NothingToWrite after a message when there is no record.</summary>
    Friend Function writeBinary(ByVal sFile As String, ByVal sMethod As String, ByVal iShape As Integer, ByVal recs As List(Of binRecord)) As Integer
        If recs.Count = 0 Then Return failWith("Nothing to write to " & sFile, sMethod, E_NothingToWrite)
        Using pWriter As New System.IO.BinaryWriter(System.IO.File.Create(sFile))
            pWriter.Write(iShape)
            pWriter.Write(recs.Count)
            For Each pRec As binRecord In recs
                pWriter.Write(pRec.id)
                pWriter.Write(pRec.tag)
                pWriter.Write(pRec.parts.Count)
                For Each pPart As List(Of clsTopPnt) In pRec.parts
                    pWriter.Write(pPart.Count)
                    For Each p As clsTopPnt In pPart
                        pWriter.Write(p.x)
                        pWriter.Write(p.y)
                        pWriter.Write(p.z)
                        pWriter.Write(p.pType)
                    Next
                Next
            Next
        End Using
        Return -1
    End Function

    ''' <summary>
    ''' The part walked forward or backward, each arc (a centre of pType 1 or 2) replaced by points
    ''' along it, both ends included.
    ''' </summary>
    Friend Function straightPoints(ByVal pPart As List(Of clsTopPnt), ByVal bForward As Boolean) As List(Of clsTopPnt)
        Dim pOut As New List(Of clsTopPnt)
        For j As Integer = 0 To pPart.Count - 1
            Dim m As Integer = If(bForward, j, pPart.Count - 1 - j)
            If pPart(m).pType <> 0 AndAlso m > 0 AndAlso m < pPart.Count - 1 Then
                addArcPoints(pOut, pPart(m), pPart(m - 1), pPart(m + 1), bForward)
            Else
                pOut.Add(pPart(m))
            End If
        Next
        Return pOut
    End Function

    ''' <summary>
    ''' Appends the polygons of pGeom, shells clockwise and holes counter-clockwise: with iId 0 one
    ''' record per polygon (id 1..n), else one record of id iId holding them all.
    ''' </summary>
    Friend Sub addPolygons(ByVal recs As List(Of binRecord), ByVal pGeom As Geometry, ByVal iId As Integer, ByVal bHoles As Boolean)
        Dim pRec As binRecord = Nothing
        For g As Integer = 0 To pGeom.NumGeometries - 1
            Dim pPoly As Polygon = TryCast(pGeom.GetGeometryN(g), Polygon)
            If pPoly Is Nothing OrElse pPoly.IsEmpty Then Continue For
            If pRec Is Nothing OrElse iId = 0 Then
                pRec = New binRecord(If(iId = 0, recs.Count + 1, iId), 0)
                recs.Add(pRec)
            End If
            pRec.parts.Add(ringPoints(pPoly.Shell.Coordinates, False))
            If bHoles Then
                For Each pHole As LinearRing In pPoly.Holes
                    pRec.parts.Add(ringPoints(pHole.Coordinates, True))
                Next
            End If
        Next
    End Sub

    Private Function ringPoints(ByVal pCoords As Coordinate(), ByVal bCCW As Boolean) As List(Of clsTopPnt)
        Dim pRing As IEnumerable(Of Coordinate) = pCoords
        If NetTopologySuite.Algorithm.Orientation.IsCCW(pCoords) <> bCCW Then pRing = pCoords.Reverse()
        Return pRing.Select(Function(c) New clsTopPnt(c.X, c.Y, c.Z)).ToList()
    End Function
End Module
End Namespace
