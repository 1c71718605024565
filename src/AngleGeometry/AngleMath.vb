Imports System.Math
Imports Autodesk.AutoCAD.Geometry

Namespace AngleGeometry
Module AngleMath
#Region "Calculate Internal Angle"
    ''' <summary>
    ''' Totals about ±2π when CenterPoint is inside a closed outline, and about 0 when it is
    ''' outside.
    ''' </summary>
    Public Function SumSignedAngles(CenterPoint As Point3d, vertices As List(Of Point3d)) As Double
        Dim totAngle As Double = 0
        For i As Integer = 0 To vertices.Count - 1
            Dim p1 As Point3d = vertices(i)
            ' The last vertex pairs with the first to close the outline.
            Dim p2 As Point3d = If(i + 1 = vertices.Count, vertices(0), vertices(i + 1))
            totAngle += SignedAngle(CenterPoint.GetVectorTo(p1), CenterPoint.GetVectorTo(p2))
        Next
        Return totAngle
    End Function
    Public Function SignedAngle(v1 As Vector3d, v2 As Vector3d, Optional ByVal um As Vector3d? = Nothing) As Double
        ' Without um, Z is dropped and turns are signed about +Z.
        If um Is Nothing Then
            um = New Vector3d(0, 0, 1)
            'project vectors to xy plane
            v1 = New Vector3d(v1.X, v1.Y, 0)
            v2 = New Vector3d(v2.X, v2.Y, 0)
        End If

        'find the angle to rotate
        Dim Angle As Double = v1.GetAngleTo(v2)

        'determine angle direction (normal vector, clockwise normal vector compare)
        Dim nom As New Vector3d(v1.Y * v2.Z - v1.Z * v2.Y, v1.Z * v2.X - v1.X * v2.Z, v1.X * v2.Y - v1.Y * v2.X) 'normal vector
        ' Parallel or opposite vectors have no normal, and the angle keeps its positive sign.
        If nom.Length = 0 Then Return Angle
        nom = nom.MultiplyBy(1 / nom.Length)
        ' A normal pointing against um means a clockwise, negative turn.
        If nom.GetAngleTo(um.Value) > PI / 2 Then Angle = -Angle
        Return Angle
    End Function
    Public Function WeightedMidpoint(p1 As Point3d, p2 As Point3d, Optional weight As Integer = 1) As Point3d
        ' Weight 3 gives 0.25*p1 + 0.75*p2; weight 1 gives the plain midpoint.
        Return New Point3d(p1.X / (weight + 1) + p2.X * weight / (weight + 1),
                           p1.Y / (weight + 1) + p2.Y * weight / (weight + 1),
                           p1.Z / (weight + 1) + p2.Z * weight / (weight + 1))
    End Function
#End Region
End Module
End Namespace
