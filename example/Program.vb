''' <summary>
''' Plays the host: creates the stand-in application, starts the add-in as ArcMap would, builds a
''' polygon ZTin from five points with the progress window and prints each triangle with its z.
''' </summary>
Module Program
    Sub Main()
        Dim pExtension As ESRI.ArcGIS.esriSystem.IExtension = New VelriVan.AddinExtension
        pExtension.Startup(New ESRI.ArcGIS.ArcMapUI.MxApplication)
        Dim sIn As String = Path.Combine(Path.GetTempPath(), "example_points.bin")
        Dim sOut As String = Path.Combine(Path.GetTempPath(), "example_tin.bin")
        Dim dPoints As Double(,) = {{0, 0, 10}, {100, 0, 12}, {100, 100, 15}, {0, 100, 11}, {50, 50, 30}}
        Using pWriter As New BinaryWriter(File.Create(sIn))
            ' Writes a points file (shape type 1) with one record per row of dPoints. Each record
            ' has id i + 1, tag 0, one part of one point, then x, y, z and pType 0.
            pWriter.Write(1)
            pWriter.Write(dPoints.GetLength(0))
            For i As Integer = 0 To dPoints.GetLength(0) - 1
                For Each iValue As Integer In {i + 1, 0, 1, 1}
                    pWriter.Write(iValue)
                Next
                For j As Integer = 0 To 2
                    pWriter.Write(dPoints(i, j))
                Next
                pWriter.Write(0)
            Next
        End Using
        ' The check below treats -1 as success; any other value is printed and the output file is
        ' not read.
        Dim iRet As Integer = PelmeZo.runTIN.tiCreatePolygonZTin(sIn, sOut, 0.001, True, 0)
        Console.WriteLine("tiCreatePolygonZTin returned " & iRet)
        If iRet = -1 Then
            Using pReader As New BinaryReader(File.OpenRead(sOut))
                ' Skips the shape type; the record count read next bounds the loop.
                pReader.ReadInt32()
                For i As Integer = 1 To pReader.ReadInt32()
                    Dim sLine As String = "triangle " & pReader.ReadInt32() & ":"
                    ' Skips the tag and the part count, so only the first part of each record is
                    ' read.
                    pReader.ReadInt32()
                    pReader.ReadInt32()
                    For k As Integer = 1 To pReader.ReadInt32()
                        sLine &= String.Format(Globalization.CultureInfo.InvariantCulture, " ({0}, {1}, z {2})", pReader.ReadDouble(), pReader.ReadDouble(), pReader.ReadDouble())
                        ' Drops each point's pType, which follows its x, y and z.
                        pReader.ReadInt32()
                    Next
                    Console.WriteLine(sLine)
                Next
            End Using
        End If
        ' Shuts down the extension started at the top of Main.
        pExtension.Shutdown()
    End Sub
End Module
