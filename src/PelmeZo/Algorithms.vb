' Provides 2D geometry helpers over clsTopPnt points. orientation reduces three points to two edge
' vectors and hands them to detSign, which finds the sign of their 2x2 determinant without forming
' the products x1*y2 and x2*y1: it swaps and negates rows, then runs a Euclid-like reduction.
' addArcPoints densifies a circular arc by appending interpolated points to a caller's list. The
' module holds no shared state, so the functions can be called in any order.
Option Strict Off
Option Explicit On
Namespace PelmeZo
Public Module Algorithms
    'Returns negative integer if the points come in clock wise order, positive if in counter clock wise order and 0 if the three points are collinear.
    Public Function orientation(ByRef p1 As clsTopPnt, ByRef p2 As clsTopPnt, ByRef q As clsTopPnt) As Integer
        Try
            ' Edge vectors p1->p2 and p2->q; the sign of their cross product ax*by - ay*bx gives
            ' the turn at p2.
            Dim ax As Double = p2.x - p1.x
            Dim ay As Double = p2.y - p1.y
            Dim bx As Double = q.x - p2.x
            Dim by As Double = q.y - p2.y
            orientation = detSign(ax, ay, bx, by)
        Catch ex As Exception
            ' Rethrows with the original stack trace; nothing is handled here.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the sign (-1, 0 or +1) of x1*y2 - y1*x2 for rows (x1,y1) and (x2,y2). swapped tracks
    ''' whether row swaps or single-row negations have flipped that sign, and each branch returns a
    ''' value relative to it.
    ''' </summary>
    Public Function detSign(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer

        Dim count As Long = 0
        Dim swapped As Integer
        Dim temp As Double

        swapped = 1
        ' If one product is zero, the sign is that of the other product, read from the operand
        ' signs; both zero gives 0. E.g. x1=0, y1=1, x2=2 gives det=-2, so -1.
        If x1 = 0 OrElse y2 = 0 Then
            If y1 = 0 OrElse x2 = 0 Then
                detSign = 0
            ElseIf y1 > 0 Then
                If x2 > 0 Then
                    detSign = -swapped
                Else
                    detSign = swapped
                End If
            ElseIf x2 > 0 Then
                detSign = swapped
            Else
                detSign = -swapped
            End If
        ElseIf y1 = 0 OrElse x2 = 0 Then
            If y2 > 0 Then
                If x1 > 0 Then
                    detSign = swapped
                Else
                    detSign = -swapped
                End If
            Else
                If x1 > 0 Then
                    detSign = -swapped
                Else
                    detSign = swapped
                End If
            End If
        Else
            ' All four values are nonzero here. Rows are swapped and/or negated until 0 < y1 <=
            ' y2. A swap alone or a single-row negation flips swapped, while a swap combined with
            ' negating both rows leaves the determinant unchanged.
            If (0 < y1) Then
                If (0 < y2) Then
                    If (y1 <= y2) Then GoTo thirdCase
                    swapped = -swapped : temp = x1 : x1 = x2 : x2 = temp
                    temp = y1 : y1 = y2 : y2 = temp
                Else
                    If (y1 <= -y2) Then
                        swapped = -swapped : x2 = -x2 : y2 = -y2
                    Else
                        temp = x1 : x1 = -x2 : x2 = temp
                        temp = y1 : y1 = -y2 : y2 = temp
                    End If
                End If
            ElseIf (0 < y2) Then
                If (-y1 <= y2) Then
                    swapped = -swapped : x1 = -x1 : y1 = -y1
                Else
                    temp = -x1 : x1 = x2 : x2 = temp
                    temp = -y1 : y1 = y2 : y2 = temp
                End If
            Else
                If (y1 >= y2) Then
                    x1 = -x1 : y1 = -y1 : x2 = -x2 : y2 = -y2
                Else
                    swapped = -swapped : temp = -x1 : x1 = -x2 : x2 = temp
                    temp = -y1 : y1 = -y2 : y2 = temp
                End If
            End If
thirdCase:
            ' With 0 < y1 <= y2, x1 > x2 > 0 or x1 > 0 >= x2 makes x1*y2 exceed x2*y1, and x1 <= 0
            ' < x2 makes the determinant negative. Only 0 < x1 <= x2, reached directly or after
            ' negating both x values, goes on to the loop.
            If (0 < x1) Then
                If (0 < x2) Then
                    If (x1 <= x2) Then GoTo FinalCase
                    detSign = swapped : GoTo Done
                Else
                    detSign = swapped : GoTo Done
                End If
            ElseIf (0 < x2) Then
                detSign = -swapped : GoTo Done
            Else
                ' Both x values are negative. If |x1| <= |x2|, negating the x column makes them
                ' positive and flips the sign; otherwise |x1| > |x2| with y1 <= y2 makes the
                ' determinant negative.
                If (x1 >= x2) Then
                    swapped = -swapped : x1 = -x1 : x2 = -x2
                Else
                    detSign = -swapped : GoTo Done
                End If
            End If
FinalCase:
            'We will use the Floor function to avoid use of the modulus (%),
            'sign and abs functions.  (The variables have been made doubles
            'instead of ints for this reason.)
            '----------------------------------------------------------------

            Dim quo As Double

            ' Each half-step subtracts an integer multiple of one row from the other, which keeps
            ' the determinant, so the values shrink as in Euclid's algorithm until a bound test
            ' decides. Example detSign(2,1,5,3), det 1: quo=2 gives row2 (1,1); no test decides,
            ' so row2 becomes (1,0) and swapped=-1; y2=0 with x2<>0 returns -swapped=+1.
            Do
                count = count + 1
                quo = System.Math.Floor(x2 / x1) : x2 = x2 - quo * x1 : y2 = y2 - quo * y1
                ' Now 0 <= x2 < x1. A negative y2 makes x1*y2 negative while x2*y1 is
                ' non-negative; y2 > y1 together with x2 < x1 makes the determinant positive.
                If (y2 < 0) Then
                    detSign = -swapped : GoTo Done
                ElseIf (y2 > y1) Then
                    detSign = swapped : GoTo Done
                ElseIf (x1 > x2 + x2) Then
                    If (y1 < y2 + y2) Then
                        detSign = swapped : GoTo Done
                    End If
                ElseIf (y1 > y2 + y2) Then
                    detSign = -swapped : GoTo Done
                Else
                    x2 = x1 - x2 : y2 = y1 - y2 : swapped = -swapped
                End If
                ' A zero component leaves one product: y2=0 gives -x2*y1 and x2=0 gives x1*y2.
                ' Both zero means the rows are dependent.
                If (y2 = 0) Then
                    If (x2 = 0) Then
                        detSign = 0     'Inputs were not independent, but no matter!
                    Else
                        detSign = -swapped
                    End If
                    GoTo Done
                ElseIf (x2 = 0) Then
                    detSign = swapped : GoTo Done
                End If
                ' Mirror half-step reducing row1 by row2. Because the rows' roles are exchanged in
                ' x1*y2 - x2*y1, each returned sign is the opposite of the matching test above.
                quo = System.Math.Floor(x1 / x2) : x1 = x1 - quo * x2 : y1 = y1 - quo * y2
                If (y1 < 0) Then
                    detSign = swapped : GoTo Done
                ElseIf (y1 > y2) Then
                    detSign = -swapped : GoTo Done
                ElseIf (x2 > x1 + x1) Then
                    If (y2 < y1 + y1) Then
                        detSign = -swapped : GoTo Done
                    End If
                ElseIf (y2 > y1 + y1) Then
                    detSign = swapped : GoTo Done
                Else
                    x1 = x2 - x1 : y1 = y2 - y1 : swapped = -swapped
                End If
                If (y1 = 0) Then
                    If (x1 = 0) Then
                        detSign = 0     'Inputs were not independent, but no matter!
                    Else
                        detSign = swapped
                    End If
                    GoTo Done
                ElseIf (x1 = 0) Then
                    detSign = -swapped : GoTo Done
                End If

            Loop While (2 > 1)
        End If

Done: Return detSign

    End Function

    ''' <summary>
    ''' Appends interior points of a circular arc around cenPnt, spaced 0.02 radians apart, and
    ''' returns how many were added. pType 1 on the center sweeps counterclockwise from start to end
    ''' and pType 2 clockwise; any other pType adds nothing. With bEdgeDirection False, the same arc
    ''' is stepped from the end point back toward the start.
    ''' </summary>
    Public Function addArcPoints(ByRef ringPointList As List(Of clsTopPnt), ByRef cenPnt As clsTopPnt, ByRef startPnt As clsTopPnt, ByRef endPnt As clsTopPnt, ByVal bEdgeDirection As Boolean) As Integer
        Dim ptCounter As Integer = 0
        Try
            Dim dx As Double = cenPnt.x - startPnt.x
            Dim dy As Double = cenPnt.y - startPnt.y
            ' The radius comes from startPnt alone, so every generated point lies at that distance
            ' from the center.
            Dim r As Double = System.Math.Sqrt(dx * dx + dy * dy)
            If bEdgeDirection = True Then
                If cenPnt.pType = 1 Then
                    Dim th1 As Double = System.Math.Atan2(startPnt.y - cenPnt.y, startPnt.x - cenPnt.x)
                    Dim th2 As Double = System.Math.Atan2(endPnt.y - cenPnt.y, endPnt.x - cenPnt.x)
                    ' Unwraps Atan2's (-pi, pi] result so the sweep is positive; equal angles
                    ' become a full turn of 2*pi.
                    If th2 <= th1 Then th2 += 2 * System.Math.PI
                    ' Floor truncates the step count, and the loop stops at num - 2, so neither
                    ' endpoint is emitted and the last point is at least two steps short of the
                    ' end. Example: th1=0, th2=pi/2 gives num=78 and 76 points from 0.02 to 1.52
                    ' rad. A sweep of fewer than three steps adds none.
                    Dim num As Integer = System.Math.Floor((th2 - th1) / 0.02)
                    For i As Integer = 1 To num - 2
                        Dim th As Double = th1 + i * 0.02
                        Dim x As Double = cenPnt.x + r * System.Math.Cos(th)
                        Dim y As Double = cenPnt.y + r * System.Math.Sin(th)
                        ringPointList.Add(New clsTopPnt(x, y, 0))
                        ptCounter += 1
                    Next
                ElseIf cenPnt.pType = 2 Then
                    Dim th1 As Double = System.Math.Atan2(startPnt.y - cenPnt.y, startPnt.x - cenPnt.x)
                    Dim th2 As Double = System.Math.Atan2(endPnt.y - cenPnt.y, endPnt.x - cenPnt.x)
                    ' Clockwise: th1 is raised above th2 so that th1 - th2 is positive and angles
                    ' decrease from the start.
                    If th1 <= th2 Then th1 += 2 * System.Math.PI
                    Dim num As Integer = System.Math.Floor((th1 - th2) / 0.02)
                    For i As Integer = 1 To num - 2
                        Dim th As Double = th1 - i * 0.02
                        Dim x As Double = cenPnt.x + r * System.Math.Cos(th)
                        Dim y As Double = cenPnt.y + r * System.Math.Sin(th)
                        ringPointList.Add(New clsTopPnt(x, y, 0))
                        ptCounter += 1
                    Next
                End If
            Else
                If cenPnt.pType = 1 Then
                    Dim th1 As Double = System.Math.Atan2(startPnt.y - cenPnt.y, startPnt.x - cenPnt.x)
                    Dim th2 As Double = System.Math.Atan2(endPnt.y - cenPnt.y, endPnt.x - cenPnt.x)
                    If th2 <= th1 Then th2 += 2 * System.Math.PI
                    Dim num As Integer = System.Math.Floor((th2 - th1) / 0.02)
                    For i As Integer = 1 To num - 2
                        ' Steps down from the end angle, so spacing is anchored at endPnt and the
                        ' list receives points in end-to-start order.
                        Dim th As Double = th2 - i * 0.02
                        Dim x As Double = cenPnt.x + r * System.Math.Cos(th)
                        Dim y As Double = cenPnt.y + r * System.Math.Sin(th)
                        ringPointList.Add(New clsTopPnt(x, y, 0))
                        ptCounter += 1
                    Next
                ElseIf cenPnt.pType = 2 Then
                    Dim th1 As Double = System.Math.Atan2(startPnt.y - cenPnt.y, startPnt.x - cenPnt.x)
                    Dim th2 As Double = System.Math.Atan2(endPnt.y - cenPnt.y, endPnt.x - cenPnt.x)
                    If th1 <= th2 Then th1 += 2 * System.Math.PI
                    Dim num As Integer = System.Math.Floor((th1 - th2) / 0.02)
                    For i As Integer = 1 To num - 2
                        ' Steps up from the end angle toward the raised start angle, giving the
                        ' clockwise arc in end-to-start order.
                        Dim th As Double = th2 + i * 0.02
                        Dim x As Double = cenPnt.x + r * System.Math.Cos(th)
                        Dim y As Double = cenPnt.y + r * System.Math.Sin(th)
                        ringPointList.Add(New clsTopPnt(x, y, 0))
                        ptCounter += 1
                    Next
                End If
            End If
            addArcPoints = ptCounter
        Catch ex As Exception
            Throw
        End Try
    End Function
End Module
End Namespace
