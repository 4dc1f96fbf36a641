' Wraps the operations of clsTin and clsTopology in public entry points that each return an
' Integer status. Each entry point follows one pattern: when bP is True it builds a frmRun
' progress form, placed near window hW by GetPlacement. It then creates a worker object and runs a
' build step. A second step, and sometimes more, runs only when the previous result passes a sign
' or -1 test. It then closes the form, and clsTin workers are released. Each worker call receives
' the form, or Nothing when bP is False. Any exception is shown through Dialogs.CycleMsgBox, what
' was created is disposed or released, and 1000098 is returned.
Imports VelriVan

Namespace PelmeZo
Public Module runTIN

    ''' <summary>
    ''' Supplies the desktop handle, as an Integer, that GetPlacement substitutes when the caller
    ''' passes zero.
    ''' </summary>
    Private Declare Function GetDesktopWindow Lib "user32.dll" () As Integer

    Private Sub GetPlacement(ByVal CenterWindow As Integer, ByRef left As Integer, ByRef top As Integer)
        ' Routine to place the dialog at a reasonable location on the screen.
        ' It will try to locate the upper left corner of the dialog a little left and above the
        ' center of the parent window. The parent window is determined by the value of CenterWindow.
        ' Passing zero for CenterWindow will cause the routine to use the dimensions of the desktop.
        ' Other values will identify a window in the application.
        Dim Rect As SharedDefinitions.ScreenRectangle
        Dim xCenter As Integer
        Dim yCenter As Integer

        If CenterWindow = 0 Then
            CenterWindow = GetDesktopWindow
        End If

        WindowApi.GetWindowRect(CenterWindow, Rect)
        ' Integer division truncates, so odd sums round down. For a rectangle with Left 101, Right
        ' 900, Top 50, Bottom 650, the center is (500, 350) and the form's corner lands at (347,
        ' 239).
        xCenter = (Rect.Left + Rect.Right) \ 2
        yCenter = (Rect.Top + Rect.Bottom) \ 2
        ' The result is not clamped to the screen, so a small parent near the top left edge yields
        ' negative coordinates.
        left = xCenter - 153
        top = yCenter - 111
    End Sub

    ''' <summary>
    ''' Builds a TIN from the binary input and, when the build result is negative, writes it to
    ''' sOutFName with writeTin. The build result, or the write result, is returned as the status.
    ''' </summary>
    Public Function tiCreateESRITin(ByVal binFileName As String, ByVal sOutFName As String, ByVal dFuzzy As Double, ByVal breakType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            ' When bP is False, fRun stays Nothing and that Nothing is what every later clsTin
            ' call receives as its form.
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "ESRI TIN WIZARD"
            End If
            cTin = New clsTin
            ' An empty breakType selects the short makeTinfromBinary overload. Any other value is
            ' passed unchecked to the long overload together with C_Enter.
            If breakType = String.Empty Then
                intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            Else
                intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, C_Enter, breakType, fRun)
            End If
            ' Any negative build result lets writeTin run. A zero or positive build result skips
            ' the write and is returned unchanged.
            If intReturn < 0 Then
                intReturn = cTin.writeTin(sOutFName, fRun)
            End If
            ' The form exists only when bP is True, so Close and Dispose are guarded by the same
            ' test. Calling them on Nothing would raise an exception that the Catch would turn
            ' into 1000098.
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            ' Release happens on the normal path here. The Catch repeats it for the exception
            ' path, so a created worker is released on either exit.
            deleteFlag = cTin.release()
            ' A full garbage collection is forced after the worker is released and before the
            ' status is handed back.
            GC.Collect()
            tiCreateESRITin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiCreateESRITin", False)
            ' The null-conditional calls let cleanup run when the exception came before the form
            ' or worker was constructed, since the variables are then still Nothing.
            fRun?.Dispose()
            cTin?.release()
            ' 1000098 is the status for any exception. It is positive, so it cannot be confused
            ' with the negative values that let the chains continue.
            tiCreateESRITin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds a TIN from the binary file and writes it out with createPolygonZtinfromObject into
    ''' outBinName.
    ''' </summary>
    Public Function tiCreatePolygonZTin(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "POLYGON ZTIN WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            ' Unlike tiCreateESRITin, the chain continues only on exactly -1. Any other negative
            ' build result is returned as the status without conversion.
            If intReturn = -1 Then
                intReturn = cTin.createPolygonZtinfromObject(outBinName, fRun)
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiCreatePolygonZTin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiCreatePolygonZTin", False)
            fRun?.Dispose()
            cTin?.release()
            tiCreatePolygonZTin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Loads an existing TIN through TinFromEsriTin, which reports a Boolean rather than a status
    ''' code, then writes it with createPolygonZtinfromObject into triFileName.
    ''' </summary>
    Public Function tiESRITin2PolygonZTin(ByVal sInTinFullName As String, ByVal triFileName As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim bRet As Boolean
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "POLYGON ZTIN WIZARD"
            End If
            cTin = New clsTin
            ' A False result from reading the ESRI TIN returns 1000098. No step runs on a TIN that
            ' failed to load.
            bRet = cTin.TinFromEsriTin(sInTinFullName, fRun)
            If bRet = True Then
                intReturn = cTin.createPolygonZtinfromObject(triFileName, fRun)
            Else
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiESRITin2PolygonZTin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiESRITin2PolygonZTin", False)
            fRun?.Dispose()
            cTin?.release()
            tiESRITin2PolygonZTin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Runs the same build-then-writeTin sequence as tiCreateESRITin, always with the short
    ''' makeTinfromBinary overload because no break type is accepted.
    ''' </summary>
    Public Function tiPolygonZTin2ESRITin(ByVal binFileName As String, ByVal sOutTinName As String, ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim pTin As clsTin
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "ESRI TIN WIZARD"
            End If
            pTin = New clsTin
            intReturn = pTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            If intReturn < 0 Then
                intReturn = pTin.writeTin(sOutTinName, fRun)
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            ' Release is called without keeping its Boolean result.
            pTin.release()
            GC.Collect()
            tiPolygonZTin2ESRITin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiPolygonZTin2ESRITin", False)
            fRun?.Dispose()
            pTin?.release()
            tiPolygonZTin2ESRITin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds a TIN and passes dDist and outBinName to createConcaveHull. The hull step runs only
    ''' when the build returns exactly -1; otherwise the build result is the status.
    ''' </summary>
    Public Function tiCreateConcaveHull(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, ByVal dDist As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "CONCAVE HULL WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            If intReturn = -1 Then
                intReturn = cTin.createConcaveHull(dDist, outBinName, fRun)
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiCreateConcaveHull = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiCreateConcaveHull", False)
            fRun?.Dispose()
            cTin?.release()
            tiCreateConcaveHull = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Uses the same build step as the concave hull, then createClusterPolygons with the distance,
    ''' output name and bHoles flag, again gated on exactly -1.
    ''' </summary>
    Public Function tiCreateClusterPolygons(ByVal binFileName As String,
                                            ByVal outBinName As String,
                                            ByVal dFuzzy As Double,
                                            ByVal dDist As Double,
                                            ByVal bHoles As Boolean,
                                            ByVal bP As Boolean,
                                            ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "CLUSTER POLYGON WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            If intReturn = -1 Then
                intReturn = cTin.createClusterPolygons(dDist, outBinName, bHoles, fRun)
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiCreateClusterPolygons = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiCreateClusterPolygons", False)
            fRun?.Dispose()
            cTin?.release()
            tiCreateClusterPolygons = 1000098
        End Try
    End Function
    ''' <summary>
    ''' Builds a TIN and hands outBinName and then dBufferDist to createThiessen. The output name
    ''' comes first here, while createConcaveHull and createClusterPolygons take the distance first.
    ''' </summary>
    Public Function tiCreateThiessen(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, ByVal dBufferDist As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "THIESSEN POLYGON WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            If intReturn = -1 Then
                intReturn = cTin.createThiessen(outBinName, dBufferDist, fRun)
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiCreateThiessen = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiCreateConcaveHull", False)
            fRun?.Dispose()
            cTin?.release()
            tiCreateThiessen = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds a constrained TIN from the binary file with the C_Bound and C_Tinline options, then
    ''' aggregates its polygons into outBinName using the dAggTol tolerance.
    ''' </summary>
    Public Function tiAggregatePolygons(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, ByVal dAggTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Try
            Dim bDeleteFlag As Boolean
            Dim pTin As clsTin
            Try
                If bP = True Then
                    GetPlacement(hW, x, y)
                    fRun = New frmRun
                    fRun.Left = x
                    fRun.Top = y
                    fRun.titleText = "AGGREGATEPOLYGONS WIZARD"
                End If
                pTin = New clsTin
                ' makeConstrainedTinfromBinary replaces the plain build used by the TIN and hull
                ' entry points. Any negative result lets aggregatePolygons run.
                intReturn = pTin.makeConstrainedTinfromBinary(binFileName, dFuzzy, C_Bound, C_Tinline, fRun)
                If intReturn < 0 Then
                    intReturn = pTin.aggregatePolygons(outBinName, dAggTol, fRun)
                End If
                If bP = True Then
                    'clean up
                    fRun.Close()
                    fRun.Dispose()
                End If
                bDeleteFlag = pTin.release()
                GC.Collect()
                tiAggregatePolygons = intReturn
                Exit Function
            Catch e As Exception
                Dialogs.CycleMsgBox(e.Message, "tiAggregatePolygons", False)
                fRun?.Dispose()
                pTin?.release()
                tiAggregatePolygons = 1000098
            End Try
        Finally

        End Try
    End Function

    ''' <summary>
    ''' sType selects both the constraint option for the build and the extraction step. Both
    ''' extraction steps receive the dMin and dMax limits.
    ''' </summary>
    Public Function tiCreateCenterlines(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, ByVal dMin As Double, ByVal dMax As Double, ByVal sType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Try
            Dim bDeleteFlag As Boolean
            Dim pTin As clsTin
            Try
                If bP = True Then
                    GetPlacement(hW, x, y)
                    fRun = New frmRun
                    fRun.Left = x
                    fRun.Top = y
                    fRun.titleText = "CENTERLINES/MEDIAL-AXES WIZARD"
                End If
                pTin = New clsTin
                ' "CENTERLINES" builds with C_Bound and calls createCenterLines, while
                ' "MEDIAL-AXES" builds with C_Edge and calls createMedialAxes. Any other sType
                ' skips both branches, so nothing is built and the default 0 is returned after
                ' cleanup.
                If sType = "CENTERLINES" Then
                    intReturn = pTin.makeConstrainedTinfromBinary(binFileName, dFuzzy, C_Bound, C_Tinline, fRun)
                    ' Each extraction step runs only when its build returns exactly -1.
                    If intReturn = -1 Then
                        intReturn = pTin.createCenterLines(outBinName, dMin, dMax, fRun)
                    End If
                ElseIf sType = "MEDIAL-AXES" Then
                    intReturn = pTin.makeConstrainedTinfromBinary(binFileName, dFuzzy, C_Edge, C_Tinline, fRun)
                    If intReturn = -1 Then
                        intReturn = pTin.createMedialAxes(outBinName, dMin, dMax, fRun)
                    End If
                End If
                If bP = True Then
                    'clean up
                    fRun.Close()
                    fRun.Dispose()
                End If
                bDeleteFlag = pTin.release()
                GC.Collect()
                tiCreateCenterlines = intReturn
                Exit Function
            Catch e As Exception
                Dialogs.CycleMsgBox(e.Message, "tiCreateCenterlines", False)
                fRun?.Dispose()
                pTin?.release()
                tiCreateCenterlines = 1000098
            End Try
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Builds polygons with clsTopology rather than clsTin. A topology is created from the binary
    ''' file, dangles are removed, polygons are constructed, and the result is written to
    ''' outBinName.
    ''' </summary>
    Public Function tiBuildPolygonsP(ByVal binFileName As String, ByVal outBinName As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        ' Starts at 0, so an exception-free run returns whatever the last executed step reported.
        Dim intReturn As Integer = 0
        Dim x, y As Integer
        Dim fRun As frmRun = Nothing
        Try
            Dim pTopobj As clsTopology
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "BUILDPOLYGONS-POINT WIZARD"
            End If
            pTopobj = New clsTopology
            intReturn = pTopobj.createTopology(binFileName, fRun)
            ' The first step continues on any negative value, the next two only on exactly -1. The
            ' first value that fails its test becomes the status, and the remaining steps are
            ' skipped.
            If intReturn < 0 Then
                intReturn = pTopobj.removeDangles(fRun)
                If intReturn = -1 Then
                    intReturn = pTopobj.constructPolygons(fRun)
                    If intReturn = -1 Then
                        intReturn = pTopobj.createPolygons(outBinName, fRun)
                    End If
                End If
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            tiBuildPolygonsP = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiBuildPolygonsP", False)
            fRun?.Dispose()
            tiBuildPolygonsP = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds a polygon TIN with makePolygonTinfromBinary, using dTol as the tolerance with C_Enter
    ''' and C_Tinline, then writes polygons from it with createPolygonsfromObject.
    ''' </summary>
    Public Function tiBuildPolygonsN(ByVal binFileName As String, ByVal outBinName As String, ByVal dTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Try
            Dim bDeleteFlag As Boolean
            Dim pTin As clsTin
            Try
                If bP = True Then
                    GetPlacement(hW, x, y)
                    fRun = New frmRun
                    fRun.Left = x
                    fRun.Top = y
                    fRun.titleText = "BUILDPOLYGONS-POINT WIZARD"
                End If
                pTin = New clsTin
                intReturn = pTin.makePolygonTinfromBinary(binFileName, dTol, C_Enter, C_Tinline, fRun)
                ' Any negative build result lets the polygon output run; other results are
                ' returned unchanged.
                If intReturn < 0 Then
                    intReturn = pTin.createPolygonsfromObject(outBinName, fRun)
                End If
                If bP = True Then
                    'clean up
                    fRun.Close()
                    fRun.Dispose()
                End If
                bDeleteFlag = pTin.release()
                GC.Collect()
                tiBuildPolygonsN = intReturn
                Exit Function
            Catch e As Exception
                Dialogs.CycleMsgBox(e.Message, "tiBuildPolygonsP", False)
                fRun?.Dispose()
                pTin?.release()
                tiBuildPolygonsN = 1000098
            End Try
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Builds a constrained TIN with dTol passed in the fuzzy-tolerance position and the C_Bound
    ''' option, then runs cleanPolygonGaps into outBinName.
    ''' </summary>
    Public Function tiCleanPolygonGaps(ByVal binFileName As String, ByVal outBinName As String, ByVal dTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Try
            Dim bDeleteFlag As Boolean
            Dim pTin As clsTin
            Try
                If bP = True Then
                    GetPlacement(hW, x, y)
                    fRun = New frmRun
                    fRun.Left = x
                    fRun.Top = y
                    fRun.titleText = "CLEANPOLYGONGAPS WIZARD"
                End If
                pTin = New clsTin
                intReturn = pTin.makeConstrainedTinfromBinary(binFileName, dTol, C_Bound, C_Tinline, fRun)
                ' The gap step runs only on exactly -1 from the build.
                If intReturn = -1 Then
                    intReturn = pTin.cleanPolygonGaps(outBinName, fRun)
                End If
                If bP = True Then
                    'clean up
                    fRun.Close()
                    fRun.Dispose()
                End If
                bDeleteFlag = pTin.release()
                GC.Collect()
                tiCleanPolygonGaps = intReturn
                Exit Function
            Catch e As Exception
                Dialogs.CycleMsgBox(e.Message, "tiAggregatePolygons", False)
                fRun?.Dispose()
                pTin?.release()
                tiCleanPolygonGaps = 1000098
            End Try
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Loads an existing TIN, applies the binary input to it with one of the modify calls, runs
    ''' modifyTinUsingNodes, and writes the result to sOutFName with writeTin.
    ''' </summary>
    Public Function tiModifyESRITin(ByVal sInTinFullName As String, ByVal binFileName As String, ByVal sOutFName As String, ByVal dFuzzy As Double, ByVal breakType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim bRet, deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "MODIFY ESRI TIN WIZARD"
            End If
            cTin = New clsTin
            bRet = cTin.TinFromEsriTin(sInTinFullName, fRun)
            If bRet = True Then
                ' breakType chooses the modify call. An empty value uses the short overload,
                ' C_Tinline the long overload, and C_FeatureClass the modifyTinfromBinaryFC
                ' variant; both long forms also receive C_Enter.
                If breakType = String.Empty Then
                    intReturn = cTin.modifyTinfromBinary(binFileName, dFuzzy, fRun)
                ElseIf breakType = C_Tinline Then
                    intReturn = cTin.modifyTinfromBinary(binFileName, dFuzzy, C_Enter, breakType, fRun)
                ElseIf breakType = C_FeatureClass Then
                    intReturn = cTin.modifyTinfromBinaryFC(binFileName, dFuzzy, C_Enter, breakType, fRun)
                End If
            Else
                Call Dialogs.CycleMsgBox("Unable to Open Input ESRI Tin", "tiModifyESRITin.vb", False)
            End If
            ' Each later stage runs only on a negative status. Otherwise a message names the stage
            ' that could not run and the value is carried forward, so each remaining stage is also
            ' skipped with its own message.
            If intReturn < 0 Then
                intReturn = cTin.modifyTinUsingNodes()
            Else
                Call Dialogs.CycleMsgBox("Unable to Modify Tin", "tiModifyESRITin.vb", False)
            End If
            ' If modifyTinfromBinary returns 5, for example, both the modify message and the
            ' z-value message appear, nothing is written, and 5 is returned.
            If intReturn < 0 Then
                intReturn = cTin.writeTin(sOutFName, fRun)
            Else
                Call Dialogs.CycleMsgBox("Unable to Modify z-values using original nodes", "tiModifyESRITin.vb", False)
            End If
            'clean up (if an error is raised, the Catch does it)
            If bP = True Then
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiModifyESRITin = intReturn
            Exit Function
        Catch e As Exception
            Call Dialogs.CycleMsgBox(e.Message, "tiModifyESRITin.vb", False)
            fRun?.Dispose()
            cTin?.release()
            tiModifyESRITin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds a TIN from binFileNameTin with dFuzzy and modifies it from binFileNameFC with the
    ''' separate tolerance dFuzzy1. It then runs modifyTinUsingNodes and writes the result with
    ''' createPolygonZtinfromObject into triFileName.
    ''' </summary>
    Public Function tiModifyPolygonZTin(ByVal binFileNameTin As String, ByVal binFileNameFC As String, ByVal triFileName As String, ByVal dFuzzy As Double, ByVal dFuzzy1 As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "MODIFY POLYGON ZTIN WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileNameTin, dFuzzy, fRun)
            ' The modify step is skipped without a message when the build result is not negative.
            If intReturn < 0 Then
                intReturn = cTin.modifyTinfromBinary(binFileNameFC, dFuzzy1, fRun)
            End If
            ' A failed build or modify leaves a non-negative status, so both of the following
            ' messages are shown and that status is returned.
            If intReturn < 0 Then
                intReturn = cTin.modifyTinUsingNodes()
            Else
                Dialogs.CycleMsgBox("Unable to Modify Tin", "tiModifyPolygonZTin.vb", False)
            End If
            If intReturn < 0 Then
                intReturn = cTin.createPolygonZtinfromObject(triFileName, fRun)
            Else
                Dialogs.CycleMsgBox("Unable to Modify z-values using original nodes", "tiModifyPolygonZTin.vb", False)
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiModifyPolygonZTin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiModifyPolygonZTin.vb", False)
            fRun?.Dispose()
            cTin?.release()
            tiModifyPolygonZTin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Loads a TIN and writes its nodes to outFileName with ExtractNodes, passing False for both
    ''' flags.
    ''' </summary>
    Public Function tiNodesFromESRITin(ByVal sInTinFullName As String, ByVal outFileName As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim bRet, deleteFlag, bPk, bSk As Boolean
        Dim cTin As clsTin
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "NODES WIZARD"
            End If
            cTin = New clsTin
            bRet = cTin.TinFromEsriTin(sInTinFullName, fRun)
            ' Both flags are False here. tiPeaksAndSinksFromESRITin calls the same ExtractNodes
            ' with True and the caller's bNoFlat instead.
            bPk = False
            bSk = False
            If bRet = True Then
                intReturn = cTin.ExtractNodes(outFileName, bPk, bSk, fRun)
            Else
                ' A load failure and an exception both return 1000098, so the caller sees the same
                ' status for either.
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiNodesFromESRITin = intReturn
            Exit Function
        Catch e As Exception
            Call Dialogs.CycleMsgBox(e.Message, "tiESRITin2PolygonZTin", False)
            fRun?.Dispose()
            cTin?.release()
            tiNodesFromESRITin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds the TIN from the polygon binary with dFuzzy and extracts its nodes with both
    ''' ExtractNodes flags False.
    ''' </summary>
    Public Function tiNodesFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim bPk, bSk, deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "NODES WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            bPk = False
            bSk = False
            ' Any non-negative build result is replaced by 1000098, the same status an exception
            ' returns, and nothing is extracted.
            If intReturn < 0 Then
                intReturn = cTin.ExtractNodes(outFileName, bPk, bSk, fRun)
            Else
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiNodesFromPolygonZTin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiNodesFromPolygonZTin.vb", False)
            fRun?.Dispose()
            cTin?.release()
            tiNodesFromPolygonZTin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Loads a TIN and runs ExtractNodes with the first flag forced to True and bNoFlat as the
    ''' second. It differs from tiNodesFromESRITin only in those two arguments.
    ''' </summary>
    Public Function tiPeaksAndSinksFromESRITin(ByVal sInTinFullName As String, ByVal outFileName As String, ByVal bNoFlat As Boolean, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim bRet, bPk, deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "PEAKS AND SINKS WIZARD"
            End If
            cTin = New clsTin
            bRet = cTin.TinFromEsriTin(sInTinFullName, fRun)
            bPk = True
            If bRet = True Then
                intReturn = cTin.ExtractNodes(outFileName, bPk, bNoFlat, fRun)
            Else
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiPeaksAndSinksFromESRITin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiESRITin2PolygonZTin", False)
            fRun?.Dispose()
            cTin?.release()
            tiPeaksAndSinksFromESRITin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds the TIN from the polygon binary with dFuzzy and extracts nodes with the first flag
    ''' True and bNoFlat as the second.
    ''' </summary>
    Public Function tiPeaksAndSinksFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, ByVal dFuzzy As Double, ByVal bNoFlat As Boolean, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim bPk, deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "PEAKS AND SINKS WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            bPk = True
            ' A non-negative build result becomes 1000098 and ExtractNodes is not called.
            If intReturn < 0 Then
                intReturn = cTin.ExtractNodes(outFileName, bPk, bNoFlat, fRun)
            Else
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiPeaksAndSinksFromPolygonZTin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiESRITin2PolygonZTin", False)
            fRun?.Dispose()
            cTin?.release()
            tiPeaksAndSinksFromPolygonZTin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Loads a TIN and writes its edges with ExtractEdges, passing sOption through unchanged.
    ''' tiEdgesFromPolygonZTin always passes "EDGES" instead.
    ''' </summary>
    Public Function tiEdgesFromESRITin(ByVal sInTinFullName As String, ByVal outFileName As String, ByVal sOption As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim bRet, deleteFlag As Boolean
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "EDGES WIZARD"
            End If
            cTin = New clsTin
            bRet = cTin.TinFromEsriTin(sInTinFullName, fRun)
            If bRet = True Then
                intReturn = cTin.ExtractEdges(outFileName, sOption, fRun)
            Else
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiEdgesFromESRITin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiESRITin2PolygonZTin", False)
            fRun?.Dispose()
            cTin?.release()
            tiEdgesFromESRITin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Builds the TIN from binFileName with dFuzzy and extracts its edges to outFileName, with the
    ''' option fixed so callers cannot choose another.
    ''' </summary>
    Public Function tiEdgesFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim intReturn As Integer
        Dim fRun As frmRun = Nothing
        Dim x, y As Integer
        Dim cTin As clsTin
        Dim deleteFlag As Boolean
        Dim sOpt As String
        Try
            If bP = True Then
                GetPlacement(hW, x, y)
                fRun = New frmRun
                fRun.Left = x
                fRun.Top = y
                fRun.titleText = "EDGES WIZARD"
            End If
            cTin = New clsTin
            intReturn = cTin.makeTinfromBinary(binFileName, dFuzzy, fRun)
            ' Any non-negative build result is replaced by 1000098 and nothing is extracted.
            If intReturn < 0 Then
                sOpt = "EDGES"
                intReturn = cTin.ExtractEdges(outFileName, sOpt, fRun)
            Else
                intReturn = 1000098
            End If
            If bP = True Then
                'clean up
                fRun.Close()
                fRun.Dispose()
            End If
            deleteFlag = cTin.release()
            GC.Collect()
            tiEdgesFromPolygonZTin = intReturn
            Exit Function
        Catch e As Exception
            Dialogs.CycleMsgBox(e.Message, "tiEdgesFromPolygonZTin.vb", False)
            fRun?.Dispose()
            cTin?.release()
            tiEdgesFromPolygonZTin = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Copies x into min and sets interval to a power of ten one order below x's magnitude, for x
    ''' of 100 and above. Below that the step is 1. For x = 4500, Log10 gives about 3.65, which
    ''' floors to 3, so interval = 10^2 = 100. For x = 99, the floor is 1, which is not above 1, so
    ''' interval = 1.
    ''' </summary>
    Friend Sub GetRoundingStep(ByRef x As Integer, ByRef min As Integer, ByRef interval As Integer)
        min = x
        ' Math.Log10 gives negative infinity for 0 and NaN for negative x. Both fail the cnt > 1
        ' test, so interval becomes 1 without an error.
        Dim cnt As Double = Math.Floor(Math.Log10(x))
        If cnt > 1 Then
            ' The largest Integer has a floor Log10 of 9, so the power is at most 10^8 and CInt
            ' cannot overflow.
            interval = CInt(Math.Pow(10, cnt - 1))
        Else
            interval = 1
        End If
    End Sub

End Module
End Namespace
