Namespace PelmeZo
''' <summary>A vertex: x, y, z and pType (0 vertex; 1 and 2 the centre of an arc, see addArcPoints).</summary>
Public Class clsTopPnt
    Public x As Double
    Public y As Double
    Public z As Double
    Public pType As Integer

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.x = x
        Me.y = y
        Me.z = z
    End Sub
End Class
End Namespace
