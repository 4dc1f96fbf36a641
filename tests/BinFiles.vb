' Writes and reads the wizards' binary feature files and closes message boxes, for the tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One record as read back; each vertex in Parts is x, y, z and pType, the last stored as a Double.
''' </summary>
Public Class Rec
    Public Id, Tag As Integer
    Public Parts As New List(Of Double()())
End Class

Public Module BinFiles
    ''' <summary>A temp file path; each record is parts of x, y, z (and pType with iStride 4) values.</summary>
    Public Function WriteBin(ByVal sName As String, ByVal iShape As Integer, ByVal iStride As Integer, ByVal ParamArray pRecs As Double()()()) As String
        ' Calls with the same sName overwrite one file; the assembly attribute above keeps tests
        ' from running in parallel.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "tintest_" & sName)
        Using w As New BinaryWriter(File.Create(sFile))
            ' Layout, little-endian as BinaryWriter writes: Int32 shape type, Int32 record count,
            ' then per record an Int32 id counting from 1, an Int32 tag of 0 and an Int32 part
            ' count.
            w.Write(iShape)
            w.Write(pRecs.Length)
            For r As Integer = 0 To pRecs.Length - 1
                w.Write(r + 1) : w.Write(0) : w.Write(pRecs(r).Length)
                For Each pPart As Double() In pRecs(r)
                    ' The vertex count is the part length over iStride, e.g. eight values at
                    ' stride 4 make two vertices, each written as three Doubles and one Int32.
                    w.Write(pPart.Length \ iStride)
                    For i As Integer = 0 To pPart.Length - 1 Step iStride
                        w.Write(pPart(i)) : w.Write(pPart(i + 1)) : w.Write(pPart(i + 2))
                        w.Write(If(iStride = 4, CInt(pPart(i + 3)), 0))
                    Next
                Next
            Next
        End Using
        Return sFile
    End Function

    ''' <summary>Point records, one per x, y, z triple.</summary>
    Public Function WritePoints(ByVal sName As String, ByVal ParamArray xyz As Double()) As String
        ' x, y, z values 1,2,3,4,5,6 become two shape-1 records, each with one part of one vertex.
        Return WriteBin(sName, 1, 3, Enumerable.Range(0, xyz.Length \ 3).Select(Function(i) {xyz.Skip(3 * i).Take(3).ToArray()}).ToArray())
    End Function

    Public Function ReadBin(ByVal sFile As String, Optional ByVal iShape As Integer = 0) As List(Of Rec)
        Dim pRecs As New List(Of Rec)
        Using rd As New BinaryReader(File.OpenRead(sFile))
            Dim iType As Integer = rd.ReadInt32()
            ' iShape 0 skips the shape check.
            If iShape > 0 Then Assert.Equal(iShape, iType)
            ' VB evaluates a For bound once, so each count comes off the stream before the items
            ' it counts; the same holds for parts and vertices.
            For r As Integer = 1 To rd.ReadInt32()
                Dim pRec As New Rec With {.Id = rd.ReadInt32(), .Tag = rd.ReadInt32()}
                For p As Integer = 1 To rd.ReadInt32()
                    Dim pPart As New List(Of Double())
                    For i As Integer = 1 To rd.ReadInt32()
                        pPart.Add({rd.ReadDouble(), rd.ReadDouble(), rd.ReadDouble(), rd.ReadInt32()})
                    Next
                    pRec.Parts.Add(pPart.ToArray())
                Next
                pRecs.Add(pRec)
            Next
        End Using
        Return pRecs
    End Function

    ''' <summary>Signed area of a ring: negative when clockwise.</summary>
    Public Function Area(ByVal pRing As Double()()) As Double
        ' Shoelace sum over consecutive vertices, so the ring must repeat its first vertex at the
        ' end: the square (0,0),(1,0),(1,1),(0,1),(0,0) gives 2/2 = 1.
        Return Enumerable.Range(0, pRing.Length - 1).Sum(Function(i) pRing(i)(0) * pRing(i + 1)(1) - pRing(i + 1)(0) * pRing(i)(1)) / 2
    End Function

    ''' <summary>Runs pAction, closing every message box it shows; returns their titles.</summary>
    Public Function ClosingBoxes(ByVal pAction As Action) As List(Of String)
        Dim sTitles As New List(Of String)
        Dim pTimer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler pTimer.Tick, Sub()
                                    ' The Forms timer only ticks while a message loop runs, such
                                    ' as a modal dialog inside pAction; forms of type frmRun are
                                    ' left open.
                                    For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(g) Not TypeOf g Is frmRun).ToList()
                                        sTitles.Add(f.Text) : f.Close()
                                    Next
                                End Sub
        pTimer.Start()
        pAction()
        pTimer.Dispose()
        Return sTitles
    End Function
End Module
