' Draws default-symbol line, polygon and marker graphics in the focus map, and deletes, groups,
' selects and counts graphic elements in the focus map or page layout by name, by element type or
' by the current selection. It also checks the editor's current layer against a requested geometry
' type. The module keeps no fields, so each routine fetches the document anew from
' AppHost.Application and shares nothing with the others between calls. The draw routines get
' their symbols from ET_GetDefaultSymbol and set IElementProperties.Name so that
' ETN_DeleteGraphicElements, ET_GroupGraphicsByName and ET_SelectGraphicsByName can find those
' elements later by name. Most changes end with a PartialRefresh of the graphics phase over the
' affected envelope, while ET_DeleteSelectedGraphics redraws the whole view.
Namespace VelriVan
''' <summary>
''' All helpers here read the document from AppHost.Application. Errors are shown in a dialog and not
''' rethrown, so functions return False, 0 or Nothing instead of throwing.
''' </summary>
Module MapGraphicTools

    ''' <summary>Draws graphic elements of a polyline on the screen.</summary>
    ''' <remarks></remarks>
    Public Sub ET_DrawPolylineGraphic(ByVal pPl As ESRI.ArcGIS.Geometry.IPolyline, Optional ByVal sName As String = "")
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pEl As ESRI.ArcGIS.Carto.IElement
        Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pLnEl As ESRI.ArcGIS.Carto.ILineElement
        Dim pScreendisplay As ESRI.ArcGIS.Display.IScreenDisplay

        Try
            ' ET_GetDefaultSymbol matches its type string exactly against "MARKER", "LINE" and
            ' "POLYGON", so this upper-case literal is required; any other text would give Nothing
            ' as the symbol.
            Dim pLnSym As ESRI.ArcGIS.Display.ILineSymbol = ET_GetDefaultSymbol("LINE") ' Din Settings

            ' The null-conditional read keeps a Nothing polyline from throwing here. pEnv is then
            ' Nothing and the If below skips all drawing, so such a call changes nothing.
            Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope = pPl?.Envelope

            ' The view and the container are both cast from the same focus map: IActiveView drives
            ' the redraw and IGraphicsContainer holds the new element.
            Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap
            Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pMxDoc.FocusMap

            If Not pPl Is Nothing Then
                ' The element is reached through ILineElement for the symbol, IElement for the
                ' geometry and IElementProperties for the name, all on the same LineElement
                ' object.
                pLnEl = New ESRI.ArcGIS.Carto.LineElement
                pLnEl.Symbol = pLnSym
                pEl = pLnEl
                pEl.Geometry = pPl

                pElProp = pLnEl
                ' ETN_DeleteGraphicElements, ET_GroupGraphicsByName and ET_SelectGraphicsByName
                ' match this name later. Every element drawn with the default empty name shares
                ' that name, so a delete by name treats all such elements as one set.
                pElProp.Name = sName

                pGraphicsContainer.AddElement(pEl, 0)
                ' Only the graphics phase inside the polyline's envelope is redrawn, so the new
                ' line appears without a full map redraw.
                pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)
            End If

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "Draw path graphic", False)
        Finally
            ' The document reference taken at the start goes to WindowApi.ReleaseComObject whether
            ' drawing succeeded or failed. The locals set to Nothing afterwards only drop managed
            ' references.
            WindowApi.ReleaseComObject(pMxDoc)
            pScreendisplay = Nothing
            pEl = Nothing
            pLnEl = Nothing
            pElProp = Nothing
        End Try
    End Sub

    ''' <summary>Draws graphic elements of a polygon on the screen.</summary>
    ''' <remarks></remarks>
    Public Sub ET_DrawPolygonGraphic(ByVal pPolygon As ESRI.ArcGIS.Geometry.IPolygon, Optional ByVal sName As String = "")
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pEl As ESRI.ArcGIS.Carto.IElement
        Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pFillShpEl As ESRI.ArcGIS.Carto.IFillShapeElement
        Dim pScreendisplay As ESRI.ArcGIS.Display.IScreenDisplay

        Try
            ' A Nothing polygon gives a Nothing envelope here instead of an exception, and the If
            ' below then skips drawing.
            Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope = pPolygon?.Envelope

            ' The default fill symbol comes back as ISymbol and is assigned to IFillSymbol, which
            ' the fill-shape element below expects.
            Dim pFillSym As ESRI.ArcGIS.Display.IFillSymbol = ET_GetDefaultSymbol("POLYGON")

            Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap
            Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pMxDoc.FocusMap

            If Not pPolygon Is Nothing Then
                ' A PolygonElement is used through IFillShapeElement so that the fill symbol can
                ' be set. The same object is then reached through IElement and IElementProperties
                ' for its geometry and name.
                pFillShpEl = New ESRI.ArcGIS.Carto.PolygonElement
                pFillShpEl.Symbol = pFillSym
                pEl = pFillShpEl
                pEl.Geometry = pPolygon

                pElProp = pFillShpEl
                pElProp.Name = sName

                pGraphicsContainer.AddElement(pEl, 0)
                ' The redraw covers only the polygon's envelope in the graphics phase.
                pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)
            End If

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "Draw poygon graphic", False)
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            pScreendisplay = Nothing
            pEl = Nothing
            pFillShpEl = Nothing
            pElProp = Nothing
        End Try
    End Sub

    ''' <summary>Draws graphic elements of a point on the screen.</summary>
    ''' <remarks></remarks>
    Public Sub ET_DrawPoint(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, Optional ByVal sName As String = "")
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pEl As ESRI.ArcGIS.Carto.IElement
        Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pMrkEl As ESRI.ArcGIS.Carto.IMarkerElement

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document
        Dim pRgbColor As ESRI.ArcGIS.Display.IRgbColor
        Dim pScreendisplay As ESRI.ArcGIS.Display.IScreenDisplay

        Try

            ' The default marker symbol is fetched before the Nothing check, so it is read even
            ' when no point is drawn.
            Dim pMrkSym As ESRI.ArcGIS.Display.IMarkerSymbol = ET_GetDefaultSymbol("MARKER")

            pActiveView = pMxDoc.FocusMap

            pGraphicsContainer = pMxDoc.FocusMap

            If Not pPoint Is Nothing Then
                ' The redraw area is the map's whole visible extent, not the point's envelope. A
                ' point's envelope has no width or height and would not cover the drawn marker
                ' symbol.
                pEnv = pActiveView.Extent


                pMrkEl = New ESRI.ArcGIS.Carto.MarkerElement
                pMrkEl.Symbol = pMrkSym
                pEl = pMrkEl
                pEl.Geometry = pPoint
                pElProp = pMrkEl
                pElProp.Name = sName

                ' The marker goes into the focus map's graphics container, the same container that
                ' ETN_DeleteGraphicElements searches when bMap is True.
                pGraphicsContainer.AddElement(pEl, 0)
                pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)
            End If

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "Draw point", False)
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            pActiveView = Nothing
            pScreendisplay = Nothing
            pRgbColor = Nothing
            pGraphicsContainer = Nothing
            pEl = Nothing
            pMrkEl = Nothing
            pEnv = Nothing
            pElProp = Nothing
        End Try
    End Sub

    ''' <summary>Deletes all graphic elements with a given name.</summary>
    ''' <remarks></remarks>
    Public Sub ETN_DeleteGraphicElements(ByVal sElName As String, _
                                         ByVal bMap As Boolean, Optional ByVal bLast As Boolean = False)

        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pScreen As ESRI.ArcGIS.Display.IDisplay
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pElem As ESRI.ArcGIS.Carto.IElement
        Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope

        Try

            ' bMap chooses between the focus map's data-frame graphics and the page layout's
            ' graphics. The chosen object serves both as the view to redraw and as the container
            ' to search.
            If bMap = True Then
                pActiveView = pMxDoc.FocusMap
                pGraphicsContainer = pMxDoc.FocusMap
            Else
                pActiveView = pMxDoc.PageLayout
                pGraphicsContainer = pMxDoc.PageLayout
            End If

            ' The screen display is needed by QueryBounds below, which measures an element as it
            ' is drawn, symbol included.
            pScreen = pActiveView.ScreenDisplay

            ' Reset restarts the container's enumeration, so Next begins with the first element.
            pGraphicsContainer.Reset()
            pElem = pGraphicsContainer.Next
            ' pEnv starts empty and grows by union with the bounds of each deleted element. If
            ' nothing matches, it stays empty.
            pEnv = New ESRI.ArcGIS.Geometry.Envelope
            Dim pEnv2 As ESRI.ArcGIS.Geometry.IEnvelope
            Dim i As Long = 0
            Dim bDeleted As Boolean = False

            Do Until pElem Is Nothing
                i = i + 1
                pElProp = pElem
                If pElProp.Name = sElName Then
                    ' With bLast set, only the first element in enumeration order that has the
                    ' name is deleted, and bDeleted blocks every later match. Its redraw area
                    ' comes from the geometry envelope alone, not from the drawn symbol bounds.
                    If bLast = True Then
                        If bDeleted = False Then
                            pEnv.Union(pElem.Geometry.Envelope)
                            pGraphicsContainer.DeleteElement(pElem)
                            bDeleted = True
                        End If
                    Else
                        ' Without bLast, every element with the name is deleted, and the redraw
                        ' area grows by each one's drawn bounds. For example, matches spanning x 0
                        ' to 10 and x 20 to 30 give an area spanning 0 to 30.
                        pEnv2 = New ESRI.ArcGIS.Geometry.Envelope
                        pElem.QueryBounds(pScreen, pEnv2)
                        pEnv.Union(pEnv2)
                        pGraphicsContainer.DeleteElement(pElem)
                    End If
                End If
                pElem = pGraphicsContainer.Next
            Loop

            If sElName = et_constants.C_Const_Graphic_Name_BearingMarker Then
                pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)
                Exit Sub
            End If
            ' The redraw covers the union of the removed elements' bounds in the graphics phase of
            ' the chosen view.
            pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "DeleteGraphicElements", False)
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            pActiveView = Nothing
            pGraphicsContainer = Nothing
            pElem = Nothing
            pEnv = Nothing
            pElProp = Nothing
        End Try
    End Sub

    ''' <summary>Checks whether the current edit layer suits the given layer type.</summary>
    ''' <remarks></remarks>
    Public Function ET_IsSuitableAll(ByVal sTyp As String) As Boolean
        ' The editor extension is looked up by this class ID and used through IEditor and
        ' IEditLayers. Its CurrentLayer is the layer that new edits target.
        Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
        Dim bRes As Boolean = False
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor
        Dim pEdLayers As ESRI.ArcGIS.Editor.IEditLayers
        Dim pFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Try

            pUID.Value = "{265E23D4-2770-11D2-9FD9-0000F8777DE0}" '   Editor

            pEditor = pApp.FindExtensionByCLSID(pUID)
            pEdLayers = pEditor
            pFeatLayer = pEdLayers.CurrentLayer
            ' If there is no current edit layer, or the layer has no feature class, the function
            ' returns False without showing a dialog.
            If pFeatLayer Is Nothing Then
                Return False
            End If
            pFeatCls = pFeatLayer.FeatureClass
            If pFeatCls Is Nothing Then
                Return False
            End If

            ' An sTyp that matches no case leaves bRes False. The Selected cases need both the
            ' shape type and a True result from WindowApi.HasSelectedFeatures for the feature class.
            Select Case sTyp
                Case et_constants.C_Const_Layer_Line
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        bRes = True
                    End If
                Case et_constants.C_Const_Layer_Polygon
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        bRes = True
                    End If
                ' This case accepts polygon or polyline classes, but not point classes, and needs
                ' no selection.
                Case et_constants.C_Const_Layer_Point_And_Line
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Or _
                        pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        bRes = True
                    End If
                Case et_constants.C_Const_Layer_Point
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                        bRes = True
                    End If
                ' Any feature class passes here, whatever its shape type.
                Case et_constants.C_Const_Layer_Auswahl_Multi_Point_Line_Polygon
                    bRes = True
                Case et_constants.C_Const_Layer_Selected_Line
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        If WindowApi.HasSelectedFeatures(pFeatCls) = True Then
                            bRes = True
                        End If
                    End If
                Case et_constants.C_Const_Layer_Selected_Polygon
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        If WindowApi.HasSelectedFeatures(pFeatCls) = True Then
                            bRes = True
                        End If
                    End If
                ' Polygon or polyline classes pass only when they have a selection.
                Case et_constants.C_Const_Layer_Selected_Multi_Point
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Or _
                       pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        If WindowApi.HasSelectedFeatures(pFeatCls) = True Then
                            bRes = True
                        End If
                    End If
                ' Point or polyline classes pass only when they have a selection.
                Case et_constants.C_Const_Layer_Multipoint
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Or _
                       pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        If WindowApi.HasSelectedFeatures(pFeatCls) = True Then
                            bRes = True
                        End If
                    End If
                Case et_constants.C_Const_Layer_Selected_Point
                    If pFeatCls.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                        If WindowApi.HasSelectedFeatures(pFeatCls) = True Then
                            bRes = True
                        End If
                    End If
                ' Any shape type passes, provided the class has at least one selected feature.
                Case et_constants.C_Const_Layer_Selected_Multi_Point_Line_Polygon
                    If WindowApi.HasSelectedFeatures(pFeatCls) = True Then
                        bRes = True
                    End If
            End Select
            Return bRes
        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "IsSuitableAll", False)
            ' After an exception the dialog is shown and False is returned, the same as for an
            ' unsuitable layer.
            Return False
        Finally
            pEditor = Nothing
            pFeatLayer = Nothing
            pFeatCls = Nothing
            pEdLayers = Nothing
        End Try
    End Function

    ''' <summary>Draws a text element in the current map or layout.</summary>
    ''' <remarks></remarks>
    Public Sub ET_DrawText1(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                            ByVal sText As String, _
                            ByVal bMap As Boolean, _
                            ByVal sName As String, _
                            ByVal pTextSymbol As ESRI.ArcGIS.Display.ITextSymbol, _
                            ByVal pGroupEl As ESRI.ArcGIS.Carto.IGroupElement)
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer

        Try
            ' The text element gets its point, symbol and text before it is named and put into the
            ' group.
            Dim pTextElement As ESRI.ArcGIS.Carto.ITextElement = New ESRI.ArcGIS.Carto.TextElement
            Dim pElement As ESRI.ArcGIS.Carto.IElement = pTextElement
            pElement.Geometry = pPoint
            pTextElement.Symbol = pTextSymbol
            pTextElement.Text = sText

            If bMap = True Then
                pActiveView = pMxDoc.FocusMap
                pGraphicsContainer = pMxDoc.FocusMap
            Else
                pActiveView = pMxDoc.PageLayout
                pGraphicsContainer = pMxDoc.PageLayout
            End If

            Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties = pTextElement
            pElProp.Name = sName

            ' The element goes only into pGroupEl. Nothing here adds it to the map or layout or
            ' redraws the view, so it is not drawn until the group itself is added to a graphics
            ' container and refreshed. A Nothing group throws here, and the error goes to the
            ' dialog.
            pGroupEl.AddElement(pElement)

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "DrawText1", False)
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            pActiveView = Nothing
            pGraphicsContainer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Moves every element of the map or layout whose name is in grNames into one new group element
    ''' named sElName plus "_gr", so "Route" becomes "Route_gr". Each matching element is cloned
    ''' into the group and the original is deleted from the container.
    ''' </summary>
    Public Sub ET_GroupGraphicsByName(ByVal sElName As String, ByVal grNames As System.Collections.Generic.List(Of String), ByVal bMap As Boolean)

        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pElem As ESRI.ArcGIS.Carto.IElement
        Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope

        Try

            If bMap = True Then
                pActiveView = pMxDoc.FocusMap
                pGraphicsContainer = pMxDoc.FocusMap
            Else
                pActiveView = pMxDoc.PageLayout
                pGraphicsContainer = pMxDoc.PageLayout
            End If

            ' Reset restarts the enumeration so the scan below visits the container from its first
            ' element.
            pGraphicsContainer.Reset()
            pElem = pGraphicsContainer.Next
            pEnv = New ESRI.ArcGIS.Geometry.Envelope
            Dim i As Integer = 0
            Dim pGEl As ESRI.ArcGIS.Carto.IGroupElement = New ESRI.ArcGIS.Carto.GroupElement
            Dim pClone As ESRI.ArcGIS.esriSystem.IClone
            Dim pElem2 As ESRI.ArcGIS.Carto.IElement

            Do Until pElem Is Nothing
                i = i + 1
                pElProp = pElem
                ' grNames.Contains compares names exactly. A Nothing list throws here as soon as
                ' the container holds an element.
                If grNames.Contains(pElProp.Name) Then
                    pClone = pElem
                    ' The clone, not the original, goes into the group, because the original is
                    ' deleted from the container straight afterwards.
                    pElem2 = pClone.Clone()
                    pGEl.AddElement(pElem2)
                    ' The redraw area is built from geometry envelopes, so symbol parts that reach
                    ' beyond a geometry fall outside it.
                    pEnv.Union(pElem.Geometry.Envelope)
                    pGraphicsContainer.DeleteElement(pElem)
                End If
                pElem = pGraphicsContainer.Next
            Loop

            pElProp = pGEl
            pElProp.Name = sElName & "_gr"

            ' The group is added even when no name matched, which leaves an empty group carrying
            ' the _gr name.
            pGraphicsContainer.AddElement(pGEl, 0)

            ' One partial redraw over all moved elements' envelopes replaces the per-element
            ' updates.
            pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "Ransect line", False)
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            pActiveView = Nothing
            pGraphicsContainer = Nothing
            pElem = Nothing
            pEnv = Nothing
            pElProp = Nothing
        End Try
    End Sub

    ''' <summary>Returns the document's default symbol of the given type.</summary>
    ''' <param name="sType">Symbol type: marker, line or polygon.</param>
    ''' <returns>The default symbol, or Nothing.</returns>
    ''' <remarks></remarks>
    Public Function ET_GetDefaultSymbol(ByVal sType As String) As ESRI.ArcGIS.Display.ISymbol
        Dim pSymb As ESRI.ArcGIS.Display.ISymbol = Nothing
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApp.Document

        Try
            ' The document is read through IBasicDocumentDefaultSymbols, which holds its default
            ' marker, line and fill symbols.
            Dim pBasicDoc As ESRI.ArcGIS.ArcMapUI.IBasicDocumentDefaultSymbols = pMxDoc

            ' Matching is exact. Lower case or any other string leaves pSymb as Nothing, which is
            ' returned without a dialog.
            Select Case sType
                Case "MARKER"
                    pSymb = pBasicDoc.MarkerSymbol
                Case "LINE"
                    pSymb = pBasicDoc.LineSymbol
                Case "POLYGON"
                    pSymb = pBasicDoc.FillSymbol
            End Select

            Return pSymb

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "GetDefaultSymbol", False)
            Return Nothing
        Finally
            ' Here the document reference is only cleared rather than passed to
            ' WindowApi.ReleaseComObject, unlike in the other routines.
            pMxDoc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the focus map's selected graphics with one unnamed group holding clones of them.
    ''' Returns True after grouping, and False when nothing is selected or an error occurs.
    ''' </summary>
    Public Function ET_GroupSelectedGraphics() As Boolean
        Dim pApplication As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApplication.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pScreen As ESRI.ArcGIS.Display.IScreenDisplay
        Dim pGraphicsContainerSelect As ESRI.ArcGIS.Carto.IGraphicsContainerSelect
        Dim pElement As ESRI.ArcGIS.Carto.IElement
        Dim pGeo As ESRI.ArcGIS.Geometry.IGeometry
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope

        Try

            pActiveView = pMap
            pScreen = pActiveView.ScreenDisplay
            Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pMap
            pGraphicsContainerSelect = pMap
            Dim pClone As ESRI.ArcGIS.esriSystem.IClone
            Dim pElement2 As ESRI.ArcGIS.Carto.IElement
            Dim pGr As ESRI.ArcGIS.Carto.IGroupElement = New ESRI.ArcGIS.Carto.GroupElement

            Dim lResCount As Long = pGraphicsContainerSelect.ElementSelectionCount

            ' An empty selection returns False before anything in the container changes.
            If lResCount = 0 Then
                ET_GroupSelectedGraphics = False
                Exit Function
            End If

            ' The selection bounds are read before any element is deleted, and this area is what
            ' gets redrawn once the group replaces the elements.
            pEnv = pGraphicsContainerSelect.SelectionBounds(pScreen)

            Dim i As Long

            For i = 0 To lResCount - 1
                ' Each pass reads index 0, so the loop depends on DeleteElement taking the element
                ' out of the selection and moving the next one to index 0. With 3 selected
                ' elements A, B and C, the passes delete A, then B, then C.
                pElement = pGraphicsContainerSelect.SelectedElement(0)
                pClone = pElement
                pElement2 = pClone.Clone
                pGr.AddElement(pElement2)
                pGraphicsContainer.DeleteElement(pElement)
            Next

            ' The new group is neither named nor selected, so the by-name routines only find it by
            ' an empty name.
            pGraphicsContainer.AddElement(pGr, 0)

            pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnv)

            ET_GroupSelectedGraphics = True

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "GroupSelectedGraphics", False)
            Return False
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            WindowApi.ReleaseComObject(pMap)
            pActiveView = Nothing
            pScreen = Nothing
            pGraphicsContainerSelect = Nothing
            pElement = Nothing
            pGeo = Nothing
            pEnv = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deletes every selected graphic in the focus map and redraws the whole view. Returns True
    ''' after deleting, and False for an empty selection or an error.
    ''' </summary>
    Public Function ET_DeleteSelectedGraphics() As Boolean
        Dim pApplication As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApplication.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pScreen As ESRI.ArcGIS.Display.IScreenDisplay
        Dim pGraphicsContainerSelect As ESRI.ArcGIS.Carto.IGraphicsContainerSelect
        Dim pElement As ESRI.ArcGIS.Carto.IElement
        Dim pGeo As ESRI.ArcGIS.Geometry.IGeometry
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope

        Try
            pActiveView = pMap
            pScreen = pActiveView.ScreenDisplay
            Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pMap
            pGraphicsContainerSelect = pMap

            Dim lResCount As Long = pGraphicsContainerSelect.ElementSelectionCount

            ' An empty selection returns False without deleting or redrawing anything.
            If lResCount = 0 Then
                ET_DeleteSelectedGraphics = False
                Exit Function
            End If

            pEnv = pGraphicsContainerSelect.SelectionBounds(pScreen)

            Dim i As Long
            For i = 0 To lResCount - 1
                ' As in ET_GroupSelectedGraphics, index 0 is read on every pass, so each deletion
                ' has to move the next selected element to that index.
                pElement = pGraphicsContainerSelect.SelectedElement(0)
                pGraphicsContainer.DeleteElement(pElement)
            Next

            pGraphicsContainer = pMap

            ' A full Refresh redraws every phase of the view, not only the graphics.
            pActiveView.Refresh()
            ET_DeleteSelectedGraphics = True
        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "DeleteSelectedGraphics", False)
            Return False
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            WindowApi.ReleaseComObject(pMap)
            pActiveView = Nothing
            pScreen = Nothing
            pGraphicsContainerSelect = Nothing
            pElement = Nothing
            pGeo = Nothing
            pEnv = Nothing
        End Try
    End Function
    ''' <summary>Selects or unselects the graphic elements of a given type and, if given, a given name.
    ''' </summary>
    ''' <param name="sElName">Name of graphic elements to be (un-)selected.</param>
    ''' <returns>Number of selected elements.</returns>
    Public Function ET_SelectGraphicsByName(ByVal sElName As String, ByVal sType As String, ByVal sSelectOption As String) As Long
        Dim pApplication As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApplication.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pEnvNew As ESRI.ArcGIS.Geometry.IEnvelope = New ESRI.ArcGIS.Geometry.Envelope
        Dim pEnvExisting As ESRI.ArcGIS.Geometry.IEnvelope = New ESRI.ArcGIS.Geometry.Envelope

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pScreen As ESRI.ArcGIS.Display.IScreenDisplay

        Try
            pActiveView = pMap
            pScreen = pActiveView.ScreenDisplay
            Dim pGraphicsContainerSelect As ESRI.ArcGIS.Carto.IGraphicsContainerSelect = pMap
            ' The selection count and bounds from before any change are kept, so the final redraw
            ' also covers elements whose highlight is removed.
            Dim lGrCountExisting As Long = pGraphicsContainerSelect.ElementSelectionCount
            If lGrCountExisting > 0 Then
                pEnvExisting = pGraphicsContainerSelect.SelectionBounds(pScreen)
            End If
            ' UNSELECT with every type and no name clears the whole selection; with a type or a name
            ' it unselects only the matches in the loop. Any other option keeps the existing
            ' selection and adds the matches to it.
            If sSelectOption = "UNSELECT" AndAlso sType = et_constants.C_Const_All AndAlso Len(Trim(sElName)) = 0 Then
                pGraphicsContainerSelect.UnselectAllElements()
            End If
            Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pMap
            pGraphicsContainer.Reset()
            Dim pElement As ESRI.ArcGIS.Carto.IElement = pGraphicsContainer.Next
            Dim pElProp As ESRI.ArcGIS.Carto.IElementProperties
            Dim pFilterElement As Boolean

            Do Until pElement Is Nothing
                pFilterElement = False

                ' sType decides which element interfaces pass the filter, and an unmatched sType
                ' lets nothing pass. POLYGON is matched as a literal here, while the other cases
                ' use et_constants values.
                Select Case sType

                    Case et_constants.C_Const_Pic
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IPictureElement Then pFilterElement = True
                    Case et_constants.C_Const_Ellipse
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IEllipseElement Then pFilterElement = True
                    Case et_constants.C_Const_Circle
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.ICircleElement Then pFilterElement = True
                    Case et_constants.C_Const_Raster
                        ' The raster type matches any group element.
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IGroupElement Then pFilterElement = True
                    Case et_constants.C_Const_Ink
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IInkGraphic Then pFilterElement = True
                    Case et_constants.C_Const_Line
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.ILineElement Then pFilterElement = True
                    Case et_constants.C_Const_Point
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IMarkerElement Then pFilterElement = True
                    Case et_constants.C_Const_Text
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.ITextElement Then pFilterElement = True
                    Case "POLYGON"
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IPolygonElement Then pFilterElement = True
                    Case et_constants.C_Const_Rect
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IRectangleElement Then pFilterElement = True
                    Case et_constants.C_Const_Fill
                        If TypeOf pElement Is ESRI.ArcGIS.Carto.IFillShapeElement Then pFilterElement = True
                    Case et_constants.C_Const_All
                        pFilterElement = True
                End Select

                If pFilterElement = True Then
                    ' A blank or whitespace-only name means no name filter. Otherwise the
                    ' element's name has to equal sElName.
                    If Len(Trim(sElName)) <> 0 Then
                        pElProp = pElement
                        If pElProp.Name = sElName Then
                            ' Only the exact text UNSELECT removes elements from the selection;
                            ' every other option adds them.
                            If sSelectOption = "UNSELECT" Then
                                pGraphicsContainerSelect.UnselectElement(pElement)
                            Else
                                pGraphicsContainerSelect.SelectElement(pElement)
                            End If
                        End If
                    Else
                        If sSelectOption = "UNSELECT" Then
                            pGraphicsContainerSelect.UnselectElement(pElement)
                        Else
                            pGraphicsContainerSelect.SelectElement(pElement)
                        End If
                    End If
                End If

                pElement = pGraphicsContainer.Next

            Loop

            ' The return value is the whole selection after the loop. It includes elements
            ' selected before the call, not only the ones this call added.
            Dim lGrCount As Long = pGraphicsContainerSelect.ElementSelectionCount


            If lGrCount > 0 Then
                pEnvNew = pGraphicsContainerSelect.SelectionBounds(pScreen)
                If lGrCountExisting > 0 Then
                    If pEnvExisting.IsEmpty = False Then
                        ' The old bounds are merged in so that elements dropped from the selection
                        ' are redrawn without their highlight.
                        pEnvNew.Union(pEnvExisting)
                    End If
                End If
                If pEnvNew.IsEmpty = False Then
                    ' Expand with asRatio True scales the width and height by 1.2 about the
                    ' centre, so a 100 by 50 envelope becomes 120 by 60. This leaves a margin
                    ' around the selection in the redraw.
                    pEnvNew.Expand(1.2, 1.2, True)
                    pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnvNew)
                End If
            Else
                ' When nothing is selected afterwards, only the old bounds are redrawn, so the
                ' removed highlights disappear. With no selection before or after, no redraw
                ' happens.
                If lGrCountExisting > 0 Then
                    If pEnvExisting.IsEmpty = False Then
                        pEnvNew = pEnvExisting
                        pEnvNew.Expand(1.2, 1.2, True)
                        pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, pEnvNew)
                    End If
                End If
            End If

            ET_SelectGraphicsByName = lGrCount

        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "SelectGraphicsByName", False)
            ' An exception returns 0 after the dialog, the same value as an empty selection.
            Return 0
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            WindowApi.ReleaseComObject(pMap)
            pActiveView = Nothing
            pScreen = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the number of graphics currently selected in the focus map, the same count that
    ''' ET_GroupSelectedGraphics and ET_DeleteSelectedGraphics check. Returns 0 after the dialog on
    ''' error.
    ''' </summary>
    Public Function ET_CountSelectedGraphics() As Long
        Dim pApplication As ESRI.ArcGIS.Framework.IApplication = AppHost.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pApplication.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap

        Try
            Dim pGraphicsContainerSelect As ESRI.ArcGIS.Carto.IGraphicsContainerSelect = pMap
            Dim lResCount As Long = pGraphicsContainerSelect.ElementSelectionCount
            ET_CountSelectedGraphics = lResCount
        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & WindowApi.VersionText(), "CountSelectedGraphics", False)
            Return 0
        Finally
            WindowApi.ReleaseComObject(pMxDoc)
            WindowApi.ReleaseComObject(pMap)
        End Try

    End Function

End Module
End Namespace
