' MapGraphicTools on the stand-in ArcMap, started through the add-in's extension as ArcMap would.
Public Class HostTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh application and
    ''' extension, started in New and shut down in Dispose.
    ''' </summary>
    Private ReadOnly pApp As New MxApplication, pExt As New AddinExtension
    ''' <summary>
    ''' These initialisers read pApp and pDoc, so they must stay declared after them.
    ''' </summary>
    Private ReadOnly pDoc As MxDocument = pApp.Document, pMap As Map = pDoc.FocusMap, pLayout As PageLayout = pDoc.PageLayout

    Public Sub New()
        pExt.Startup(pApp)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        pExt.Shutdown()
    End Sub

    ''' <summary>
    ''' Builds a polyline or polygon from x, y pairs; z stays 0.
    ''' </summary>
    Private Shared Function Shape(Of T As {PointSet, New})(ParamArray xy() As Double) As T
        Dim pShape As New T
        For i As Integer = 0 To xy.Length - 1 Step 2
            pShape.AddPoint(New Point With {.X = xy(i), .Y = xy(i + 1)})
        Next
        Return pShape
    End Function
    Private Function AddLine(ByVal pView As View, ByVal sName As String, ByVal x As Double) As IElement
        ' The line runs from (x,0) to (x+1,1), so its box is x to x+1 by 0 to 1.
        Dim pEl As New LineElement With {.Name = sName, .Geometry = Shape(Of Polyline)(x, 0, x + 1, 1)}
        pView.AddElement(pEl, 0)
        Return pEl
    End Function
    Private Shared Sub AssertBox(ByVal pEnv As IEnvelope, ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
        ' Rounding to 9 places absorbs floating-point error from ratio expansions.
        Assert.Equal({x0, y0, x1, y1}, {pEnv.XMin, pEnv.YMin, pEnv.XMax, pEnv.YMax}.Select(Function(d) Math.Round(d, 9)))
    End Sub

    <Fact> Public Sub DrawsGraphicsWithDefaultSymbols()
        ET_DrawPolylineGraphic(Shape(Of Polyline)(0, 0, 4, 2), "pl")
        ET_DrawPolygonGraphic(Shape(Of Polygon)(1, 1, 3, 1, 3, 5, 1, 1), "pg")
        ET_DrawPoint(New Point With {.X = 7, .Y = 8}, "pt")
        Dim pLn As LineElement = pMap.Elements(0), pPg As PolygonElement = pMap.Elements(1), pPt As MarkerElement = pMap.Elements(2)
        Assert.Equal({"pl", "pg", "pt"}, {pLn.Name, pPg.Name, pPt.Name})
        Assert.Same(pDoc.LineSymbol, pLn.Symbol)
        Assert.Same(pDoc.FillSymbol, pPg.Symbol)
        Assert.Same(pDoc.MarkerSymbol, pPt.Symbol)
        ' Line and polygon redraw their own envelopes; the point redraws the map's whole extent
        ' object.
        AssertBox(pMap.Redrawn(0), 0, 0, 4, 2)
        AssertBox(pMap.Redrawn(1), 1, 1, 3, 5)
        Assert.Same(pMap.Extent, pMap.Redrawn(2))
        ' Text goes into the group only.
        Dim pGroup As New GroupElement, pSym As New ESRI.ArcGIS.Display.TextSymbol
        ET_DrawText1(New Point, "hello", False, "tx", pSym, pGroup)
        Dim pTx As TextElement = pGroup.Element(0)
        Assert.Equal({"hello", "tx"}, {pTx.Text, pTx.Name})
        Assert.Same(pSym, pTx.Symbol)
        ' Still three: drawing text added nothing to the map or the layout.
        Assert.Equal(3, pMap.Elements.Count + pLayout.Elements.Count)
    End Sub

    <Fact> Public Sub DefaultSymbolsByKind()
        Assert.Same(pDoc.MarkerSymbol, ET_GetDefaultSymbol("MARKER"))
        ' Upper-case MARKER finds the marker symbol, while lower-case line gives Nothing.
        Assert.Null(ET_GetDefaultSymbol("line"))
    End Sub

    <Fact> Public Sub DeletesGraphicsByName()
        AddLine(pMap, "x", 0) : AddLine(pMap, "x", 5) : AddLine(pMap, "x", 9) : Dim pKeep = AddLine(pMap, "y", 2)
        ' With the last argument True only one of the three "x" lines goes, the one starting at 0.
        ETN_DeleteGraphicElements("x", True, True)
        Assert.Equal(3, pMap.Elements.Count)
        AssertBox(pMap.Redrawn(0), 0, 0, 1, 1)
        ' Without bLast every match goes, also two in a row.
        ETN_DeleteGraphicElements("x", True)
        Assert.Equal({pKeep}, pMap.Elements)
        ' The two removed lines, 5 to 6 and 9 to 10, redraw as one box from 5 to 10.
        AssertBox(pMap.Redrawn(1), 5, 0, 10, 1)
        AddLine(pLayout, "x", 3)
        ' False targets the layout instead of the map, so the map's "y" line stays.
        ETN_DeleteGraphicElements("x", False)
        Assert.Empty(pLayout.Elements)
        Assert.Single(pMap.Elements)
        AssertBox(pLayout.Redrawn(0), 3, 0, 4, 1)
    End Sub

    <Fact> Public Sub GroupsGraphicsByName()
        Dim pA = AddLine(pLayout, "a", 0)
        AddLine(pLayout, "b", 4)
        Dim pC = AddLine(pLayout, "c", 8)
        ' a and b are replaced by one group named with "_gr" appended, placed after c and holding
        ' copies of a and b in that order.
        ET_GroupGraphicsByName("route", New List(Of String) From {"a", "b"}, False)
        Assert.Equal(2, pLayout.Elements.Count)
        Assert.Same(pC, pLayout.Elements(0))
        Dim pGroup As GroupElement = pLayout.Elements(1)
        Assert.Equal("route_gr", pGroup.Name)
        Assert.Equal(2, pGroup.ElementCount)
        Assert.NotSame(pA, pGroup.Element(0))
        Assert.Equal("b", CType(pGroup.Element(1), IElementProperties).Name)
        AssertBox(pLayout.Redrawn(0), 0, 0, 5, 1)
    End Sub

    <Fact> Public Sub SelectsAndCountsGraphics()
        AddLine(pMap, "a", 0) : AddLine(pMap, "b", 4)
        pMap.AddElement(New MarkerElement With {.Name = "a", .Geometry = New Point With {.X = 2, .Y = 3}}, 0)
        ' Only line elements count, so the marker also named a is not selected.
        Assert.Equal(1, ET_SelectGraphicsByName("a", C_Const_Line, "SELECT"))
        ' 1 by 1 grows by 1.2 around its centre.
        AssertBox(pMap.Redrawn(0), -0.1, -0.1, 1.1, 1.1)
        ' A blank name selects all three elements.
        Assert.Equal(3, ET_SelectGraphicsByName(" ", C_Const_All, "SELECT"))
        Assert.Equal(3, ET_CountSelectedGraphics())
        ' Only the marker named "a" is unselected; both lines stay selected.
        Assert.Equal(2, ET_SelectGraphicsByName("a", C_Const_Point, "UNSELECT"))
        Assert.Equal(2, ET_CountSelectedGraphics())
        ' The redraw box covers all three elements, marker included: 0 to 5 by 0 to 3 grown by 1.2
        ' gives 0.5 and 0.3 on each side.
        AssertBox(pMap.Redrawn(2), -0.5, -0.3, 5.5, 3.3)
        Assert.Equal(0, ET_SelectGraphicsByName("", C_Const_All, "UNSELECT"))
        Assert.Equal(0, ET_SelectGraphicsByName("", "POLYGON", "SELECT"))
        ' Five calls give four redraws, so one of the last two calls redraws nothing.
        Assert.Equal(4, pMap.Redrawn.Count)
    End Sub

    <Fact> Public Sub GroupsAndDeletesSelectedGraphics()
        Assert.False(ET_GroupSelectedGraphics())
        Assert.False(ET_DeleteSelectedGraphics())
        Dim pA = AddLine(pMap, "a", 0), pB = AddLine(pMap, "b", 4), pC = AddLine(pMap, "c", 8)
        pMap.SelectElement(pA) : pMap.SelectElement(pC)
        Assert.True(ET_GroupSelectedGraphics())
        Assert.Equal(2, pMap.Elements.Count)
        Assert.Equal(2, CType(pMap.Elements(1), IGroupElement).ElementCount)
        ' The group of a and c goes last and redraws 0 to 9; b stays ungrouped.
        AssertBox(pMap.Redrawn(0), 0, 0, 9, 1)
        pMap.SelectElement(pB) : pMap.SelectElement(pMap.Elements(1))
        Assert.True(ET_DeleteSelectedGraphics())
        Assert.Empty(pMap.Elements)
        Assert.Equal(0, ET_CountSelectedGraphics())
        ' Deleting redraws with Nothing rather than a box.
        Assert.Null(pMap.Redrawn(1))
    End Sub

    <Fact> Public Sub SuitsEditLayerByKindAndSelection()
        ' With no current edit layer nothing suits.
        Assert.False(ET_IsSuitableAll(C_Const_Layer_Line))
        Dim pFc As New ESRI.ArcGIS.Geodatabase.FeatureClass, pLayer As New FeatureLayer With {.FeatureClass = pFc}
        pApp.Editor.CurrentLayer = pLayer
        pMap.AddLayer(New FeatureLayer) : pMap.AddLayer(pLayer)
        Dim sAll = {C_Const_Layer_Line, C_Const_Layer_Polygon, C_Const_Layer_Point, C_Const_Layer_Point_And_Line, C_Const_Layer_Auswahl_Multi_Point_Line_Polygon,
            C_Const_Layer_Selected_Line, C_Const_Layer_Selected_Polygon, C_Const_Layer_Selected_Point, C_Const_Layer_Selected_Multi_Point,
            C_Const_Layer_Multipoint, C_Const_Layer_Selected_Multi_Point_Line_Polygon, "other"}
        ' Per shape type and selection count: which of sAll suit, as 1 and 0.
        For Each c In {({3, 0, "100110000000"}), ({3, 2, "100111001110"}), ({4, 2, "010110101010"}), ({1, 2, "001010010110"})}
            pFc.ShapeType = c(0)
            CType(pLayer.SelectionSet, ESRI.ArcGIS.Geodatabase.SelectionSet).Count = c(1)
            Assert.Equal(c(2), String.Concat(sAll.Select(Function(s) If(ET_IsSuitableAll(s), "1", "0"))))
        Next
    End Sub

    <Fact> Public Sub DesktopRectangleFromX()
        Dim pRect As ScreenRectangle
        ' Window handle 0 gives a return of 1 and a rectangle with positive right and bottom
        ' edges.
        Assert.Equal(1, WindowApi.GetWindowRect(0, pRect))
        Assert.True(pRect.Right > 0 AndAlso pRect.Bottom > 0)
    End Sub

    <Fact> Public Sub ErrorShowsMessageBox()
        Dim sTitles As New List(Of String)
        ' This timer closes every open form, unlike ClosingBoxes, which spares frmRun.
        Dim pTimer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler pTimer.Tick, Sub()
                                    For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                        sTitles.Add(f.Text) : f.Close()
                                    Next
                                End Sub
        pTimer.Start()
        ' With a Nothing symbol and group the call shows one box titled DrawText1 and adds no
        ' element to the map.
        ET_DrawText1(New Point With {.X = 1, .Y = 2}, "t", True, "none", Nothing, Nothing)
        pTimer.Dispose()
        Assert.Equal({"DrawText1"}, sTitles)
        Assert.Empty(pMap.Elements)
    End Sub
End Class
