' Stand-in for the CAD host's geometry API (Autodesk.AutoCAD.Geometry). The host program is not
' to be had here; these are plain points and vectors with only the members the plug-in calls.
Namespace Autodesk.AutoCAD.Geometry

Public Structure Point2d
    Public ReadOnly X As Double, Y As Double
    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.X = x
        Me.Y = y
    End Sub
End Structure

Public Structure Point3d
    Public ReadOnly X As Double, Y As Double, Z As Double
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
    Public Function GetVectorTo(ByVal point As Point3d) As Vector3d
        Return New Vector3d(point.X - X, point.Y - Y, point.Z - Z)
    End Function
End Structure

Public Structure Vector3d
    Public ReadOnly X As Double, Y As Double, Z As Double
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
    Public ReadOnly Property Length As Double
        Get
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Get
    End Property
    Public Function MultiplyBy(ByVal factor As Double) As Vector3d
        Return New Vector3d(X * factor, Y * factor, Z * factor)
    End Function
    ''' <summary>
    ''' The angle between the two vectors, 0 to pi. A zero-length vector has no direction, and its
    ''' angle to anything is 0.
    ''' </summary>
    Public Function GetAngleTo(ByVal vector As Vector3d) As Double
        Dim lengths As Double = Length * vector.Length
        If lengths = 0 Then Return 0
        Dim cosine As Double = (X * vector.X + Y * vector.Y + Z * vector.Z) / lengths
        Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, cosine)))
    End Function
End Structure

End Namespace
