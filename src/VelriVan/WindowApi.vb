' Window rectangle, error text, COM release, layer selection check.
Namespace VelriVan
Module WindowApi
    ''' <summary>
    ''' Fills lpRect with the window's screen rectangle; a nonzero return means success.
    ''' </summary>
    Friend Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Integer, ByRef lpRect As ScreenRectangle) As Integer

    ''' <summary>
    ''' Starts with a line break so it can be appended below an error message.
    ''' </summary>
    Friend Function VersionText() As String
        Return vbCrLf & ApplicationName & " " & ProductVersion
    End Function

    ''' <summary>
    ''' Skips Nothing and plain .NET objects, for which Marshal.ReleaseComObject would throw.
    ''' </summary>
    Friend Sub ReleaseComObject(ByVal o As Object)
        If o IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(o) Then Runtime.InteropServices.Marshal.ReleaseComObject(o)
    End Sub

    ''' <summary>
    ''' Looks only at the first focus-map layer whose feature class is the same object as pFeatCls;
    ''' if there is no such layer, or on any error (shown in a message box), the result is False.
    ''' </summary>
    Friend Function HasSelectedFeatures(ByVal pFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass) As Boolean
        Try
            Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = AppHost.Application.Document
            Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
            For i As Integer = 0 To pMap.LayerCount - 1
                Dim pFeatLayer = TryCast(pMap.Layer(i), ESRI.ArcGIS.Carto.IFeatureLayer)
                If pFeatLayer IsNot Nothing AndAlso pFeatLayer.FeatureClass Is pFeatCls Then
                    Dim pFeatSel As ESRI.ArcGIS.Carto.IFeatureSelection = pFeatLayer
                    Return pFeatSel.SelectionSet.Count > 0
                End If
            Next
        Catch ex As Exception
            Dialogs.CycleMsgBox(ex.Message & VersionText(), "HasSelectedFeatures", False)
        End Try
        Return False
    End Function
End Module
End Namespace
